' Shows the signed-in user their own facility bookings in a paged grid, filtered by an optional
' date range and approval status, and lets them cancel bookings that are pending or approved. The
' first load, the hidden refresh flag, the filter button, the pager controls, sorting, cancelling
' and the two shortcut links each end in LoadData. LoadData rebuilds the WHERE fragment from the
' controls and passes field, table, filter and order strings to a DGPaging object, which fills the
' grid and page list. The sort column and direction persist across postbacks in ViewState, and
' LoadData can also refresh the approved and pending count labels.
Imports IGWebAppSecure
Imports iControls
Imports FacAssetMgmt2.DGPaging
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Class StudentDesktop_WELDETOR_
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' LoadData appends to this label with +=, so it is cleared each request to keep only
        ' messages from the current postback.
        lblError.Text = ""

        If Not IsPostBack Then
            'Contact
            iContact.iContact.EnsureCurrentPersonRoleContact()

            'Name
            txtName.Text = IGWebAppSecure.Main.GetCurrentDispName

            'Status
            With ddlStatus
                .ConnectionString = ConnStr
                .Populate(True, "Any", "")
                ' Its value "P|A" is split on the pipe in LoadData into two ApprovalStatus tests
                ' joined by OR.
                .Items.Insert(1, New ListItem("Pending/Approved", "P|A"))
            End With

            'Sort
            ViewState("Sort") = "FB.DateFrom"
            ' Order is either "" for ascending or " DESC"; the leading space lets it be appended
            ' straight after the column name in the ORDER BY.
            ViewState("Order") = ""

            'Load Data
            Call LoadData(DGPaging.Paging.RegenPaging, True)

        ElseIf hRefresh.Value <> "" Then
            ' The flag is cleared before reloading, so a later postback from another control does
            ' not trigger a second reload.
            hRefresh.Value = ""

            'Reload data
            Call LoadData(DGPaging.Paging.RegenPaging, True)
        End If
    End Sub

    ''' <summary>
    ''' PagingOpt tells DGPaging whether to rebuild the page list or just move between pages;
    ''' RegenBookingCount also reruns the two count queries.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging, Optional ByVal RegenBookingCount As Boolean = False)
        ' Starts as Nothing, which VB string concatenation treats as empty; every fragment added
        ' below begins with " AND " so it can follow the RequestedBy test.
        Dim strSQLWhere As String = Nothing
        Dim strDateFrom As String = ""
        Dim strDateTo As String = ""

        '== Date From / To
        If txtDateStart.SelectedDate.HasValue AndAlso txtDateStart.SelectedDate <> CDate(Nothing) AndAlso
            txtDateEnd.SelectedDate.HasValue AndAlso txtDateEnd.SelectedDate <> CDate(Nothing) AndAlso
            (txtDateEnd.SelectedDate < txtDateStart.SelectedDate) Then
            ' A reversed range such as 10 Mar to 3 Mar is swapped before the filter is built.
            Swap(txtDateEnd.SelectedDate, txtDateStart.SelectedDate)
        End If

        If txtDateStart.SelectedDate.HasValue AndAlso txtDateStart.SelectedDate <> CDate(Nothing) AndAlso _
                txtDateEnd.SelectedDate.HasValue AndAlso txtDateEnd.SelectedDate <> CDate(Nothing) Then
            ' The range is half-open and tests only DateFrom. With 1 Jan to 8 Jan, a booking
            ' starting at 8 Jan 00:00 is excluded, and so is one that starts before 1 Jan but ends
            ' inside the range.
            strSQLWhere += " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime) & _
                        " AND DateFrom < " & SQLQuotes(txtDateEnd.SelectedDate, DBType.DBDateTime)

            ' These string copies feed the count function at the end; a bound that is not set
            ' stays "".
            strDateFrom = CDate(txtDateStart.SelectedDate)
            strDateTo = CDate(txtDateEnd.SelectedDate)

        ElseIf txtDateEnd.SelectedDate.HasValue AndAlso txtDateEnd.SelectedDate <> CDate(Nothing) Then
            strSQLWhere += " AND DateFrom < " & SQLQuotes(txtDateEnd.SelectedDate, DBType.DBDateTime)
            strDateTo = CDate(txtDateEnd.SelectedDate)

        ElseIf txtDateStart.SelectedDate.HasValue AndAlso txtDateStart.SelectedDate <> CDate(Nothing) Then
            strSQLWhere += " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime)
            strDateFrom = CDate(txtDateStart.SelectedDate)
        End If

        '== Status
        If ddlStatus.SelectedValue <> "" Then
            Dim strStatus As String = ""

            For Each Value As String In ddlStatus.SelectedValue.Split("|"c)
                strStatus += " OR ApprovalStatus = " & SQLQuotes(Value, DBType.DBStringN)
            Next
            ' Mid from position 5 drops the leading " OR " (4 characters), so "P|A" gives
            ' "(ApprovalStatus = P OR ApprovalStatus = A)". The parentheses keep the OR inside the
            ' AND chain.
            strSQLWhere += " AND (" & Mid(strStatus, 5) & ")"
        End If

        'Hide "Rate" and "Price", while show "Comments" for user
        Dim DGPaging As New DGPaging(dgBookings, pnlPaging, lblError, New SqlConnection(ConnStr))

        'With Clash
        DGPaging.strFields = "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts" & _
                            ", F.Facility" & _
                            ",FacilityBookingID, DateFrom, DateTo" & _
                            ", F.Facility, FB.BookingTitle" & _
                            ", CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1)" & _
                            " WHEN (CHARINDEX('(RF:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1)" & _
                            " ELSE FB.RequestComments END AS RequestComments" & _
                            ", Comments, LKS.Description AS [Status]" & _
                            ", FB.BookingType" & _
                            ", [dbo].[fnFA_GetFacBookCancellationRefund](FB.FacilityBookingID) AS CancelMsg"

        ' Both joins are inner, so a booking with no matching facility or no FBStatus lookup row
        ' is left out of the grid. The field list above cuts RequestComments before the first
        ' "(RL:" or "(RF:" marker, so "Need projector (RL: x)" shows as "Need projector ".
        DGPaging.strFrom = "tblFAFacilityBooking FB" & _
                            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & _
                            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'"


        ' Results are always limited to bookings requested by the current login, with the optional
        ' filters appended after that test.
        DGPaging.strWhere = "RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & strSQLWhere

        DGPaging.strKeyField = "FacilityBookingID"   'primary key field (can include alias, or expression)
        ' With Sort "FB.DateFrom" and Order " DESC" this gives "FB.DateFrom DESC,
        ' FB.FacilityBookingID DESC". The key is added as a tie-breaker so the row order stays
        ' fixed across pages, and it is skipped when the key is already the sort column.
        DGPaging.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "FB.FacilityBookingID", ", FB.FacilityBookingID" & ViewState("Order"), "")   'ORDER BY clause

        ' The visibility checks below read cmbPage after this call, so they reflect the page list
        ' it produced.
        DGPaging.GenGrid(PagingOpt)

        '== Display panels depend on total items
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        ' No pages hides the grid and sets the message below; a single page shows the grid but
        ' hides the pager.
        pnBookings.Visible = (cmbPage.Items.Count > 0)
        dgBookings.Visible = pnBookings.Visible

        If cmbPage.Items.Count = 0 Then
            lblError.Text += "No booking found for your selection criteria.<br>"
        End If

        '== Display total of approved/pending bookings
        If RegenBookingCount Then
            ' The counts use the same date bounds as the grid but ignore the status dropdown;
            ' NZStr falls back to "" for the label.
            Dim strSQL As String = "SELECT [dbo].[fnFA_GetCountFacStatusByDate] (" & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBNumeric) & ",'A',"
            strSQL += SQLQuotes(strDateFrom, DBType.DBStringN) & ","
            strSQL += SQLQuotes(strDateTo, DBType.DBStringN) & ");"
            lblApprovedBookings.Text = NZStr(ExecSQLScalar(strSQL), "")

            strSQL = "SELECT [dbo].[fnFA_GetCountFacStatusByDate] (" & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBNumeric) & ",'P',"
            strSQL += SQLQuotes(strDateFrom, DBType.DBStringN) & ","
            strSQL += SQLQuotes(strDateTo, DBType.DBStringN) & ");"
            lblPendingBookings.Text = NZStr(ExecSQLScalar(strSQL), "")
        End If
    End Sub

    Private Sub dgBookings_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgBookings.ItemCommand
        Select Case UCase(e.CommandName)
            Case "CANCEL"
                ' The status is read again by booking ID instead of taken from the grid row, so a
                ' booking that changed after it was shown is checked against its current status.
                Dim FacBookID As Integer = CInt(dgBookings.DataKeys(e.Item.ItemIndex))
                Dim FacBookStatus As String = GetFacBookStatus(FacBookID, False)

                If FacBookStatus = "P" Or FacBookStatus = "A" Then
                    ' The success alert appears only when the update returns True; the grid
                    ' reloads either way.
                    If UserUpdateFacBookStatus(FacBookID, "C", lblError.Text) Then
                        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "cancel", "alert('Booking cancelled successfully.');", True)
                    End If

                    ' With "Any" selected, the cancelled row still matches the filter, so only the
                    ' current page is redrawn. With a status filter the row drops out and the page
                    ' count may shrink, so paging is rebuilt.
                    If ddlStatus.SelectedValue = "" Then
                        Call LoadData(DGPaging.Paging.RegenGridOnly, True)
                    Else
                        Call LoadData(DGPaging.Paging.RegenPaging, True)
                    End If

                ElseIf FacBookStatus = "C" Then
                    ' Any other status leaves the booking untouched and shows no message.
                    ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "cancelled", "alert('The booking was already cancelled.');", True)
                End If
        End Select
    End Sub

    Private Sub dgBookings_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim litBKTime As Literal = CType(e.Item.FindControl("litBKTime"), Literal)
            If Not litBKTime Is Nothing Then
                ' A missing date becomes Date.MinValue and displays as "0000". Format "HHmm" gives
                ' 24-hour text, so 14:30 shows as "1430".
                Dim BookingStart As Date = NZDate(e.Item.DataItem("DateFrom"), Date.MinValue)
                Dim BookingEnd As Date = NZDate(e.Item.DataItem("DateTo"), Date.MinValue)

                litBKTime.Text = Format(BookingStart, "HHmm") & " - " & Format(BookingEnd, "HHmm")
            End If

            Dim lbnCancel As ConfirmationLinkButton = CType(e.Item.FindControl("lbnCancel"), ConfirmationLinkButton)
            If Not lbnCancel Is Nothing Then
                ' This tests the lowercased lookup Description, not the status code, so the cancel
                ' link depends on the lookup text being "Approved" or "Pending".
                Select Case LCase(NZStr(e.Item.DataItem("Status"), ""))
                    Case "approved", "pending"
                        lbnCancel.Visible = True
                        ' The refund text from the cancellation function becomes the confirmation
                        ' prompt.
                        lbnCancel.ConfirmationMessage = NZStr(e.Item.DataItem("CancelMsg"), "")

                    Case Else
                        lbnCancel.Visible = False

                End Select
            End If

        End If
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Pager moves leave RegenBookingCount False, so the count labels keep their earlier
        ' values.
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
        ' Choosing a page from the list redraws only that page and keeps the existing page list.
        Call LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        Call LoadData(DGPaging.Paging.RegenPaging, True)
    End Sub

    Private Sub lbnApproveBK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnApproveBK.Click
        ' This shortcut lists approved bookings starting from now with no end date, and recomputes
        ' the counts for that range.
        txtDateStart.SelectedDate = Now()
        txtDateEnd.SelectedDate = Nothing
        ddlStatus.SelectedValue = "A"

        Call LoadData(RegenBookingCount:=True)
    End Sub

    Private Sub lbnPendBK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnPendBK.Click
        ' Clearing both dates lists pending bookings across all dates.
        txtDateStart.SelectedDate = Nothing
        txtDateEnd.SelectedDate = Nothing
        ddlStatus.SelectedValue = "P"

        Call LoadData(RegenBookingCount:=True)
    End Sub

    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        ' Clicking the current sort column again toggles its direction; a new column starts
        ' ascending.
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If

        'Reload data
        Call LoadData(RegenBookingCount:=True)
    End Sub

End Class
