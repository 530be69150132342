Option Explicit On

Imports System.Globalization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports IGWebAppSecure
Imports FacAssetKeyGen
Imports PeterBlum.PetersDatePackage

''' <summary>
''' Lets the user create or edit one asset booking request, and cancel it. On the first request the
''' page saves the referrer and the query-string specifiers in ViewState, fills the asset list and
''' loads the booking named by ABID; if ABID is missing or not numeric, it shows blank fields for a
''' new request. ViewState("ABID") and ViewState("RequestedBy") carry the booking's identity across
''' postbacks, and both save buttons read them. Those buttons run only when cValidate passes. They
''' then update or insert the booking and go back to the referrer, unless an e-mail error string
''' comes back.
''' </summary>
Public Class UserAstBookEdit
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' InitializeComponent creates SqlConnection1 here, before Page_Load sets its connection
    ''' string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both date pickers get this format on every request, including postbacks: day, two-digit
        ' month and four-digit year, separated by spaces.
        Dim di As New DateTimeFormatInfo

        ' Put user code to initialize the page here
        ' Set the ShortDatePattern.
        di.DateSeparator = " "
        di.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = di
        dtTo.xDateTimeFormatInfo = di
        ' SqlConnection1 is created anew in InitializeComponent on each request, so its connection
        ' string must be set again each time.
        SqlConnection1.ConnectionString = ConnStr
        ' lblErr stays hidden unless cValidate_ServerValidate shows it for a failing rule.
        lblErr.Visible = False

        If Not IsPostBack Then
            'sets referring page...
            SaveReferrer(ViewState)

            cmbAsset.ConnectionString = ConnStr
            ' The session's RecipientString is used as the whole WHERE condition, so it must hold
            ' a valid SQL predicate for this table.
            cmbAsset.SQLString = "SELECT AssetID, Asset FROM tblFAAssets WHERE " & System.Web.HttpContext.Current.Session("RecipientString") & " ORDER BY Asset"
            cmbAsset.Populate(True, "", "")
            'this saves any specifiers...
            If Len(Request.QueryString.Item("DF")) > 0 Then ViewState("DF") = Request.QueryString.Item("DF")
            If Len(Request.QueryString.Item("SF")) > 0 Then ViewState("SF") = Request.QueryString.Item("SF")
            If Len(Request.QueryString.Item("FT")) > 0 Then ViewState("FT") = Request.QueryString.Item("FT")
            If Len(Request.QueryString.Item("VWH")) > 0 Then ViewState("VWH") = Request.QueryString.Item("VWH")
            If Len(Request.QueryString.Item("VWR")) > 0 Then ViewState("VWR") = Request.QueryString.Item("VWR")
            If Len(Request.QueryString.Item("VWT")) > 0 Then ViewState("VWT") = Request.QueryString.Item("VWT")

            ' A missing or non-numeric ABID becomes "0", which LoadInitialData treats as a new
            ' booking.
            If IsNumeric(Request.QueryString.Item("ABID")) Then
                ViewState("ABID") = Request.QueryString.Item("ABID")
            Else
                ViewState("ABID") = "0"
            End If
            LoadInitialData(CInt(ViewState("ABID")))
        End If
    End Sub

    ''' <summary>
    ''' Fills the form from tblFAAssetBooking and sets which buttons are shown. Any runtime error
    ''' jumps to L1, which reports the error and hides both save buttons.
    ''' </summary>
    Private Sub LoadInitialData(Optional ByVal AssetBookingID As Integer = 0)
        On Error GoTo L1

        ' The command is built for every ID but is executed only when AssetBookingID is positive.
        Dim MyCommand As SqlCommand = New SqlCommand("SELECT AssetID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus, ProcessedDate, ProcessedBy, Comments, CaseID FROM tblFAAssetBooking WHERE (AssetBookingID=" & AssetBookingID & ")", SqlConnection1)
        SqlConnection1.Open()
        Dim dr As SqlDataReader
        ' Zero or negative IDs show defaults: request time now, the current user as requester, and
        ' both booking times set to now.
        If AssetBookingID <= 0 Then
            lblAstBookID.Text = "New Asset Booking"
            lblReqDate.Text = Format(Now(), "d MMM yyyy, HH:mm")
            lblReqBy.Text = IGWebAppSecure.Main.GetCurrentDispName()
            dtTimeFrom.xDateTime = Now()
            dtTimeTo.xDateTime = Now()
            btnUpdate.Text = "Submit Request"
            btnUpdate.Visible = True
            btnCancelRequest.Visible = False
        Else
            lblAstBookID.Text = CStr(AssetBookingID)
            dr = MyCommand.ExecuteReader(CommandBehavior.SingleRow)
            ' If no row matches, the fields keep their earlier values and the buttons keep their
            ' earlier visibility.
            If dr.Read() Then
                UpdPeterDateTime(dr("DateFrom"), dtTimeFrom, dtFrom, False)
                UpdPeterDateTime(dr("DateTo"), dtTimeTo, dtTo, False)
                If Not IsDBNull(dr("ProcessedDate")) Then
                    lblProcessedDate.Text = Format(dr("ProcessedDate"), "d MMM yyyy, HH:mm")
                Else
                    lblProcessedDate.Text = ""
                End If
                If Not IsDBNull(dr("ProcessedBy")) Then
                    lblProcessedBy.Text = IGWebAppSecure.Main.GetDisplayName(CInt(dr("ProcessedBy")))
                Else
                    lblProcessedBy.Text = ""
                End If
                lblReqDate.Text = Format(dr("RequestDate"), "d MMM yyyy, HH:mm")
                lblReqBy.Text = IGWebAppSecure.Main.GetDisplayName(CInt(dr("RequestedBy")))
                ' The original requester is kept here so that an update by this page passes the
                ' same RequestedBy back.
                ViewState("RequestedBy") = CInt(dr("RequestedBy"))
                cmbAsset.SelectedValue = NZStr(dr("AssetID"), "")
                txtBookComments.Text = NZStr(dr("RequestComments"), "")
                lblComments.Text = NZStr(dr("Comments"), "")
                'check if booking is not too far in the past...
                If dr("DateTo") > Now() Then
                    Dim tmpstr As String = GetAstBookStatus(AssetBookingID, False)
                    If tmpstr = "P" Then
                        lblStatus.Text = "Pending"
                        lblLocked.Visible = False
                        btnUpdate.Text = "Re-submit Request"
                        btnUpdate.Visible = True
                        btnCancelRequest.Visible = True
                    ElseIf tmpstr = "A" Then
                        lblStatus.Text = "Approved"
                        lblLocked.Visible = True
                        btnUpdate.Visible = False
                        btnCancelRequest.Visible = False
                    ElseIf tmpstr = "D" Then
                        lblStatus.Text = "Denied"
                        lblLocked.Visible = True
                        btnUpdate.Visible = False
                        btnCancelRequest.Visible = False
                    ElseIf tmpstr = "C" Then
                        lblStatus.Text = "Cancelled"
                        lblLocked.Visible = False
                        btnUpdate.Text = "Re-submit Request"
                        btnUpdate.Visible = True
                        btnCancelRequest.Visible = False
                    End If
                Else
                    btnUpdate.Visible = False
                    btnCancelRequest.Visible = False
                End If
                dr.Close()
            End If
        End If
