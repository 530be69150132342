' Lets a user create or edit one facility record and move its assets to another facility. Each
' request reads the facility ID from the FacID query value. The first load fills the dropdowns,
' sets the default asset sort and calls LoadData, which shows the stored record and its assets or
' the defaults for a new facility. Submit validates, joins campus and block into a location
' string, then updates or adds the record and closes the window on success. The sort column and
' direction live in ViewState so that LoadAssets can query again on later postbacks.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports IGWebAppSecure.sqlCoreFunctions

Public Class FacilityEdit
    Inherits Page

    ''' <summary>
    ''' Read again on every request because page fields are not kept between postbacks; zero or less
    ''' means a new facility is being added.
    ''' </summary>
    Private FacilityID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Label text persists across postbacks and later code appends to lblError with &=, so both
        ' labels are cleared first to stop old messages piling up.
        lblError.Text = ""
        lblAError.Text = ""
        FacilityID = NZInt(Request.QueryString("FacID"), 0)

        If Not IsPostBack Then
            ddlRoomType.ConnectionString = ConnStr
            ' DataOk treats an empty SelectedValue as no facility type chosen, which matches the
            ' empty value given to the placeholder here.
            ddlRoomType.Populate(True, "-- Please Select --", "")
            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(False, "", "")

            ' LoadAssets joins Sort and Order straight into ORDER BY; an empty Order sorts
            ' ascending and " DESC" sorts descending.
            ViewState("Sort") = "AssetType"
            ViewState("Order") = ""

            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim sSQL As String
        Dim rsData As DataTable

        If FacilityID > 0 Then
            sSQL = "SELECT Facility, FacilityStatus, FacilityType, Capacity, Location, Details, Owner, AutoApprove, BookingNotification, Target, AdminTarget,UDF1,UDF2" & GetSelectFacilityFieldsSQL("tblFAFacilities.") & " FROM tblFAFacilities WHERE FacilityID = " & SQLQuotes(FacilityID, DBType.DBNumeric)

            rsData = New DataTable
            ' Fields are filled only when a row comes back; with no row they stay blank, but the
            ' button still reads Update.
            If ExecSQLDR(sSQL, rsData, 240, False, "") > 0 Then
                Dim datarow As DataRow = rsData.Rows(0)
                txtFacID.Text = NZStr(datarow("Facility"), "")
                AssignDDL(NZStr(datarow("FacilityStatus"), ""), ddlStatus, True, "", 0, True)
                AssignDDL(NZStr(datarow("FacilityType"), ""), ddlRoomType, True, "", 0, True)

                'SET UDF1 AS CAMPUS and UDF2 AS LEVEL
                txtCampus.Text = NZStr(datarow("UDF1"), "")
                txtBlock.Text = NZStr(datarow("UDF2"), "")
                ' When both stored fields are empty, the values are taken from Location. For
                ' example, "North\B2\R5" gives campus "North" and block "B2", and the third part
                ' is ignored. "North" alone sets only the campus.
                If Len(txtCampus.Text) + Len(txtBlock.Text) = 0 Then
                    'MAKE CAMPUS = VALUE BEFORE THE FIRST \
                    'MAKE LEVEL = TEXT AFTER THE FIRST \
                    Dim sFacility() As String = Split(NZStr(datarow("Location"), ""), "\", 3)
                    'CAMPUS
                    If sFacility.Length > 0 Then txtCampus.Text = sFacility(0)
                    'BLOCK
                    If sFacility.Length > 1 Then txtBlock.Text = sFacility(1)
                End If


                txtCapacity.Text = NZInt(datarow("Capacity"), 0)
                txtDetails.Text = NZStr(datarow("Details"), "")
                ' The box is ticked only when the stored value is exactly 1.
                cbxBKNotification.Checked = NZInt(datarow("BookingNotification"), 0) = 1
                txtRoleID.RoleID = NZInt(datarow("Owner"), 0)
                rblAutoApproval.SelectedValue = NZStr(datarow("AutoApprove"), "")
                txtAdminTarget.Text = NZStr(datarow("AdminTarget"), "")
                txtTarget.Text = NZStr(datarow("Target"), "")
                datarow = Nothing
            End If

            ' Assets are listed only for an existing facility, because a new one has no ID to
            ' filter on.
            btnSubmit.Text = "Update"
            LoadAssets()
        Else
            txtAdminTarget.Text = OverallFacAdminTarget
            txtTarget.Text = "{Everyone}"
            btnSubmit.Text = "Save"
        End If
    End Sub

    Private Sub LoadAssets()
        Dim sSQL As String
        Dim rsData As DataTable
        ' Asset is added as a second sort key unless it is already the sort column. For example,
        ' Sort "AssetType" with Order " DESC" gives "ORDER BY AssetType DESC, Asset".
        sSQL = "SELECT AssetID, Asset, AssetType, Item, Details, LKS.Description" _
                & " FROM tblFAAssets A INNER JOIN tblFALookup LKS ON A.AssetStatus = LKS.LookupKey AND LKS.LookupCat = 'ASTSTAT'" _
                & " WHERE FacilityID = " & SQLQuotes(FacilityID, DBType.DBNumeric) _
                & " ORDER BY " & ViewState("Sort") & ViewState("Order") _
                & IIf(ViewState("Sort") <> "Asset", ", Asset", "")
        rsData = New DataTable
        If ExecSQLDR(sSQL, rsData, 240, False, "") > 0 Then
            dgAssets.DataSource = rsData
            dgAssets.DataBind()
        End If
        ' When the query returns no rows the grid is not bound again, so hiding it keeps stale
        ' rows from showing.
        dgAssets.Visible = rsData.Rows.Count > 0
    End Sub


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        CloseWindow(Page, "", False, "1")

    End Sub

    Private Sub cvFacID_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvFacID.ServerValidate
        ' Passes the current FacilityID, which is 0 when adding, along with the entered text to
        ' the check.
        args.IsValid = IsValidFacility(txtFacID.Text, FacilityID)
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        ' The validators and DataOk must both pass before anything is saved.
        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        If DataOk() Then
            Dim arFields As Hashtable = sqlFAMgmtFunctions.CloneFacilityFields()
            UpdateUserDefineFields(arFields, "UDF1", txtCampus.Text)
            UpdateUserDefineFields(arFields, "UDF2", txtBlock.Text)
            ' Rebuilds the location in the same backslash form that LoadData splits. For example,
            ' campus "North" and block "B2" give "North\B2", and an empty block gives "North".
            Dim sFacility As String = txtCampus.Text
            If Len(txtBlock.Text) > 0 Then
                sFacility = sFacility & "\" & txtBlock.Text
            End If
            If FacilityID > 0 Then
                ' The auto-approval value is passed here as the result of comparing it with 1,
                ' while the add call below passes the selected value itself.
                If UpdateFacilityDetails2(FacilityID,
                                         txtFacID.Text,
                                         ddlStatus.SelectedValue,
                                         ddlRoomType.SelectedValue,
                                         True,
                                         rblAutoApproval.SelectedValue = 1,
                                         sFacility,
                                         NZInt(txtCapacity.Text, 0),
                                         Nothing,
                                         txtDetails.Text,
                                         txtRoleID.RoleID,
                                         cbxBKNotification.Checked,
                                         txtTarget.Text,
                                         txtAdminTarget.Text,
                                          arFields) Then

                    CloseWindow(Page, "Facility updated.", True, CStr(FacilityID))
                Else
                    lblError.Text &= "Error updating facility record.<br>"
                End If
            Else
                ' A positive return is the new record's ID. It is kept in FacilityID and handed to
                ' CloseWindow.
                FacilityID = AddNewFacility2(txtFacID.Text,
                                                ddlStatus.SelectedValue,
                                                ddlRoomType.SelectedValue,
                                                True,
                                                rblAutoApproval.SelectedValue,
                                                 sFacility,
                                                NZInt(txtCapacity.Text, 0),
                                                Nothing,
                                                txtDetails.Text,
                                                txtRoleID.RoleID,
                                                cbxBKNotification.Checked,
                                                txtTarget.Text,
                                                txtAdminTarget.Text,
                                                 arFields)
                If FacilityID > 0 Then
                    CloseWindow(Page, "Facility saved.", True, CStr(FacilityID))
                Else
                    lblError.Text &= "Error saving facility record.<br>"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every check runs, so all messages build up together, and the result is False if any check
    ''' fails. An empty capacity is allowed and is saved as 0 through NZInt.
    ''' </summary>
    Private Function DataOk() As Boolean
        DataOk = True
        If Len(ddlRoomType.SelectedValue) = 0 Then
            DataOk = False
            lblError.Text &= "Facility Type is required.<br>"
        End If
        ' A block (level) needs a campus; the block itself may be left empty.
        If Len(txtBlock.Text) > 0 AndAlso Len(txtCampus.Text) = 0 Then
            DataOk = False
            lblError.Text &= "Facility is required when level is specified.<br>"
        End If
        If Len(txtCapacity.Text) > 0 Then
            If Not IsNumeric(txtCapacity.Text) Then
                DataOk = False
                lblError.Text &= "Invalid seating capacity (lesson).<br>"
            ElseIf NZInt(txtCapacity.Text, 0) < 0 Then
                DataOk = False
                lblError.Text &= "Invalid seating capacity (lesson).<br>"
            End If
        End If

    End Function

    Private Sub dgAssets_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgAssets.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim cbxHead As CheckBox = CType(e.Item.FindControl("cbxSelectAll"), CheckBox)
            ' Wires the header checkbox to the client-side SelectAll function, passing its own
            ' client ID.
            cbxHead.Attributes.Add("onclick", "javascript:SelectAll('" & cbxHead.ClientID & "')")
        End If
    End Sub

    Private Sub dgAssets_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles dgAssets.SortCommand
        ' Clicking the current sort column flips between ascending and descending, while a new
        ' column starts ascending. For example, clicking AssetType twice from the default gives "
        ' DESC".
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If
        LoadAssets()
    End Sub

    Private Sub btnTransfer_Click(sender As Object, e As EventArgs) Handles btnTransfer.Click
        Dim AssetID As Integer
        Dim cbxSelect As CheckBox
        Dim sMsg As String
        ' This local variable hides the page field and holds the target facility. Empty text
        ' leaves it at -1, which is what UpdateAssetLocation receives.
        Dim FacilityID As Integer
        If txtAFacID.Text = "" Then
            FacilityID = -1
        Else
            FacilityID = sqlFAMgmtFunctions.GetFacilityID(txtAFacID.Text)
            ' A negative lookup result stops the transfer before any asset is touched.
            If FacilityID < 0 Then
                lblAError.Text = "Invalid Facility ID."
                Exit Sub
            End If
        End If

        Dim bDataSaved As Boolean = False
        Dim iMoved As Integer = 0
        Dim iApproved As Integer = 0
        For Each dgi As DataGridItem In dgAssets.Items
            cbxSelect = CType(dgi.FindControl("cbxSelect"), CheckBox)
            If Not cbxSelect Is Nothing Then
                ' DataKeys indexed by the row's ItemIndex gives that row's AssetID.
                AssetID = CInt(dgAssets.DataKeys(dgi.ItemIndex))
                sMsg = ""
                If cbxSelect.Checked Then
                    If sqlFAMgmtFunctions.UpdateAssetLocation(AssetID, FacilityID, lblError.Text) Then
                        bDataSaved = True
                        iMoved += 1
                        ' Both counters rise together, so the message shows the same number twice,
                        ' as in "2/2".
                        iApproved += 1
                    End If
                End If
            End If
        Next
        ' Runs even when nothing was moved. The target text is JavaScript-encoded before being
        ' placed in the quoted string, and "\/" in that string shows as "/".
        ClientScript.RegisterStartupScript(Page.GetType(), "TransferSuccess", "Msg = '" & iMoved & "\/" & iApproved & " asset(s) transfered to " & System.Web.HttpUtility.JavaScriptStringEncode(txtAFacID.Text) & " successfully.';", True)
        sqlFAMgmtFunctions.RefreshParent(Page, "1")


        ' LoadData reloads the form fields from the database and calls LoadAssets, so moved assets
        ' drop out of the grid.
        If bDataSaved Then
            LoadData()
        End If
    End Sub
End Class
