' Two page classes: StudentGuide_aspx, whose load handler does nothing, and UserDesktop, which
' lists the logged-in user's facility bookings with date and status filters, paging, column
' sorting and cancellation. On UserDesktop, Page_Load sets default filters on first load, and
' every event handler then funnels into LoadData with a DGPaging option. LoadData optionally
' refreshes the two booking counts, builds a WHERE clause from the filters and hands the query to
' a DGPaging instance to fill the grid. Sort column and direction persist across postbacks in
' ViewState("Sort") and ViewState("Order"), which LoadData reads when building the ORDER BY.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports iControls
Imports System.Data.SqlClient

Public Class StudentGuide_aspx
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class


Public Class UserDesktop
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtName As System.Web.UI.WebControls.Label
    Protected WithEvents lblApprovedBookings As System.Web.UI.WebControls.Label
    Protected WithEvents lbnApproveBK As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblPendingBookings As System.Web.UI.WebControls.Label
    Protected WithEvents lbnPendBK As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNewBooking As IGWebAppSecure.RedirectLinkButton
    Protected WithEvents txtDateStart As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtDateEnd As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents ddlStatus As iControls.iDropDownList
    Protected WithEvents btnGenerate As System.Web.UI.WebControls.Button
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents pnlPaging As System.Web.UI.WebControls.Panel
    Protected WithEvents cmbPage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalPages As System.Web.UI.WebControls.Label
    Protected WithEvents FirstPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PreviousPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LastPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnBookings As System.Web.UI.WebControls.Panel
    Protected WithEvents dgBookings As System.Web.UI.WebControls.DataGrid
    Protected WithEvents hRefresh As System.Web.UI.HtmlControls.HtmlInputHidden


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""

        'Assign DateTimeFormatInfo to the 2 DateTextBoxes
        txtDateStart.xDateTimeFormatInfo = DTFI
        txtDateEnd.xDateTimeFormatInfo = DTFI

        If IsPostBack = False Then
            Call iContact.iContact.EnsureCurrentPersonRoleContact("Default", "")

            'Display user name on banner
            txtName.Text = IGWebAppSecure.Main.GetCurrentDispName()

            ' Weekday with Sunday as day 1 makes 2 - Weekday land on Monday: on a Wednesday (4)
            ' the offset is -2, but on a Sunday (1) it is +1, giving the next day. The time of day
            ' from Now is kept.
            txtDateStart.xDate = DateAdd(DateInterval.Day, 2 - Weekday(Now, Microsoft.VisualBasic.FirstDayOfWeek.Sunday), Now) 'Beginning of this week
            txtDateEnd.xDate = txtDateStart.xDate.AddDays(30) 'A month ahead

            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(True, "Any", "")
            ' The combined value "P|A" is split on the pipe in LoadData into two ApprovalStatus
            ' conditions.
            ddlStatus.Items.Insert(1, New ListItem("Pending/Confirmed", "P|A"))

            ' Order holds either "" or " DESC" and is appended straight after the sort expression.
            ViewState("Sort") = "FB.DateFrom"
            ViewState("Order") = ""
            Call LoadData(DGPaging.Paging.RegenPaging, True)
        Else
            ' A non-empty hidden field on postback forces a full reload with fresh counts;
            ' clearing it keeps later postbacks from repeating the reload.
            If hRefresh.Value <> "" Then
                hRefresh.Value = ""
                Call LoadData(DGPaging.Paging.RegenPaging, True)
            End If
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging, Optional ByVal RegenBookingCount As Boolean = False)
        If RegenBookingCount = True Then
            'Display approved bookings (when no option selected) and pending bookings (when no option selected)
            lblApprovedBookings.Text = NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking WHERE DateFrom >= " & SQLQuotes(Now, DBType.DBDateTime) & " AND ApprovalStatus = 'A' AND RequestedBy = " & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBNumeric), 240, False, ""), 0)
            lblPendingBookings.Text = NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking WHERE ApprovalStatus = 'P' AND RequestedBy = " & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBNumeric), 240, False, ""), 0)
        End If

        ' Every fragment added below starts with " AND " because it is appended after the
        ' RequestedBy condition in strWhere.
        Dim WhereText As String = Nothing

        'If both dates available
        If txtDateStart.xIsEmpty = False And txtDateEnd.xIsEmpty = False Then
            'Swap dates if start date is greater than end date
            If txtDateEnd.xDate < txtDateStart.xDate Then Swap(txtDateEnd.xDate, txtDateStart.xDate)
            ' The end bound is exclusive at the next midnight, so an end date of 10 March gives
            ' DateFrom < 11 March and includes that whole day.
            WhereText &= " AND DateFrom >= " & SQLQuotes(txtDateStart.xDate, DBType.DBDateTime) & " AND DateFrom < " & SQLQuotes(txtDateEnd.xDate.AddDays(1), DBType.DBDateTime)
        ElseIf txtDateEnd.xIsEmpty = False Then
            WhereText &= " AND DateFrom < " & SQLQuotes(txtDateEnd.xDate.AddDays(1), DBType.DBDateTime)
        ElseIf txtDateStart.xIsEmpty = False Then
            WhereText &= " AND DateFrom >= " & SQLQuotes(txtDateStart.xDate, DBType.DBDateTime)
        End If

        If ddlStatus.SelectedValue <> "" Then
            Dim WhereStatus As String = ""

            ' For "P|A" this builds " OR ApprovalStatus = 'P' OR ApprovalStatus = 'A'" from the
            ' quoted values; Mid from position 5 drops the leading " OR " before wrapping in
            ' parentheses.
            For Each StatusValue As String In ddlStatus.SelectedValue.Split("|"c)
                WhereStatus &= " OR ApprovalStatus = " & SQLQuotes(StatusValue, DBType.DBStringN)
            Next
            WhereText &= " AND (" & Mid(WhereStatus, 5) & ")"
        End If

        Dim dg As New DGPaging(dgBookings, pnlPaging, lblError, New SqlConnection(ConnStr))
        ' RequestComments is cut before the first "(RL:" marker, or failing that the first "(RF:"
        ' marker. For example, "Need projector (RL:x)" shows as "Need projector ". Conflicts
        ' becomes an empty string when the function returns NULL.
        dg.strFields = "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts, F.Facility,FacilityBookingID, DateFrom, DateTo, F.Facility, FB.BookingTitle," & _
            " CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0" & _
            " THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1)" & _
            " WHEN (CHARINDEX('(RF:',FB.RequestComments))>0" & _
            " THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1)" & _
            " ELSE FB.RequestComments" & _
            " END AS RequestComments," & _
            " Comments, LKS.Description AS [Status], FB.BookingType, F.Facility + ' (' + F.Details + ')' AS FacDetails "
        dg.strFrom = "tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'"
        dg.strWhere = "RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & WhereText
        dg.strKeyField = "FacilityBookingID"
        ' The booking id is added as a tiebreak unless it is already the sort key. For example,
        ' Sort "FB.DateFrom" with Order " DESC" gives "FB.DateFrom DESC, FB.FacilityBookingID
        ' DESC", so rows with equal dates keep a fixed order across pages.
        dg.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "FB.FacilityBookingID", ", FB.FacilityBookingID" & ViewState("Order"), "")
        dg.GenGrid(PagingOpt)

        ' Visibility follows cmbPage after GenGrid: paging controls need more than one page entry,
        ' while the grid needs at least one.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnBookings.Visible = (cmbPage.Items.Count > 0)
        dgBookings.Visible = pnBookings.Visible
        If cmbPage.Items.Count = 0 Then lblError.Text &= "No booking found for your selection criteria.<br>"
    End Sub

    Private Sub dgBookings_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgBookings.ItemCommand
        Select Case UCase(e.CommandName)
            Case "CANCEL"
                ' The grid's DataKeys give the booking id of the clicked row.
                Dim FacilityBookingID As Integer = CInt(dgBookings.DataKeys(e.Item.ItemIndex))
                ' The status is looked up by id at click time rather than read from the row's
                ' displayed text.
                Dim BookStatus As String = GetFacBookStatus(FacilityBookingID, False)

                'Check validity
                If BookStatus = "P" Or BookStatus = "A" Then 'Only allow delete when booking pending or approved by apporval officer
                    ' The alert appears only when the update returns True. The grid reloads with
                    ' fresh counts afterwards; with status "Any" only the grid is regenerated,
                    ' otherwise paging is rebuilt because the cancelled row may leave the filtered
                    ' set.
                    If UserUpdateFacBookStatus(FacilityBookingID, "C", lblError.Text) Then ClientScript.RegisterClientScriptBlock(Page.GetType, "cancel", "alert('Booking cancelled successfully.');", True)

                    'Regenerate grid
                    If ddlStatus.SelectedValue = "" Then LoadData(DGPaging.Paging.RegenGridOnly, True) Else LoadData(DGPaging.Paging.RegenPaging, True)
                ElseIf BookStatus = "C" Then
                    ' Statuses other than P, A and C produce no action or message.
                    ClientScript.RegisterClientScriptBlock(Page.GetType, "cancelled", "alert('The booking was already cancelled.');", True)
                End If
        End Select
    End Sub

    Private Sub dgBookings_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound
        'only affects the rows you want
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            'is there a control in the row
            Dim control As Literal = CType(e.Item.FindControl("litBKTime"), Literal)
            'is there a control in that row
            If Not control Is Nothing Then
                ' A null date falls back to the Date default, so its time prints as "0000".
                Dim BKDateFrom As Date = NZDate(e.Item.DataItem("DateFrom"), Nothing)
                Dim BKDateTo As Date = NZDate(e.Item.DataItem("DateTo"), Nothing)

                ' Times only, for example 09:30 to 11:00 shows "0930 - 1100".
                control.Text = Format(BKDateFrom, "HHmm") & " - " & Format(BKDateTo, "HHmm")

                If e.Item.DataItem("Status") = "Cancelled" Then
                    ' The cell index is positional, so reordering the grid columns changes which
                    ' cell turns red.
                    e.Item.Cells(6).ForeColor = Color.Red
                End If
            End If
        End If
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Paging handlers leave RegenBookingCount at its False default, so the counts are not
        ' requeried.
        Call LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        Call LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        Call LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        Call LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' RegenGridOnly redraws at the chosen page without rebuilding the page list.
        Call LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        ' Applying new filters rebuilds paging because the row total may change.
        Call LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub lbnApproveBK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnApproveBK.Click
        ' Mirrors the approved count's conditions (from now, status A, no end date), so the grid
        ' matches the figure shown beside the link.
        txtDateStart.xDate = Now
        txtDateEnd.xDate = Nothing
        ddlStatus.SelectedValue = "A"
        Call LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub lbnPendBK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnPendBK.Click
        ' Mirrors the pending count: no date bounds and status P only.
        txtDateStart.xDate = Nothing
        txtDateEnd.xDate = Nothing
        ddlStatus.SelectedValue = "P"
        Call LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        ' set switch order and set new sort
        If ViewState("Sort") = e.SortExpression Then
            ' Clicking the current sort column toggles between ascending "" and " DESC", while a
            ' new column starts ascending. For example, two clicks on the same header give DESC,
            ' then ascending again.
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If

        ' load the data grid
        Call LoadData(DGPaging.Paging.RegenPaging)
    End Sub

End Class