' Both the normal and the error path pass through here, so the connection is closed in either
' case.
L0:
        SqlConnection1.Close()
        dr = Nothing
        MyCommand = Nothing
        Exit Sub
L1:
        ' The error text is passed through cValidate with no inline display, and both buttons are
        ' hidden so a partly loaded form cannot be saved.
        cValidate.ErrorMessage = Err.Description
        cValidate.IsValid = False
        cValidate.Display = ValidatorDisplay.None
        btnUpdate.Visible = False
        btnCancelRequest.Visible = False
        GoTo L0
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        BackToReferrer(ViewState)
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' Reloads the stored booking, which throws away unsaved edits on the form.
        LoadInitialData(CInt(ViewState("ABID")))
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' A positive ABID means update an existing booking; otherwise a new one is inserted.
        Dim AstBookID As Integer = CInt(ViewState("ABID"))
        Dim EmailError As String = String.Empty
        'Validate page
        If Page.IsValid Then
            If AstBookID > 0 Then
                UpdateAstBookReq(AstBookID, CType(cmbAsset.SelectedValue, Integer), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, CInt(ViewState("RequestedBy")), txtBookComments.Text, EmailError)
            Else
                ' A new request passes -1 where an update passes the stored requester, and the
                ' returned ID replaces AstBookID.
                AstBookID = AddNewAstBookReq(CType(cmbAsset.SelectedValue, Integer), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, EmailError)
            End If
            ' A non-empty error keeps the user on the page and shows the message through cValidate
            ' instead of leaving.
            If Len(EmailError) > 0 Then
                cValidate.ErrorMessage = EmailError
                cValidate.IsValid = False
                cValidate.Display = ValidatorDisplay.None

            Else
                'back to referrer...
                BackToReferrer(ViewState)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Saves the current edits first, then marks the booking cancelled. For a new request this
    ''' means it is inserted and cancelled straight away.
    ''' </summary>
    Private Sub btnCancelRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelRequest.Click
        Dim AstBookID As Integer = CInt(ViewState("ABID"))
        Dim EmailError As String = String.Empty
        'Validate page
        If Page.IsValid Then
            If AstBookID > 0 Then
                UpdateAstBookReq(AstBookID, CType(cmbAsset.SelectedValue, Integer), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, CInt(ViewState("RequestedBy")), txtBookComments.Text, EmailError)
            Else
                AstBookID = AddNewAstBookReq(CType(cmbAsset.SelectedValue, Integer), dtTimeFrom.xDateTime, dtTimeTo.xDateTime, Nothing, -1, txtBookComments.Text, EmailError)
            End If
            ' The status changes to "C" only if the save gave no error and produced a positive ID.
            ' For example, if AddNewAstBookReq returned 0, the status call is skipped.
            If Len(EmailError) = 0 And AstBookID > 0 Then
                UserUpdateAstBookStatus(AstBookID, "C", EmailError)
            End If
            If Len(EmailError) > 0 Then
                cValidate.ErrorMessage = EmailError
                cValidate.IsValid = False
                cValidate.Display = ValidatorDisplay.None

            Else
                'back to referrer...
                BackToReferrer(ViewState)
            End If
        End If
    End Sub

    Private Sub cValidate_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cValidate.ServerValidate
        ' The rules are checked in order and the first failure wins. An unset picker value equal
        ' to CDate(Nothing), the minimum date, counts as empty.
        If dtTimeFrom.xDateTime = CDate(Nothing) Then
            cValidate.ErrorMessage = "The field 'Booking From' is required"
            cValidate.Display = ValidatorDisplay.Static
            lblErr.Visible = False
            args.IsValid = False
        ElseIf dtTimeTo.xDateTime = CDate(Nothing) Then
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
