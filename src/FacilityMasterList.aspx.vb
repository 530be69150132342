' Shows facilities in a paged, sortable grid, filtered by name, location, type and status. On the
' first request, Page_Load fills the two dropdowns, sets the default sort and loads the grid. On a
' postback it reloads only when a hidden field asks for it. LoadData turns the filters into a
' WHERE clause and passes it, with the fields, joins and order, to DGPaging, which fills the grid
' and the page list. Every button, page choice and column sort calls LoadData again, and the sort
' column and direction are kept in ViewState between postbacks.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient

Public Class FacilityMasterList
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' LoadData only appends to lblError, so it is cleared on each request to stop messages
        ' from building up.
        lblError.Text = ""
        If Not IsPostBack Then
            ddlRoomType.ConnectionString = ConnStr
            ddlRoomType.Populate(True, "Any", "")

            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(True, "Any", "")

            Me.ViewState("Sort") = "Facility"
            Me.ViewState("Order") = ""
            LoadData()
        Else
            ' A value in hRefresh asks for a reload. It is cleared first so that later postbacks
            ' do not reload again.
            If hRefresh.Value <> "" Then
                hRefresh.Value = ""
                LoadData()
            End If
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)

        Dim StrWhere As String = Nothing
        If Len(txtFacID.Text) > 0 Then
            StrWhere &= " AND Facility LIKE " & SQLQuotes("%" & txtFacID.Text & "%", DBType.DBStringN)
        End If

        If Len(txtLocation.Text) > 0 Then
            StrWhere &= " AND Location LIKE " & SQLQuotes("%" & txtLocation.Text & "%", DBType.DBStringN)
        End If

        If ddlRoomType.SelectedValue <> "" Then
            StrWhere &= " AND FacilityType = " & SQLQuotes(ddlRoomType.SelectedValue, DBType.DBStringN)
        End If

        If ddlStatus.SelectedValue <> "" Then
            StrWhere &= " AND FacilityStatus = " & SQLQuotes(ddlStatus.SelectedValue, DBType.DBStringN)
        End If

        If Len(StrWhere) > 5 Then StrWhere = Mid(StrWhere, 6)

        Dim oDGPaging As New DGPaging(dgBookings, pnlPaging, lblError, New SqlConnection(ConnStr))

        With oDGPaging
            .strFields = "FacilityID, Facility, Location, LKT.Description AS FType, LKS.Description AS FStatus, Capacity, Details, SL.DispName, F.ModifiedDate"
            .strFrom = "tblFAFacilities F " &
                        "INNER JOIN tblFALookup LKS ON F.FacilityStatus = LKS.LookupKey AND LKS.LookupCat = 'FACSTAT' " &
                        "INNER JOIN tblFALookup LKT ON F.FacilityType = LKT.LookupKey and LKT.LookupCat = 'FACTYPE' " &
                        "INNER JOIN vwFASecLogins SL ON ISNULL(F.ModifiedBy,F.CreatedBy) = SL.LoginID"

            ' Facilities whose type is 'All' are always left out. Any user filters are joined in
            ' front of that condition with AND.
            .strWhere = IIf(Len(StrWhere) > 0, StrWhere & " AND ", "") &
                        " FacilityType<>'All'"
            .strKeyField = "FacilityID"
            ' FacilityID breaks ties so that paging is stable, giving for example "Facility DESC,
            ' FacilityID".
            .strOrderBy = Me.ViewState("Sort") & Me.ViewState("Order") & ", FacilityID"

            .GenGrid(PagingOpt)
            ' The number of items in the page dropdown is treated as the page count. The paging
            ' bar shows only for two or more pages, and zero pages hides the grid.
            pnlPaging.Visible = (cmbPage.Items.Count > 1)
            pnBookings.Visible = (cmbPage.Items.Count > 0)
            dgBookings.Visible = pnBookings.Visible
            If cmbPage.Items.Count = 0 Then
                lblError.Text &= "No facility found for your selection criteria.<br>"
            End If
        End With
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Picking a page redraws the grid without rebuilding the paging.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub

    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        ' Clicking the current sort column switches between ascending ("") and " DESC". Clicking
        ' another column sorts by it ascending, and the paging is rebuilt.
        If Me.ViewState("Sort") = e.SortExpression Then
            Me.ViewState("Order") = IIf(Me.ViewState("Order") = "", " DESC", "")
        Else
            Me.ViewState("Sort") = e.SortExpression
            Me.ViewState("Order") = ""
        End If
        LoadData()
    End Sub
End Class
