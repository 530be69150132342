Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PeterBlum.PetersDatePackage
Imports Telerik.Web.UI
Imports IGWebAppSecure
Imports System.Globalization

''' <summary>
''' The page lets a user create or edit a facility booking request stored in tblFAFacilityBooking.
''' On first load it copies the booking ID and several pass-through keys from the query string into
''' ViewState, fills the facility list and loads the booking into the form. The stored booking ID
''' then drives the Revert, Update and Cancel Request postbacks. Submitting updates an existing
''' request or adds a new one, and Cancel Request saves the same way before marking the request
''' cancelled. The custom validator checks the date range and is also reused to show database and
''' save errors.
''' </summary>
Public Class UserFacBookEdit
    Inherits System.Web.UI.Page

    Protected WithEvents SqlConnection1 As SqlConnection

#Region " Web Form Designer Generated Code "

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#Region " Event Functions "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' With a space separator and the "d MM yyyy" pattern, day 5 of March shows as "5 03"
        ' followed by the four-digit year.
        Dim sdateformat As New DateTimeFormatInfo
        sdateformat.DateSeparator = " "
        sdateformat.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = sdateformat
        dtTo.xDateTimeFormatInfo = sdateformat

        ' The connection is created fresh in InitializeComponent on every request, so its
        ' connection string must be set on every load, postbacks included.
        SqlConnection1.ConnectionString = ConnStr
        ' Hidden on each request; the validator turns it back on only for the failures that need
        ' it.
        lblErr.Visible = False
        If Not IsPostBack Then
            ' The referrer is saved once, on first load, so Cancel and a successful submit can
            ' return to the page that opened this one.
            Call SaveReferrer(ViewState)

            cmbFacility.ConnectionString = ConnStr
            ' The session value is appended as the whole WHERE condition, so it must already be a
            ' complete SQL condition limiting which facilities this user may book.
            cmbFacility.SQLString = "SELECT FacilityID, Facility FROM tblFAFacilities WHERE " & HttpContext.Current.Session("RecipientString") & " ORDER BY Facility"

            cmbFacility.Populate(True)

            ' DF, SF, FT, VWH, VWR and VWT are copied only when present. They are kept in
            ' ViewState so they survive postbacks, though this page never reads them itself.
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
            If Len(Request.QueryString("VWR")) > 0 Then
                ViewState("VWR") = Request.QueryString("VWR")
            End If
            If Len(Request.QueryString("VWT")) > 0 Then
                ViewState("VWT") = Request.QueryString("VWT")
            End If
            ' A missing or non-numeric FBID becomes "0". LoadInitialData treats that as a new
            ' booking, and the Update handler treats it as a request to add one.
            If IsNumeric(Request.QueryString("FBID")) Then
                ViewState("FBID") = Request.QueryString("FBID")
            Else
                ViewState("FBID") = "0"
            End If

            Call LoadInitialData(ViewState("FBID"))
        End If
    End Sub

#End Region

#Region " SQL Handling Functions "

    Private Sub LoadInitialData(Optional ByVal FacilityBookingID As Integer = 0)
        ' Any runtime error jumps to Err_. The success path also falls through to Err_, where
        ' Err.Number is zero, so the connection is closed either way.
        On Error GoTo Err_

        Dim cmd = New SqlCommand("SELECT FacilityID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus, ProcessedDate, ProcessedBy, Comments, CaseID FROM tblFAFacilityBooking WHERE (FacilityBookingID=" & FacilityBookingID & ")", SqlConnection1)
        Dim rst As SqlDataReader

        SqlConnection1.Open()

        ' A new booking runs no query. It fills default request details and shows only the submit
        ' button.
        If FacilityBookingID <= 0 Then
            lblFacBookID.Text = "New Facility Booking"
            lblReqDate.Text = Format(Now(), "d MMM yyyy, HH:mm")
            lblReqBy.Text = GetCurrentDispName()
            dtTimeFrom.xDateTime = Now()
            dtTimeTo.xDateTime = Now()
            btnUpdate.Text = "Submit Request"
            btnUpdate.Visible = True
            btnCancelRequest.Visible = False
        Else
            lblFacBookID.Text = FacilityBookingID

            ' SingleRow is enough because the ID selects one booking. If no row comes back, the
            ' form keeps only the ID label.
            rst = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If rst.Read() Then

                Call UpdPeterDateTime(rst.Item("DateFrom"), dtTimeFrom, dtFrom, False)
                Call UpdPeterDateTime(rst.Item("DateTo"), dtTimeTo, dtTo, False)

                If Not IsDBNull(rst.Item("ProcessedDate")) Then
                    lblProcessedDate.Text = Format(rst.Item("ProcessedDate"), "d MMM yyyy, HH:mm")
                Else
                    lblProcessedDate.Text = ""
                End If

                If Not IsDBNull(rst.Item("ProcessedBy")) Then
                    lblProcessedBy.Text = GetDisplayName(rst.Item("ProcessedBy"))
                Else
                    lblProcessedBy.Text = ""
                End If

                lblReqDate.Text = Format(rst.Item("RequestDate"), "d MMM yyyy, HH:mm")

                lblReqBy.Text = GetDisplayName(rst.Item("RequestedBy"))

                cmbFacility.SelectedValue = NZStr(rst.Item("FacilityID"))

                txtBookComments.Text = NZStr(rst.Item("RequestComments"))
                lblComments.Text = NZStr(rst.Item("Comments"))

                ' Only bookings ending in the future can change. For past bookings both buttons
                ' are hidden and the status label is left untouched. The status comes from
                ' GetFacBookStatus, not from the ApprovalStatus column read here. An unrecognised
                ' code matches no case and leaves button visibility as it was.
                If rst.Item("DateTo") > Now() Then
                    Select Case GetFacBookStatus(FacilityBookingID)
                        Case "P"
                            lblStatus.Text = "Pending"
                            lblLocked.Visible = False
                            btnUpdate.Text = "Re-submit Request"
                            btnUpdate.Visible = True
                            btnCancelRequest.Visible = True
                        Case "A"
                            lblStatus.Text = "Approved"
                            lblLocked.Visible = True
                            btnUpdate.Visible = False
                            btnCancelRequest.Visible = False
                        Case "D"
                            lblStatus.Text = "Denied"
                            lblLocked.Visible = True
                            btnUpdate.Visible = False
                            btnCancelRequest.Visible = False
                        Case "C"
                            lblStatus.Text = "Cancelled"
                            lblLocked.Visible = False
                            btnUpdate.Text = "Re-submit Request"
                            btnUpdate.Visible = True
                            btnCancelRequest.Visible = False
                    End Select
                Else
                    btnUpdate.Visible = False
                    btnCancelRequest.Visible = False
                End If

                rst.Close()

            End If
        End If

Err_:
        If Err.Number <> 0 Then
            ' Display None keeps the text out of the validator's own spot, and setting IsValid to
            ' False makes Page.IsValid fail.
            cValidate.ErrorMessage = Err.Description
            cValidate.IsValid = False
            cValidate.Display = ValidatorDisplay.None
        End If
        SqlConnection1.Close()

        rst = Nothing
        cmd = Nothing
    End Sub

#End Region

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Return to previous page
        Call BackToReferrer(ViewState)
    End Sub

    Private Sub btnRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' Reloads the stored booking from the database, discarding any unsaved edits on the form.
        Call LoadInitialData(ViewState("FBID"))
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' The ViewState string is converted to Integer; a value of 0 means the booking has not
        ' been saved yet.
        Dim NewFacBookID As Integer = ViewState("FBID")
        Dim ErrStr As String = String.Empty

        If Page.IsValid Then
            If NewFacBookID > 0 Then
                ' ErrStr is filled by the called routine, and an empty string means the save
                ' succeeded.
                Call UpdateFacBookReq(NewFacBookID, cmbFacility.SelectedValue, dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, ErrStr)
            Else
                NewFacBookID = AddNewFacBookReq(cmbFacility.SelectedValue, dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, ErrStr)
            End If
            ' On failure the user stays on the page with the message; only a clean save returns to
            ' the referrer.
            If Len(ErrStr) > 0 Then
                cValidate.ErrorMessage = ErrStr
                cValidate.IsValid = False
                cValidate.Display = ValidatorDisplay.None
            Else
                Call BackToReferrer(ViewState)
            End If
        End If
    End Sub

    Private Sub btnCancelRequest_Click(sender As Object, e As EventArgs) Handles btnCancelRequest.Click
        ' The current form is saved first, adding the booking if it is new, so the cancellation
        ' applies to the saved values.
        Dim NewFacBookID As Integer = ViewState("FBID")
        Dim ErrStr As String = String.Empty

        If Page.IsValid Then
            If NewFacBookID > 0 Then
                Call UpdateFacBookReq(NewFacBookID, cmbFacility.SelectedValue, dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, ErrStr)
            Else
                NewFacBookID = AddNewFacBookReq(cmbFacility.SelectedValue, dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, ErrStr)
            End If
            ' The status is set to "C" only when the save reported no error and produced a
            ' positive booking ID.
            If Len(ErrStr) = 0 And NewFacBookID > 0 Then
                UserUpdateFacBookStatus(NewFacBookID, "C", ErrStr)
            End If
            If Len(ErrStr) > 0 Then
                cValidate.ErrorMessage = ErrStr
                cValidate.IsValid = False
                cValidate.Display = ValidatorDisplay.None
            Else
                Call BackToReferrer(ViewState)
            End If
        End If
    End Sub

    Private Sub cValidate_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cValidate.ServerValidate
        ' The checks run in order and the first failure wins. An empty From gives the first
        ' message. A To time before now gives the future-date message. A To equal to From fails
        ' the last check because it uses <=. If every check passes, args.IsValid stays at its
        ' default of True.
        If dtTimeFrom.xDateTime = Nothing Then
            cValidate.ErrorMessage = "The field 'Booking From' is required"
            ' Only the 'Booking From' and ordering failures show inline. The other failures show
            ' lblErr instead.
            cValidate.Display = ValidatorDisplay.Static
            lblErr.Visible = False
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime = Nothing Then
            cValidate.ErrorMessage = "The field 'Booking To' is required"
            cValidate.Display = ValidatorDisplay.None
            lblErr.Visible = True
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime < Now() Then
            cValidate.ErrorMessage = "The field 'Booking To' has to be a future date"
            cValidate.Display = ValidatorDisplay.None
            lblErr.Visible = True
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime <= dtTimeFrom.xDateTime Then
            cValidate.ErrorMessage = "The field 'Booking To' has to be later than the field 'Booking From'"
            cValidate.Display = ValidatorDisplay.Static
            lblErr.Visible = True
            args.IsValid = False
        End If

    End Sub

End Class
