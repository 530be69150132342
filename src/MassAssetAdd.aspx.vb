' Lets a user build a list of asset lines, shows it beside a summary that merges matching lines,
' and then saves one asset record per unit under a single PO. The line table lives in ViewState.
' InitTable restores it on every request, and each add, delete or partly failed submit writes it
' back, rebuilds the summary and rebinds both grids. Submit saves units one at a time through
' AddNewAsset2 and closes the window only when every unit saved.
Imports System.Data
Imports FacAssetMgmt2.modData
Imports FacAssetMgmt2.sqlFAMgmtFunctions

Public Class MassAssetAdd
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' dtAssets survives postbacks through ViewState, while dtAssetSummary is never stored and
    ''' exists only after BuildAssetSummary runs on the current request.
    ''' </summary>
    Dim dtAssets, dtAssetSummary As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        txtPODate.xDateTimeFormatInfo = DTFI
        ' This runs on every request, before any click handler, so the add, delete and submit
        ' handlers all work on the restored table.
        InitTable()

        If Not IsPostBack Then
            With ddlAssetType
                .ConnectionString = ConnStr
                .Populate(True, "-- Please Select --", "")
            End With
        End If
    End Sub

    Private Sub InitTable()
        ' If reading ViewState raises an error, the assignment is skipped and dtAssets stays
        ' Nothing, so the empty table below gets built.
        On Error Resume Next
        dtAssets = Me.ViewState("dtAssets")
        If dtAssets Is Nothing Then
            dtAssets = New DataTable
            dtAssets.Columns.Add("AssetType")
            dtAssets.Columns.Add("Item")
            dtAssets.Columns.Add("Details")
            ' UnitCost and Qty are typed so that the summary can add quantities and submit can
            ' subtract from Qty as numbers rather than text.
            dtAssets.Columns.Add("UnitCost", GetType(Double))
            dtAssets.Columns.Add("FacilityID")
            dtAssets.Columns.Add("Remarks")
            dtAssets.Columns.Add("Qty", GetType(Integer))
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ddlAssetType.SelectedValue = ""
        txtItem.Text = ""
        txtDetails.Text = ""
        txtUnitCost.Text = ""
        txtFacilityID.Text = ""
        txtRemarks.Text = ""
        txtQty.Text = ""
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Page.Validate()
        If Page.IsValid Then
            Dim dr As DataRow
            dr = dtAssets.NewRow
            dr.BeginEdit()
            dr("AssetType") = ddlAssetType.SelectedValue
            dr("Item") = txtItem.Text
            dr("Details") = txtDetails.Text
            dr("UnitCost") = NZDbl(txtUnitCost.Text, 0)
            dr("FacilityID") = txtFacilityID.Text
            dr("Remarks") = txtRemarks.Text
            ' cvQty has already required a whole number, so the Double from NZDbl fits the Integer
            ' column; for example "3" is stored as 3.
            dr("Qty") = NZDbl(txtQty.Text, 0)
            dr.EndEdit()
            dtAssets.Rows.Add(dr)
            ' Without this write-back the new line would be lost on the next postback.
            Me.ViewState("dtAssets") = dtAssets
            BuildAssetSummary()
            BindDG()
        End If
    End Sub

    Private Sub BuildAssetSummary()
        Dim dr2, ar() As DataRow
        Dim dr As DataRow
        dtAssetSummary = New DataTable

        dtAssetSummary.Columns.Add("AssetType")
        dtAssetSummary.Columns.Add("Item")
        dtAssetSummary.Columns.Add("Details")
        dtAssetSummary.Columns.Add("UnitCost", GetType(Double))
        dtAssetSummary.Columns.Add("Qty", GetType(Integer))
        For Each dr In dtAssets.Rows
            ' Lines match on AssetType, Item, Details and UnitCost only, so two lines that differ
            ' only in FacilityID or Remarks share one summary row. For example, Qty 2 and Qty 3 of
            ' the same chair at 120 give one row with Qty 5.
            ar = dtAssetSummary.Select("AssetType = " & SQLQuotes(dr("AssetType"), DBType.DBString) & " AND Item = " & SQLQuotes(dr("Item"), DBType.DBString) & " AND Details = " & SQLQuotes(dr("Details"), DBType.DBString) & " AND UnitCost = " & SQLQuotes(dr("UnitCost"), DBType.DBNumeric))
            If ar.Length > 0 Then
                dr2 = ar(0)
                dr2.BeginEdit()
                dr2("Qty") += dr("Qty")
                dr2.AcceptChanges()
                dr2.EndEdit()
                dr2 = Nothing
            Else
                dr2 = dtAssetSummary.NewRow
                With dr2
                    .BeginEdit()
                    .Item("AssetType") = dr("AssetType")
                    .Item("Item") = dr("Item")
                    .Item("Details") = dr("Details")
                    .Item("UnitCost") = dr("UnitCost")
                    .Item("Qty") = dr("Qty")
                    .EndEdit()
                End With
                dtAssetSummary.Rows.Add(dr2)
            End If
        Next
    End Sub

    Private Sub BindDG()
        dgAssets.DataSource = dtAssets
        dgAssets.DataBind()
        dgAssetSummary.DataSource = dtAssetSummary
        dgAssetSummary.DataBind()
    End Sub

    Private Sub cvFacilityID_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvFacilityID.ServerValidate
        ' The facility text must resolve to an ID greater than zero.
        args.IsValid = (GetFacilityID(txtFacilityID.Text) > 0)
    End Sub

    Private Sub cvQty_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvQty.ServerValidate
        If Len(txtQty.Text) > 0 Then
            ' An entry is valid only if it is numeric and equals its integer part: "2.5" fails
            ' because 2.5 is not 2, "4" passes, and an empty box fails.
            args.IsValid = IsNumeric(txtQty.Text) AndAlso CDbl(txtQty.Text) = Int(CDbl(txtQty.Text))
        Else
            args.IsValid = False
        End If
    End Sub

    Private Sub cvUnitCost_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvUnitCost.ServerValidate
        If Len(txtUnitCost.Text) > 0 Then
            args.IsValid = IsNumeric(txtUnitCost.Text)
        Else
            ' An empty cost is accepted, and btnAdd_Click then stores it as 0 through NZDbl.
            args.IsValid = True
        End If
    End Sub

    ''' <summary>
    ''' Each check appends its own message to lblError, so a single submit reports every missing
    ''' item together.
    ''' </summary>
    Private Function DataOk() As Boolean
        DataOk = True
        lblError.Text = ""
        If Len(txtPORef.Text) = 0 Then
            DataOk = False
            lblError.Text &= "PO No is required.<br>"
        End If
        If txtPODate.xIsEmpty Then
            DataOk = False
            lblError.Text &= "PO Date is required.<br>"
        End If
        If dtAssets.Rows.Count = 0 Then
            DataOk = False
            lblError.Text &= "No item added.<br>"
        End If
    End Function

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim i As Integer
        Dim iSaved As Integer
        Dim iTotal As Integer
        Dim dr As DataRow
        If DataOk() Then
            For Each dr In dtAssets.Rows
                ' VB reads the upper bound once, when the loop starts, so decrementing Qty inside
                ' the loop does not shorten it. A Qty of 0 runs no iterations.
                For i = 1 To dr("Qty")
                    iTotal += 1
                    If AddNewAsset2("A", dr("AssetType"), True, True, GetFacilityID(dr("FacilityID")), txtPODate.xDate, _
                            txtPORef.Text, Now, dr("Item"), dr("Details"), dr("Remarks"), dr("UnitCost"), _
                            txtRoleID.RoleID, Nothing, Nothing, 1, -1, lblError.Text) > 0 Then
                        iSaved += 1
                        ' After a partial failure, each line's Qty holds only the units not yet
                        ' saved; for example, Qty 3 with one failed save leaves 1.
                        dr("Qty") -= 1
                    End If
                Next
            Next
            ' The window closes only when every record saved. Otherwise records already saved
            ' stay, and the list keeps only the units still to be saved.
            If iTotal = iSaved Then
                CloseWindow(Page, iSaved & "/" & iTotal & " asset record(s) saved.", True, "1")
            Else
                Me.ViewState("dtAssets") = dtAssets
                BuildAssetSummary()
                BindDG()
                ClientScript.RegisterClientScriptBlock(Page.GetType, "Err", "alert('" & iSaved & "/" & iTotal & " asset record(s) saved.');", True)
            End If
        End If
    End Sub

    Private Sub dgAssets_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgAssets.ItemCommand
        If UCase(e.CommandName) = "DELETE" Then
            ' ItemIndex matches the row position because the grid is bound straight to dtAssets.
            ' AcceptChanges removes the row at once, so later indexes stay aligned and the saved
            ' ViewState copy no longer includes it.
            dtAssets.Rows(e.Item.ItemIndex).Delete()
            dtAssets.AcceptChanges()
            Me.ViewState("dtAssets") = dtAssets
            BuildAssetSummary()
            BindDG()
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Closes without saving anything, and any unsaved lines are discarded.
        CloseWindow(Page, "", False, "1")
    End Sub
End Class
