' Lets a user create a new fixed asset or edit an existing one, picked by the AstID query string
' value. On the first request it fills the asset type and status lists. For an existing asset it
' also copies the stored row and its barcode print quantity into the form. On submit, the page
' validators run first, then DataOk checks the required fields, and only then is the asset updated
' or added through sqlFAMgmtFunctions, its print quantity saved and the window closed. AssetID is
' read again on every request, so it decides both the button caption and whether submit updates or
' inserts.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls.vb_iMenus
Imports iContact
Imports PeterBlum

Public Class AssetEdit
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtAssetID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlAssetType As Global.iControls.iDropDownList
    Protected WithEvents txtItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDetails As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUnitCost As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPORef As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPODate As Global.PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents cvFacID As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents txtFacilityID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRoleID As Global.iContact.iContactPickerACTB
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrintQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlStatus As Global.iControls.iDropDownList
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label
    Protected WithEvents vsThisPage As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.iControls.SingleClickConfirmationButton

    ''' <summary>
    ''' Not kept in view state; Page_Load sets it on every request. A value of 0 means a new asset,
    ''' which is what a missing or non-numeric AstID gives.
    ''' </summary>
    Private AssetID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here
        AssetID = NZInt(Request.QueryString("AstID"), 0)
        txtPODate.xDateTimeFormatInfo = sqlFAMgmtFunctions.DTFI
        ' Lists are filled and data loaded only on the first request; doing it again on postback
        ' would overwrite what the user typed with stored values.
        If Page.IsPostBack = False Then
            ddlAssetType.ConnectionString = ConnStr
            ' The type list gets a leading "-- Please Select --" entry with an empty value, which
            ' DataOk reports as a missing type; the status list gets no blank entry.
            ddlAssetType.Populate(True, "-- Please Select --", "")
            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(False, "", "")
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim sSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim msg As String = ""
        Dim aStatus As String
        Dim aType As String

        If AssetID > 0 Then
            sSQL = "SELECT Asset, AssetType , AssetStatus, RefDoc, DateIn, A.Remarks, Item, A.Details, UnitCost, SupplierRoleID, F.Facility " &
                   "FROM tblFAAssets A " &
                   "LEFT OUTER JOIN tblFAFacilities F ON A.FacilityID = F.FacilityID " &
                   "WHERE AssetID = " & SQLQuotes(AssetID, DBType.DBNumeric)

            dt = New DataTable
            ' Fields are filled only when the call returns a value above zero; otherwise the form
            ' stays blank, though the caption still becomes "Update".
            If ExecSQLDR(sSQL, dt, 240, False, msg) > 0 Then
                dr = dt.Rows(0)
                txtAssetID.Text = NZStr(dr("Asset"), "")
                txtFacilityID.Text = NZStr(dr("Facility"), "")
                aStatus = NZStr(dr("AssetStatus"), "")
                AssignDDL(aStatus, ddlStatus, True, "", 0, True)
                aType = NZStr(dr("AssetType"), "")
                AssignDDL(aType, ddlAssetType, True, "", 0, True)
                txtItem.Text = NZStr(dr("Item"), "")
                txtDetails.Text = NZStr(dr("Details"), "")
                txtUnitCost.Text = NZStr(dr("UnitCost"), "")
                txtRoleID.RoleID = NZInt(dr("SupplierRoleID"), 0)
                txtPORef.Text = NZStr(dr("RefDoc"), "")
                ' A null DateIn becomes DateTime.MinValue rather than leaving the previous value.
                txtPODate.xDate = NZDate(dr("DateIn"), DateTime.MinValue)
                txtRemarks.Text = NZStr(dr("Remarks"), "")
                ' The print quantity comes from its own parameterised query; a null or missing
                ' value shows as 0.
                Using cn As New SqlClient.SqlConnection(ConnStr), cmd As New SqlClient.SqlCommand("SELECT BarcodePrintQty FROM tblFAAssets WHERE AssetID = @AssetID", cn)
                    cmd.Parameters.AddWithValue("@AssetID", AssetID)
                    cn.Open()
                    txtPrintQty.Text = NZInt(cmd.ExecuteScalar(), 0)
                End Using
                dr = Nothing
            End If

            btnSubmit.Text = "Update"
        Else
            btnSubmit.Text = "Save"
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        sqlFAMgmtFunctions.CloseWindow(Page, "", False, "1")
    End Sub

    ''' <summary>
    ''' A blank facility passes here; a non-blank one must resolve to a facility ID above zero.
    ''' Blank is still rejected by DataOk when the status is "A".
    ''' </summary>
    Private Sub cvFacID_ServerValidate(source As Object, args As ServerValidateEventArgs) Handles cvFacID.ServerValidate
        If Len(Trim(txtFacilityID.Text)) > 0 Then
            args.IsValid = (sqlFAMgmtFunctions.GetFacilityID(Trim(txtFacilityID.Text)) > 0)
        Else
            args.IsValid = True
        End If
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        ' Runs every validator, including cvFacID, so DataOk and the save are skipped when any
        ' fails.
        Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If

        If DataOk() = True Then
            If AssetID > 0 Then
                ' Success is any non-zero result, and the facility text is looked up again to pass
                ' its ID. When the call returns zero the window stays open so lblError can show
                ' its message.
                If sqlFAMgmtFunctions.UpdateAssetDetails2(AssetID, txtAssetID.Text, ddlStatus.SelectedValue,
                                                   ddlAssetType.SelectedValue, True, True,
                                                   sqlFAMgmtFunctions.GetFacilityID(txtFacilityID.Text), txtPODate.xDate,
                                                   txtPORef.Text, Nothing, txtItem.Text, txtDetails.Text, txtRemarks.Text,
                                                   NZDbl(txtUnitCost.Text, 0), txtRoleID.RoleID, Nothing, Nothing, 1, -1, lblError.Text, True) <> 0 Then
                    ' Saved only after the main record succeeds; text that isn't a number is
                    ' stored as 0.
                    sqlFAMgmtFunctions.SetAstBarcodePrintQty(AssetID, NZInt(txtPrintQty.Text, 0))
                    sqlFAMgmtFunctions.CloseWindow(Page, "Asset updated.", True, CStr(AssetID))
                End If
            Else
                ' The return value replaces AssetID, and only a positive ID counts as a successful
                ' insert.
                AssetID = sqlFAMgmtFunctions.AddNewAsset2(ddlStatus.SelectedValue, ddlAssetType.SelectedValue, True, True,
                                                   sqlFAMgmtFunctions.GetFacilityID(txtFacilityID.Text), txtPODate.xDate,
                                                   txtPORef.Text, Nothing, txtItem.Text, txtDetails.Text, txtRemarks.Text,
                                                   NZDbl(txtUnitCost.Text, 0), txtRoleID.RoleID, Nothing, Nothing, 1, -1, lblError.Text)
                If AssetID > 0 Then
                    sqlFAMgmtFunctions.SetAstBarcodePrintQty(AssetID, NZInt(txtPrintQty.Text, 0))
                    sqlFAMgmtFunctions.CloseWindow(Page, "Asset saved.", True, CStr(AssetID))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Every rule is checked rather than stopping at the first failure, so all messages appear
    ''' together in lblError, each ending in a line break.
    ''' </summary>
    Private Function DataOk() As Boolean
        DataOk = True       ' Assume True
        lblError.Text = ""

        If Len(ddlAssetType.SelectedValue) = 0 Then
            DataOk = False
            lblError.Text = lblError.Text & "Asset Type is required.<br>"
        End If

        If Len(txtPORef.Text) = 0 Then
            DataOk = False
            lblError.Text = lblError.Text & "PO No is required.<br>"
        End If

        If txtPODate.xIsEmpty Then
            DataOk = False
            lblError.Text = lblError.Text & "PO Date is required.<br>"
        End If

        If Len(txtItem.Text) = 0 Then
            DataOk = False
            lblError.Text = lblError.Text & "Item is required.<br>"
        End If

        ' Unit cost is optional, but when entered it must be numeric; an empty value is later
        ' saved as 0 through NZDbl.
        If Len(txtUnitCost.Text) > 0 And Not IsNumeric(txtUnitCost.Text) Then
            DataOk = False
            lblError.Text = lblError.Text & "Invalid Unit Cost.<br>"
        End If

        ' A facility is required only for status "A". For example, status "A" with a blank
        ' facility fails here, while any other status with a blank facility passes.
        If ddlStatus.SelectedValue = "A" And Len(Trim(txtFacilityID.Text)) < 1 Then
            DataOk = False
            lblError.Text = lblError.Text & "Facility ID is required.<br>"
        End If

    End Function

End Class
