Imports System.Data.SqlClient
Public Class AssetMasterList
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, so a message from an earlier request is cleared before any
        ' handler can add a new one.
        lblError.Text = ""
        If Not IsPostBack Then
            With ddlAssetType
                .ConnectionString = ConnStr
                .Populate(True, "Any", "")
            End With
            With ddlStatus
                .ConnectionString = ConnStr
                .Populate(True, "Any", "")
            End With
            ' The first load sorts ascending by AssetType. The Sort and Order values in ViewState
            ' are kept across postbacks and are read by LoadData and the sort handler.
            ViewState("Sort") = "AssetType"
            ViewState("Order") = ""
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            hRefresh.Value = ""
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Builds the SQL filter and a URL query string side by side from the same inputs. This lets
    ''' the export link reproduce the filters and sort currently shown in the grid. The result is
    ''' then passed to DGPaging to fill the grid.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)

        Dim PagingInfo As DGPaging
        Dim strWhere As String = Nothing
        Dim strQString As String = Nothing

        ' Every filter is added with a leading " AND ". The first one is trimmed off further down.
        ' A list selection with an empty value adds no filter.
        If Len(txtAssetID.Text) > 0 Then
            strWhere &= " AND Asset LIKE " & SQLQuotes("%" & txtAssetID.Text & "%", DBType.DBStringN)
            strQString &= "&AST=" & Server.UrlEncode(txtAssetID.Text)
        End If
        If Len(txtFacID.Text) > 0 Then
            strWhere &= " AND F.Facility LIKE " & SQLQuotes("%" & txtFacID.Text & "%", DBType.DBStringN)
            strQString &= "&FID=" & Server.UrlEncode(txtFacID.Text)
        End If
        If ddlAssetType.SelectedValue <> "" Then
            strWhere &= " AND AssetType = " & SQLQuotes(ddlAssetType.SelectedValue, DBType.DBStringN)
            strQString &= "&ASTTYPE=" & Server.UrlEncode(ddlAssetType.SelectedValue)
        End If
        If ddlStatus.SelectedValue <> "" Then
            strWhere &= " AND AssetStatus = " & SQLQuotes(ddlStatus.SelectedValue, DBType.DBStringN)
            strQString &= "&ASTSTAT=" & Server.UrlEncode(ddlStatus.SelectedValue)
        End If
        ' Sort and order are always added, so the query string is never empty when the export link
        ' is built.
        strQString &= "&S=" & Server.UrlEncode(ViewState("Sort"))
        strQString &= "&O=" & Server.UrlEncode(ViewState("Order"))
        ' Only the first "&" becomes "?". For example, "&AST=x&S=AssetType&O=" turns into
        ' "?AST=x&S=AssetType&O=".
        rlbExport.URL = "AMLDownload.aspx" & Replace(strQString, "&", "?", 1, 1)
        ' Removes the leading " AND ", which is five characters. For example, " AND AssetType =
        ' ..." becomes "AssetType = ...". With no filters the value stays Nothing, and its length
        ' counts as 0.
        If Len(strWhere) > 5 Then strWhere = Mid(strWhere, 6)
        PagingInfo = New DGPaging(dgBookings, pnlPaging, lblError, New SqlConnection(ConnStr))
        PagingInfo.strFields = "AssetID, Asset, Item, A.Details, A.FacilityID, Facility, LKT.Description AS AType, LKS.Description AS AStatus, SL.DispName, A.ModifiedDate, DateIn, UnitCost, SPR.DisplayName, A.Remarks"
        PagingInfo.strFrom = "tblFAAssets A LEFT OUTER JOIN tblFAFacilities F ON A.FacilityID = F.FacilityID INNER JOIN tblFALookup LKS ON A.AssetStatus = LKS.LookupKey AND LKS.LookupCat = 'ASTSTAT' INNER JOIN tblFALookup LKT ON A.AssetType = LKT.LookupKey and LKT.LookupCat = 'ASTTYPE' INNER JOIN vwFASecLogins SL ON ISNULL(A.ModifiedBy,A.CreatedBy) = SL.LoginID LEFT OUTER JOIN vwCtcPRoles SPR ON A.SupplierRoleID = SPR.RoleID"
        PagingInfo.strWhere = strWhere
        PagingInfo.strKeyField = "AssetID"
        ' Asset is added as a second sort key unless it is already the sort column. For example,
        ' Sort "Facility" with Order " DESC" gives "Facility DESC, Asset".
        PagingInfo.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "Asset", ", Asset", "")
        PagingInfo.GenGrid(PagingOpt)

        ' Uses the page list's item count after the grid is generated. More than one page shows
        ' the paging controls. Zero pages hides the grid and reports no match.
        pnlPaging.Visible = cmbPage.Items.Count > 1
        pnBookings.Visible = cmbPage.Items.Count > 0
        dgBookings.Visible = pnBookings.Visible
        If cmbPage.Items.Count = 0 Then
            lblError.Text &= "No asset found for your selection criteria.<br>"
        End If
    End Sub

    ''' <summary>
    ''' Each paging button reloads with its own paging option. Generate and sort use the default,
    ''' RegenPaging.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    ''' <summary>
    ''' Picking a page number redraws the grid only, with RegenGridOnly.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub

    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        ' Clicking the current sort column switches between ascending and " DESC". Clicking a new
        ' column sorts by it ascending.
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If
        LoadData()
    End Sub

End Class
