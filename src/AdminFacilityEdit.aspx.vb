''' <summary>
''' Edits one facility record or adds a new one, chosen by the FID query value that is kept in
''' ViewState across postbacks. On first load the page records the referrer and any SF and SD search
''' values, fills the status and type lists, and calls LoadInitialData. LoadInitialData reads the
''' row into the form or, for an ID of 0 or less, shows add defaults from app settings. Update
''' validates, then updates the row or adds a new one, stores the barcode print quantity under the
''' resulting ID and returns to the referrer. Revert reloads from the database, and Cancel returns
''' without saving.
''' </summary>
Public Class AdminFacilityEdit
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
        ' The connection string is set on every request, postbacks included, because Revert and
        ' the validators can reach the database after the first load.
        Me.SqlConnection1.ConnectionString = modData.ConnStr
        If Not IsPostBack Then
            SaveReferrer(ViewState)
            cmbFacStatus.ConnectionString = ConnStr
            cmbFacStatus.Populate(False, "", "")
            cmbFacType.ConnectionString = ConnStr
            cmbFacType.Populate(False, "", "")
            If Len(Request.QueryString("SF")) > 0 Then ViewState("SF") = Request.QueryString("SF")     'Search Facility
            If Len(Request.QueryString("SD")) > 0 Then ViewState("SD") = Request.QueryString("SD")     'Search Details
            ' Any non-numeric or absent FID becomes "0", so CInt on ViewState("FID") elsewhere
            ' always gets a number and the page falls into add mode.
            If IsNumeric(Request.QueryString("FID")) Then
                ViewState("FID") = Request.QueryString("FID")
            Else
                ViewState("FID") = "0"
            End If
            LoadInitialData(CInt(ViewState("FID")))
        End If
    End Sub
    Private Sub LoadInitialData(Optional ByVal FacilityID As Integer = 0)
        On Error GoTo L1
        ' FacilityID is an Integer, so only digits and a sign can reach the concatenated SQL text.
        Dim sCmd As New SqlClient.SqlCommand("SELECT Facility, FacilityType, FacilityStatus, Location, Details, CanAssign, AutoApprove, LastCheck, Target, AdminTarget, BarcodePrintQty FROM tblFAFacilities WHERE (FacilityID=" & FacilityID & ")", Me.SqlConnection1)
        Me.SqlConnection1.Open()
        Dim oRS As SqlClient.SqlDataReader

        ' An ID of 0 or below (the Add link sends no FID, which becomes 0) shows the add defaults,
        ' as btnUpdate inserts for such an ID.
        If FacilityID <= 0 Then
            lblTitle.Text = "Add New Facility"
            lblFacilityID.Text = "New Facility"
            txtTarget.Text = System.Configuration.ConfigurationManager.AppSettings("FA_DefFacilityUser")
            txtAdminTarget.Text = System.Configuration.ConfigurationManager.AppSettings("FA_DefFacilityAdmin")
        Else
            lblTitle.Text = "Edit Facility"
            lblFacilityID.Text = FacilityID
            ' SingleRow is used because FacilityID selects at most one facility; if no row is
            ' found, the edit title shows with empty fields.
            oRS = sCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oRS.Read Then
                txtFacility.Text = oRS("Facility")
                cmbFacType.SelectedValue = NZStr(oRS("FacilityType"), "")
                cmbFacStatus.SelectedValue = NZStr(oRS("FacilityStatus"), "")
                txtPrintQty.Text = NZInt(oRS("BarcodePrintQty"), 0)
                txtLocation.Text = NZStr(oRS("Location"), "")
                txtDetails.Text = NZStr(oRS("Details"), "")
                ' A stored value of 1 means checked; any other number leaves the box clear.
                chkCanAssign.Checked = (oRS("CanAssign") = 1)
                chkAutoApprove.Checked = (oRS("AutoApprove") = 1)
                UpdPeterDateTime(oRS("LastCheck"), dtTimeLastChecked, dtLastChecked, False)
                txtTarget.Text = NZStr(oRS("Target"), "")
                txtAdminTarget.Text = NZStr(oRS("AdminTarget"), "")
                oRS.Close()
            End If
        End If
' Both normal completion and any runtime error end here, so the connection is closed either way;
' controls filled before an error keep their values.
L0:     Me.SqlConnection1.Close()
        oRS = Nothing
        sCmd = Nothing
        Exit Sub
L1:     GoTo L0
    End Sub

    Private Sub ValidateFacility_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles ValidateFacility.ServerValidate
        ' This is ANDed with the existing IsValid so an earlier failure is not overwritten.
        args.IsValid = IsValidFacility(args.Value, CInt(ViewState("FID"))) And args.IsValid
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        BackToReferrer(ViewState)
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' This discards unsaved edits by rereading the row, or by resetting the target defaults in
        ' add mode.
        LoadInitialData(CInt(ViewState("FID")))
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim iFacID As Integer = CInt(ViewState("FID"))
        ' IsValidFacility is checked again here in case the validator's result was not applied.
        If Page.IsValid And IsValidFacility(txtFacility.Text, iFacID) Then
            If iFacID > 0 Then
                UpdateFacilityDetails(iFacID, txtFacility.Text, cmbFacStatus.SelectedValue, cmbFacType.SelectedValue,
                        chkCanAssign.Checked, chkAutoApprove.Checked, txtLocation.Text,
                        IIf(Len(dtTimeLastChecked.Text) > 0, dtTimeLastChecked.xDateTime, Nothing), txtDetails.Text, txtTarget.Text, txtAdminTarget.Text)
            Else
                ' AddNewFacility's return value replaces the 0 ID, so the print quantity below is
                ' saved against the new row.
                iFacID = AddNewFacility(txtFacility.Text, cmbFacStatus.SelectedValue, cmbFacType.SelectedValue,
                        chkCanAssign.Checked, chkAutoApprove.Checked, txtLocation.Text,
                        IIf(Len(dtTimeLastChecked.Text) > 0, dtTimeLastChecked.xDateTime, Nothing), txtDetails.Text, txtTarget.Text, txtAdminTarget.Text)
            End If
            SetFacBarcodePrintQty(iFacID, NZInt(txtPrintQty.Text, 0))
            BackToReferrer(ViewState)
        End If
    End Sub
End Class
