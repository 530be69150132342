' Shows the signed-in user's own facility bookings in a paged, sortable grid, filtered by an
' optional date range and approval status, and lets the user cancel pending or approved ones.
' Every handler sets the filter controls or a paging option and then calls LoadData. LoadData
' builds the SQL pieces, hands them to DGPaging to fill the grid and page list, and can refresh
' the approved and pending counts. The sort column and direction are kept in ViewState between
' postbacks.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports IGWebAppSecure
Imports IGWebAppSecure.Main
Imports iContact.iContact
Imports FacAssetMgmt2.modData
Imports FacAssetMgmt2.sqlFAMgmtFunctions

Partial Public Class StudentDesktop
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on every request because LoadData and the cancel path only append to this label.
        lblError.Text = ""
        If Not IsPostBack Then
            '   initialise current login name

            EnsureCurrentPersonRoleContact("Default", "")
            txtName.Text = GetCurrentDispName()

            ddlStatus.ConnectionString = modData.ConnStr
            ' The "Any" entry is created by Populate; LoadData treats an empty selected value as
            ' no status filter.
            ddlStatus.Populate(True, "Any", "")
            ' Inserted at the second position; LoadData splits the value "P|A" on the pipe into
            ' two status comparisons.
            ddlStatus.Items.Insert(1, New ListItem("Pending/Approved", "P|A"))

            ' Order is either "" (ascending) or " DESC"; both strings are pasted straight into the
            ' ORDER BY clause.
            ViewState("Sort") = "FB.DateFrom"
            ViewState("Order") = ""
            LoadData(DGPaging.Paging.RegenPaging, True)

        Else
            '   for concurrent booking situations
            If hRefresh.Value <> "" Then
                ' Cleared before reloading so later postbacks reload only when the hidden field is
                ' set again.
                hRefresh.Value = ""
                LoadData(DGPaging.Paging.RegenPaging, True)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Each filter fragment begins with " AND " so it can be appended to the fixed RequestedBy
    ''' condition. RegenBookingCount also refreshes the two status counters.
    ''' </summary>
    Private Sub LoadData(Optional PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging, Optional RegenBookingCount As Boolean = False)
        '***************    Local declation section   ****************
        Dim DGPage As DGPaging
        Dim strSQLWhere As String = Nothing
        Dim strDateFrom As String = ""
        Dim strDateTo As String = ""

        Dim strStatus As String
        Dim strStatusFilter As String
        Dim strSQL_Count As String


        If txtDateStart.SelectedDate IsNot Nothing AndAlso txtDateStart.SelectedDate.GetValueOrDefault() <> Nothing _
                AndAlso txtDateEnd.SelectedDate IsNot Nothing AndAlso txtDateEnd.SelectedDate.GetValueOrDefault() <> Nothing Then
            ' The range is DateFrom >= start AND DateFrom < end, so a reversed pair would match
            ' nothing; swapping keeps it usable.
            If txtDateEnd.SelectedDate < txtDateStart.SelectedDate Then
                Swap(txtDateEnd.SelectedDate, txtDateStart.SelectedDate)
            End If
            ' The end bound is exclusive: start 1 Mar and end 5 Mar match bookings that start from
            ' 1 Mar up to, but not including, 5 Mar.
            strSQLWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime) & " AND DateFrom < " & SQLQuotes(txtDateEnd.SelectedDate, DBType.DBDateTime)
            ' Kept as strings for the count function; a bound that is not set stays "".
            strDateFrom = txtDateStart.SelectedDate
            strDateTo = txtDateEnd.SelectedDate

        ElseIf Me.txtDateEnd.SelectedDate IsNot Nothing AndAlso Me.txtDateEnd.SelectedDate.GetValueOrDefault() <> Nothing Then
            strSQLWhere &= " AND DateFrom < " & SQLQuotes(txtDateEnd.SelectedDate, DBType.DBDateTime)
            strDateTo = txtDateEnd.SelectedDate

        ElseIf Me.txtDateStart.SelectedDate IsNot Nothing AndAlso Me.txtDateStart.SelectedDate.GetValueOrDefault() <> Nothing Then
            strSQLWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime)
            strDateFrom = txtDateStart.SelectedDate
        End If

        If Me.ddlStatus.SelectedValue <> "" Then

            strStatusFilter = ""
            For Each strStatus In ddlStatus.SelectedValue.Split("|"c)
                strStatusFilter &= " OR ApprovalStatus = " & SQLQuotes(strStatus, DBType.DBStringN)
            Next
            ' For "P|A" the loop builds " OR ApprovalStatus = P OR ApprovalStatus = A", with each
            ' value quoted by SQLQuotes. Mid from position 5 drops the leading " OR " before the
            ' string is wrapped in parentheses.
            strSQLWhere &= " AND (" & Mid(strStatusFilter, 5) & ")"
        End If

        DGPage = New DGPaging(dgBookings, pnlPaging, lblError, New SqlConnection(ConnStr))

        ' Conflicts becomes '' when the clash function returns NULL. RequestComments is cut before
        ' the first "(RL:" marker, or else the first "(RF:" marker, so "Set up (RL: 3)" shows as
        ' "Set up ".
        DGPage.strFields = _
            "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts," _
        & " F.Facility,FacilityBookingID, DateFrom, DateTo, F.Facility, FB.BookingTitle," _
        & " CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0" _
            & " THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1)" _
            & " WHEN (CHARINDEX('(RF:',FB.RequestComments))>0" _
            & " THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1)" _
            & " ELSE FB.RequestComments END AS RequestComments," _
        & " Comments, LKS.Description AS [Status], FB.BookingType"
        ' The inner joins hide any booking whose facility row, or whose FBStatus lookup row, does
        ' not exist.
        DGPage.strFrom = _
            "tblFAFacilityBooking FB" _
        & " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" _
        & " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'"
        ' Only bookings requested by the current login are listed.
        DGPage.strWhere = "RequestedBy = " & GetCurrentLoginID & strSQLWhere
        DGPage.strKeyField = "FacilityBookingID"
        ' The booking ID is added as a tie-breaker in the same direction, unless it is already the
        ' sort column. For example, "FB.DateFrom" with " DESC" gives "FB.DateFrom DESC,
        ' FB.FacilityBookingID DESC".
        DGPage.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf((ViewState("Sort") <> "FB.FacilityBookingID"), ", FB.FacilityBookingID" & ViewState("Order"), "")
        DGPage.GenGrid(PagingOpt)

        ' The page drop-down holds one entry per page, so the pager shows only when there is more
        ' than one page and the grid hides when there are none.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnBookings.Visible = (cmbPage.Items.Count > 0)
        dgBookings.Visible = pnBookings.Visible

        If cmbPage.Items.Count = 0 Then
            lblError.Text &= "No booking found for your selection criteria.<br>"
        End If


        ' The counters always cover approved ('A') and pending ('P') in the same date range,
        ' whatever status is selected. The empty date strings are passed through when no bound is
        ' set.
        If RegenBookingCount = True Then
            strSQL_Count = "SELECT [dbo].[fnFA_GetCountFacStatusByDate] (" & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID, DBType.DBNumeric) & ",'A'," & SQLQuotes(strDateFrom, DBType.DBStringN) & "," & SQLQuotes(strDateTo, DBType.DBStringN) & ");"

            lblApprovedBookings.Text = NZStr(ExecSQLScalar(strSQL_Count, 240, False, ""), "")

            strSQL_Count = "SELECT [dbo].[fnFA_GetCountFacStatusByDate] (" & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID, DBType.DBNumeric) & ",'P'," & SQLQuotes(strDateFrom, DBType.DBStringN) & "," & SQLQuotes(strDateTo, DBType.DBStringN) & ");"
            lblPendingBookings.Text = NZStr(ExecSQLScalar(strSQL_Count, 240, False, ""), "")
        End If
    End Sub

    Private Sub dgBookings_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgBookings.ItemCommand

        Select Case UCase(e.CommandName)
            Case "CANCEL"

                Dim intID As Integer
                Dim strStatus As String

                intID = CInt(dgBookings.DataKeys(e.Item.ItemIndex))
                ' The status is read again from the database rather than from the grid row, so the
                ' check sees changes made since the page was rendered.
                strStatus = GetFacBookStatus(intID, False)

                ' Only pending or approved bookings can be cancelled. Other statuses, apart from
                ' "C", do nothing.
                If strStatus = "P" Or strStatus = "A" Then

                    If UserUpdateFacBookStatus(intID, "C", lblError.Text) Then
                        ClientScript.RegisterClientScriptBlock(Page.GetType, "cancel", "alert('Booking cancelled successfully.');", True)
                    End If

                    ' With the "Any" filter the cancelled row stays in the results, so the current
                    ' page is rebuilt in place. With a status filter the row may drop out and
                    ' change the page count, so paging is regenerated.
                    If ddlStatus.SelectedValue = "" Then
                        LoadData(DGPaging.Paging.RegenGridOnly, True)
                    Else
                        LoadData(DGPaging.Paging.RegenPaging, True)
                    End If


                ElseIf strStatus = "C" Then
                    ClientScript.RegisterClientScriptBlock(Page.GetType, "cancelled", "alert('The booking was already cancelled.');", True)
                End If


        End Select

    End Sub

    Private Sub dgBookings_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgBookings.ItemDataBound
        Dim lit As Literal
        Dim datStart As Date
        Dim datEnd As Date

        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then

            ' Shows only clock times, e.g. 09:30 to 11:00 gives "0930 - 1100". A NULL date becomes
            ' the default date and shows "0000".
            lit = e.Item.FindControl("litBKTime")
            If lit IsNot Nothing Then

                '   start time

                datStart = modData.NZDate(e.Item.DataItem("DateFrom"), Nothing)

                '   end time
                datEnd = modData.NZDate(e.Item.DataItem("DateTo"), Nothing)

                ' format of period
                lit.Text = Format(datStart, "HHmm") & " - " & Format(datEnd, "HHmm")
            End If
        End If

    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Page navigation leaves the filters unchanged, so the counters are not recomputed.
        LoadData(DGPaging.Paging.GotoFirstPage, False)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage, False)
    End Sub
    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage, False)
    End Sub
    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage, False)
    End Sub
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly, False)
    End Sub

    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        LoadData(DGPaging.Paging.RegenPaging, True)
    End Sub

    Private Sub lbnApproveBK_Click(sender As Object, e As EventArgs) Handles lbnApproveBK.Click
        ' Shortcut listing approved bookings from now onwards, with no end date.
        txtDateStart.SelectedDate = Now()
        txtDateEnd.SelectedDate = Nothing
        ddlStatus.SelectedValue = "A"
        LoadData(DGPaging.Paging.RegenPaging, True)
    End Sub

    Private Sub lbnPendBK_Click(sender As Object, e As EventArgs) Handles lbnPendBK.Click
        ' Shortcut listing every pending booking, with both dates cleared.
        txtDateStart.SelectedDate = Nothing
        txtDateEnd.SelectedDate = Nothing
        ddlStatus.SelectedValue = "P"
        LoadData(DGPaging.Paging.RegenPaging, True)
    End Sub

    Private Sub dgBookings_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        '   handles sorting
        If ViewState("Sort") = e.SortExpression Then
            ' Clicking the same column again toggles between ascending and descending; a new
            ' column always starts ascending.
            ViewState("Order") = IIf((ViewState("Order") = ""), " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If
        LoadData(DGPaging.Paging.RegenPaging, True)

    End Sub

End Class
