' Lets an administrator create or edit a facility booking and, in the same step, approve or deny
' it. On first load Page_Load builds the facility list from the session's recipient filter, copies
' query-string values into ViewState and calls LoadInitialData with the booking ID, where 0 means
' a new booking. ViewState("FBID") is the shared state: revert reloads from it, and the approve
' and deny handlers use it to choose between updating the existing row and inserting a new one
' before setting the status. The custom validator cValidate checks the fields on postback and also
' carries messages raised while loading or saving.
Option Strict Off
Option Explicit On
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure
Imports System.Globalization

Public Class AdminFacBookEdit
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        'Creates and applies an NTLogin specific date separator and format with spaces
        Dim DateInfo As New System.Globalization.DateTimeFormatInfo
        ' With this separator and pattern, day 5 of month 3 is shown as "5 03" followed by the
        ' four-digit year.
        DateInfo.DateSeparator = " "
        DateInfo.ShortDatePattern = "d MM yyyy"
        ' The format is applied on every request, not only the first, so the pickers read posted
        ' values in the same form they render them.
        dtFrom.xDateTimeFormatInfo = DateInfo
        dtReq.xDateTimeFormatInfo = DateInfo
        dtTo.xDateTimeFormatInfo = DateInfo

        ' InitializeComponent creates a new connection for each page instance, so its connection
        ' string has to be set on every request.
        SqlConnection1.ConnectionString = modData.ConnStr
        ' Markers are hidden first so that only this request's validation or handlers can show
        ' them again.
        lblErr.Visible = False
        lblErr2.Visible = False
        lblErr3.Visible = False

        If Not IsPostBack Then
            'Saves the Referrer in Viewstate
            SaveReferrer(ViewState)

            cmbFacility.ConnectionString = modData.ConnStr
            ' The session's recipient filter is reused as the WHERE clause, with every "Target
            ' LIKE '%{" turned into "AdminTarget LIKE '%{" (case-insensitive, all occurrences,
            ' from the first character).
            cmbFacility.SQLString = "SELECT FacilityID, Facility FROM tblFAFacilities WHERE " & _
               Replace(Web.HttpContext.Current.Session("RecipientString"), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text) & _
               " ORDER BY Facility"
            cmbFacility.Populate(True, "", "")

            ' Only non-empty query values are kept, and they go into ViewState so they survive
            ' postbacks after the query string is no longer read.
            If Len(Request.QueryString("DF")) > 0 Then
                ViewState("DF") = Request.QueryString("DF")
            End If
            If Len(Request.QueryString("SF")) > 0 Then
                ViewState("SF") = Request.QueryString("SF")
            End If
            If Len(Request.QueryString("FT")) > 0 Then
                ViewState("FT") = Request.QueryString("FT")
            End If
            If Len(Request.QueryString("VWH")) > 0 Then
                ViewState("VWH") = Request.QueryString("VWH")
            End If
            If Len(Request.QueryString("VWT")) > 0 Then
                ViewState("VWT") = Request.QueryString("VWT")
            End If

            ' "7" loads booking 7; an empty or non-numeric value stores "0", which LoadInitialData
            ' treats as a new booking.
            If IsNumeric(Request.QueryString("FBID")) Then
                ViewState("FBID") = Request.QueryString("FBID")
            Else
                ViewState("FBID") = "0"
            End If

            LoadInitialData(CInt(ViewState("FBID")))
        End If

    End Sub

    ''' <summary>
    ''' Fills the form from one tblFAFacilityBooking row, or sets defaults when the ID is 0 or less;
    ''' the revert button calls it again to discard unsaved edits.
    ''' </summary>
    Private Sub LoadInitialData(Optional ByVal FacilityBookingID As Integer = 0)
        ' Any error is reported in the validation summary and hides the save buttons, then jumps to
        ' ExitHere, which closes the connection.
        On Error GoTo ErrHandler
        ' The command is built before the branch but is executed only for an existing booking.
        Dim cmd As New SqlClient.SqlCommand("SELECT FacilityID, DateFrom, DateTo, RequestDate, " & _
                            "RequestedBy, RequestComments, ApprovalStatus, ProcessedDate, ProcessedBy, Comments, CaseID" & _
                            " FROM tblFAFacilityBooking WHERE (FacilityBookingID=" & FacilityBookingID & ")", SqlConnection1)
        SqlConnection1.Open()
        Dim dtrFacBook As SqlClient.SqlDataReader

        ' A new booking starts with all three times set to the current moment and offers only the
        ' approve button.
        If FacilityBookingID <= 0 Then
            'New facility booking request
            lblFacBookID.Text = "New Facility Booking"
            dtTimeReq.xDateTime = Now
            dtTimeFrom.xDateTime = Now
            dtTimeTo.xDateTime = Now

            btnApprove.Visible = True
            btnDeny.Visible = False
        Else
            lblFacBookID.Text = CStr(FacilityBookingID)
            ' If no row matches, Read returns False and the controls keep whatever values they
            ' already had.
            dtrFacBook = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dtrFacBook.Read Then
                ' RequestDate passes True, unlike the booking range below, so its seconds are
                ' kept.
                UpdPeterDateTime(dtrFacBook("RequestDate"), dtTimeReq, dtReq, True)
                UpdPeterDateTime(dtrFacBook("DateFrom"), dtTimeFrom, dtFrom, False) 'Do not show seconds even though the database might provide them
                UpdPeterDateTime(dtrFacBook("DateTo"), dtTimeTo, dtTo, False) 'Do not show seconds even though the database might provide them
                If Not IsDBNull(dtrFacBook("ProcessedDate")) Then
                    ' The pattern uses a 24-hour clock, so 9:05 in the evening appears as "21:05".
                    lblProcessedDate.Text = Format(dtrFacBook("ProcessedDate"), "d MMM yyyy, HH:mm")
                Else
                    lblProcessedDate.Text = ""
                End If
                If Not IsDBNull(dtrFacBook("ProcessedBy")) Then
                    ' ProcessedBy holds a login ID, which is turned into a name for display.
                    lblProcessedBy.Text = IGWebAppSecure.Main.GetDisplayName(CInt(dtrFacBook("ProcessedBy")))
                Else
                    lblProcessedBy.Text = ""
                End If
                txtReqBy.LoginID = CInt(dtrFacBook("RequestedBy"))
                cmbFacility.SelectedValue = NZStr(dtrFacBook("FacilityID"), "")
                txtBookComments.Text = NZStr(dtrFacBook("RequestComments"), "")
                txtStaffComments.Text = NZStr(dtrFacBook("Comments"), "")

                If dtrFacBook("DateTo") > Now Then
                    'Only show buttons to approve or deny bookings if the booking is in the future
                    btnApprove.Visible = True
                    btnDeny.Visible = True

                    ' The status is fetched through GetFacBookStatus rather than from the
                    ' ApprovalStatus column. A code other than the four listed leaves the status
                    ' label and button captions unchanged. The captions show whether a click
                    ' repeats the current decision.
                    Select Case GetFacBookStatus(FacilityBookingID, False)
                        Case "P"
                            lblStatus.Text = "Pending"
                            btnApprove.Text = "Approve Booking"
                            btnDeny.Text = "Deny Booking"
                        Case "A"
                            lblStatus.Text = "Approved"
                            btnApprove.Text = "Update Approval"
                            btnDeny.Text = "Deny Booking"
                        Case "D"
                            lblStatus.Text = "Denied"
                            btnApprove.Text = "Approve Booking"
                            btnDeny.Text = "Update Denial"
                        Case "C"
                            lblStatus.Text = "Cancelled"
                            btnApprove.Text = "Approve Booking"
                            btnDeny.Text = "Deny Booking"
                    End Select
                Else
                    btnApprove.Visible = False
                    btnDeny.Visible = False
                End If
                dtrFacBook.Close()
            End If
        End If

' Both the normal path and the error path end here, so the connection is closed either way.
ExitHere:
        SqlConnection1.Close()
        dtrFacBook = Nothing
        cmd = Nothing
        Exit Sub

ErrHandler:
        ' Display None keeps the message from appearing at the validator's own position.
        cValidate.ErrorMessage = "The facility booking could not be loaded"
        cValidate.IsValid = False
        cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
        btnApprove.Visible = False
        btnDeny.Visible = False
        GoTo ExitHere
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Returns to the page recorded by SaveReferrer on first load.
        BackToReferrer(ViewState)
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' For a new booking FBID is 0, so this resets the form to its new-booking defaults.
        LoadInitialData(CInt(ViewState("FBID")))
    End Sub

    Private Sub btnApprove_Click(sender As Object, e As EventArgs) Handles btnApprove.Click
        Dim FacBookID As Integer = CInt(ViewState("FBID"))
        Dim strErr As String = String.Empty

        ' Page.IsValid already includes the result of cValidate_ServerValidate, so a failed field
        ' check skips saving entirely.
        If Page.IsValid Then
            If FacBookID > 0 Then
                UpdateFacBookReq(FacBookID, CInt(cmbFacility.SelectedValue), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, _
                        dtTimeReq.xDateTime, txtReqBy.LoginID, txtBookComments.Text, strErr)
            Else
                ' The insert returns the new ID. The status is then set on that ID only if it is
                ' above zero and strErr is still empty.
                FacBookID = AddNewFacBookReq(CInt(cmbFacility.SelectedValue), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, _
                        dtTimeReq.xDateTime, txtReqBy.LoginID, txtBookComments.Text, strErr)
            End If

            'Change status as Admin to Approved ('A') and provide optional comments on approval
            If Len(strErr) = 0 And FacBookID > 0 Then AdminUpdateFacBookStatus(FacBookID, "A", txtStaffComments.Text, strErr)

            ' A message from saving or from the status change keeps the user on the page;
            ' otherwise the page returns to the referrer.
            If Len(strErr) > 0 Then
                cValidate.ErrorMessage = strErr
                cValidate.IsValid = False
                cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            Else
                BackToReferrer(ViewState)
            End If
        End If
    End Sub

    Private Sub btnDeny_Click(sender As Object, e As EventArgs) Handles btnDeny.Click
        Dim FacBookID As Integer = CInt(ViewState("FBID"))
        Dim strErr As String = String.Empty

        If Page.IsValid Then
            ' Staff comments are required here rather than in the validator, so an approval can
            ' still be saved without them.
            If Len(txtStaffComments.Text) > 0 Then
                If FacBookID > 0 Then
                    UpdateFacBookReq(FacBookID, CInt(cmbFacility.SelectedValue), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, _
                            dtTimeReq.xDateTime, txtReqBy.LoginID, txtBookComments.Text, strErr)
                Else
                    FacBookID = AddNewFacBookReq(CInt(cmbFacility.SelectedValue), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, _
                            dtTimeReq.xDateTime, txtReqBy.LoginID, txtBookComments.Text, strErr)
                End If

                'Change status as Admin to Denied ('D') and provide comments on denial
                If Len(strErr) = 0 And FacBookID > 0 Then AdminUpdateFacBookStatus(FacBookID, "D", txtStaffComments.Text, strErr)

                If Len(strErr) > 0 Then
                    cValidate.ErrorMessage = strErr
                    cValidate.IsValid = False
                    cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
                Else
                    BackToReferrer(ViewState)
                End If
            Else
                cValidate.ErrorMessage = "The field 'Staff Comments' is required for booking denials"
                cValidate.IsValid = False
                cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
                ' lblErr2 marks the staff comments field.
                lblErr2.Visible = True
            End If
        End If
    End Sub

#Region " Validators "

    ''' <summary>
    ''' The checks run in a fixed order and only the first failure is reported, because each branch
    ''' is an ElseIf. For example, a missing Request By together with a past Booking To yields only
    ''' the Request By message. Each failure shows its field's marker: lblErr4 for Request By,
    ''' lblErr3 for Request Date, and lblErr for Booking To. A missing Booking From shows no marker
    ''' and is displayed inline instead.
    ''' </summary>
    Private Sub cValidate_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cValidate.ServerValidate
        lblErr.Visible = False
        lblErr2.Visible = False
        lblErr3.Visible = False
        lblErr4.Visible = False

        If txtReqBy.LoginID <= 0 Then
            cValidate.ErrorMessage = "The field 'Request By' is required"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            lblErr4.Visible = True
            args.IsValid = False
        ElseIf dtTimeReq.xDateTime = Nothing Then
            cValidate.ErrorMessage = "The field 'Request Date' is required"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            lblErr3.Visible = True
            args.IsValid = False
        ElseIf dtTimeReq.xDateTime > Now Then
            cValidate.ErrorMessage = "The field 'Request Date' has to be a past date"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            lblErr3.Visible = True
            args.IsValid = False
        ElseIf dtTimeFrom.xDateTime = Nothing Then
            cValidate.ErrorMessage = "The field 'Booking From' is required"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.Static
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime = Nothing Then
            cValidate.ErrorMessage = "The field 'Booking To' is required"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            lblErr.Visible = True
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime < Now Then
            cValidate.ErrorMessage = "The field 'Booking To' has to be a future date"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.None
            lblErr.Visible = True
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime <= dtTimeFrom.xDateTime Then
            cValidate.ErrorMessage = "The field 'Booking To' has to be later than the field 'Booking From'"
            cValidate.Display = Web.UI.WebControls.ValidatorDisplay.Static
            lblErr.Visible = True
            args.IsValid = False
        End If
    End Sub

#End Region

End Class
