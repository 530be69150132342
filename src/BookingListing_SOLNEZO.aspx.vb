' Lists the facility bookings of types B and M for facilities that the current login administers,
' with filters, sorting, paging and bulk actions on checked rows. On the first request Page_Load
' fills the dropdowns, sets the default status and sort, and calls LoadData. LoadData turns the
' filter controls into SQL clauses, hands the pieces to DGPaging to bind the grid and pager, and
' refreshes the three status counts. Each bulk action handler walks the bound rows, reads each
' checked row's booking key from DataKeys, calls one helper per row, alerts a success tally and
' reloads. ViewState keeps the sort column and direction between postbacks.
Imports System.Data
Imports System.Data.SqlClient
Imports BizCubeMain.modPageHelper
Imports IGWebAppSecure

Partial Class BookingListing_SOLNEZO : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Handlers add to lblError with &=, so clearing it here stops messages from a previous
        ' postback from carrying over.
        lblError.Text = ""

        If Not (IsPostBack) Then
            ' Sets the client variable NotClosing on every form submit, before the page posts
            ' back.
            form.Attributes.Add("onsubmit", "NotClosing=1;")

            txtDateStart.SelectedDate = Now()
            ' Room types come from active facilities that match either of the two recipient
            ' conditions for the current login, joined by OR, so the list shows only types the
            ' user can reach.
            ddlRoomType.SQLString = "SELECT DISTINCT Description, LookupKey FROM tblFAFacilities INNER JOIN " & _
                                    "tblFALookup ON FacilityType = LookupKey AND LookupCat = 'FACTYPE' AND FacilityStatus = 'A' AND (" & _
                                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID) & " OR " & _
                                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID, "AdminTarget") & _
                                    ") ORDER BY Description"
            ddlRoomType.ConnectionString = ConnStr
            ddlRoomType.Populate(True, "Any")

            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(True, "Any")
            ' Pipe-separated values are split in LoadData into ApprovalStatus tests joined by OR,
            ' so one entry can select several statuses; these entries go in at positions 1 and 2.
            ddlStatus.Items.Insert(1, New ListItem("Pending/Confirmed", "P|A"))
            ddlStatus.Items.Insert(2, New ListItem("Pending/Confirmed/Cancelled", "P|A|C"))
            ' The list starts with pending, confirmed and cancelled bookings all shown.
            ddlStatus.SelectedValue = "P|A|C"

            ddlFac.SQLString = "SELECT Facility + ' (' + Details + ')' AS Description, FacilityID FROM tblFAFacilities WHERE FacilityID > 0 AND FacilityStatus ='A' ORDER BY Facility,Location ASC"
            ddlFac.ConnectionString = ConnStr
            ddlFac.Populate(True, "Any")

            ' Sort holds a column expression and Order holds "" for ascending or " DESC"; LoadData
            ' joins them into the ORDER BY.
            ViewState("Sort") = "FB.DateFrom"
            ViewState("Order") = ""

            LoadData()
        Else
            ' A non-empty hidden hRefresh on postback asks for a reload; it is cleared first so
            ' later postbacks don't reload again.
            If Not (hRefresh.Value = "") Then
                hRefresh.Value = ""
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the WHERE text from the filters, binds the grid through DGPaging with the given
    ''' paging mode, sets which panels and buttons show, then recounts pending, confirmed and
    ''' cancelled bookings.
    ''' </summary>
    Private Sub LoadData(Optional PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        btnSendEmail.Visible = HavePendingNotification()
        ' Hidden before binding so that dgBookings_ItemDataBound can show it again only when a
        ' bound row has a pending email; if this ran after GenGrid, the button would always end up
        ' hidden.
        btnCancelEmailChecked.Visible = False

        Dim DG As DGPaging, DateEnd As Date
        Dim strPassFilterStr As String = Nothing, strStatusFilter As String = Nothing

        '//Process Params...
        If Trim(txtRequestor.Text) <> "" Then
            ' Every filter clause starts with " AND " so that it can follow the fixed BookingType
            ' condition. Appending to Nothing yields just the clause. The requestor text matches
            ' anywhere in the display name.
            strPassFilterStr &= " AND RQ.DispName LIKE " & SQLQuotes("%" & txtRequestor.Text & "%", DBType.DBStringN)
        End If

        ' The filter applies only when a start date is actually selected; the test is done both
        ' ways, against Nothing with IsNot and with <>.
        If txtDateStart.SelectedDate IsNot Nothing AndAlso txtDateStart.SelectedDate <> Nothing Then
            strPassFilterStr &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime)
        End If

        ' DateEnd is an exclusive upper bound one day after the chosen end, so the whole end day
        ' is kept: an end of 10 Mar gives ProcessedDate < 11 Mar. With no end date it is one day
        ' after Now.
        DateEnd = NZDate(txtProcessedEnd.SelectedDate, Now)
        DateEnd = DateEnd.AddDays(1)

        If txtProcessedStart.SelectedDate IsNot Nothing AndAlso txtProcessedStart.SelectedDate <> Nothing AndAlso
           txtProcessedEnd.SelectedDate IsNot Nothing AndAlso txtProcessedEnd.SelectedDate <> Nothing Then
            ' Reversed dates are swapped and DateEnd is worked out again from the new end: start
            ' 12 Mar and end 10 Mar become 10 Mar to 12 Mar, with DateEnd 13 Mar.
            If txtProcessedEnd.SelectedDate < txtProcessedStart.SelectedDate Then Swap(txtProcessedEnd.SelectedDate, txtProcessedStart.SelectedDate) : DateEnd = NZDate(txtProcessedEnd.SelectedDate, Now).AddDays(1)
            strPassFilterStr &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, DBType.DBDateTime) & " AND ProcessedDate < " & SQLQuotes(DateEnd, DBType.DBDateTime)
        ElseIf txtProcessedEnd.SelectedDate IsNot Nothing AndAlso txtProcessedEnd.SelectedDate <> Nothing Then
            ' Only an end date is set, so the range is bounded above only, using the exclusive
            ' DateEnd.
            strPassFilterStr &= " AND ProcessedDate < " & SQLQuotes(DateEnd, DBType.DBDateTime)
        ElseIf txtProcessedStart.SelectedDate IsNot Nothing AndAlso txtProcessedStart.SelectedDate <> Nothing Then
            strPassFilterStr &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, DBType.DBDateTime)
        End If

        ' An empty selection means any room type, and no clause is added.
        If ddlRoomType.SelectedValue <> "" Then
            strPassFilterStr &= " AND FacilityType = " & SQLQuotes(ddlRoomType.SelectedValue, DBType.DBStringN)
        End If

        If Len(txtFacID.Text) > 0 Then
            ' Matches the text anywhere in the facility name.
            strPassFilterStr &= " AND F.Facility LIKE " & SQLQuotes("%" & txtFacID.Text & "%", DBType.DBStringN)
        End If

        If Len(txtTitle.Text) > 0 Then
            strPassFilterStr &= " AND FB.BookingTitle LIKE " & SQLQuotes("%" & txtTitle.Text & "%", DBType.DBStringN)
        End If

        If ddlStatus.SelectedValue <> "" Then

            Dim filter, val As String

            filter = ""
            ' Each value in the selection becomes one test: "P|A|C" gives three tests, and a
            ' single "P" gives one.
            For Each val In ddlStatus.SelectedValue.Split("|"c)
                filter &= " OR ApprovalStatus = " & SQLQuotes(val, DBType.DBStringN)
            Next


            ' Mid from position 5 drops the leading " OR " of the first test. "P|A" gives two
            ' ApprovalStatus tests joined by OR. The parentheses keep them from mixing with the
            ' other AND clauses. The status filter narrows the list only, not the counts below.
            strStatusFilter = " AND (" & Mid(filter, 5) & ")"
        End If

        ' DGPaging gets the grid, the paging panel and the no-records label, plus a new
        ' connection, and builds and pages the query from the string fields set below.
        DG = New DGPaging(dgBookings, pnlPaging, lblNoRecords, New SqlConnection(ConnStr))
        ' Conflicts comes back as an empty string when the clash function returns NULL.
        ' RequestComments is cut before the first "(RL:" marker, or failing that before "(RF:":
        ' "Need projector (RL: x)" shows as "Need projector ".
        DG.strFields = "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts, FacilityBookingID, RQ.DispName Requestor, LMB.DispName ModifiedPerson, FB.ModifiedDate, ProcessedDate, RequestDate, DateFrom, DateTo, F.Facility, FB.BookingTitle, CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1) WHEN (CHARINDEX('(RF:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1) ELSE FB.RequestComments END AS RequestComments, FB.Comments, FB.EquipmentRequest, LKS.Description AS [Status], FB.SetupTime, FB.TeardownTime,FB.BookingType,FB.SeatingCapacity, LKN.Description AS EmailNotification"
        ' The recipient condition sits in the facility join, so only bookings for facilities the
        ' current login administers come through. The inner joins also drop bookings that lack a
        ' matching status, notification lookup, requester or modifier login.
        DG.strFrom = "tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID, "F.AdminTarget") & " " &
                     "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                     "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                     "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                     "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'"
        DG.strWhere = "FB.BookingType IN ('B','M')" & strPassFilterStr & strStatusFilter
        ' This key fills dgBookings.DataKeys, which the bulk action handlers read by row index to
        ' get each booking's ID.
        DG.strKeyField = "FacilityBookingID"
        ' A second sort on FacilityBookingID, in the same direction, keeps paging order stable
        ' when values tie: Sort "FB.DateFrom" with Order " DESC" gives "FB.DateFrom DESC,
        ' FB.FacilityBookingID DESC".
        DG.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "FB.FacilityBookingID", ", FB.FacilityBookingID" & ViewState("Order"), "")
        DG.GenGrid(PagingOpt)
        ' After GenGrid, cmbPage holds one item per page: the pager shows only when there are two
        ' or more pages, and the grid and bulk buttons hide when there are none.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnBookings.Visible = cmbPage.Items.Count > 0
        dgBookings.Visible = pnBookings.Visible
        btnRejectChecked.Visible = pnBookings.Visible
        btnCancelChecked.Visible = pnBookings.Visible
        btnDeleteChecked.Visible = pnBookings.Visible

        If cmbPage.Items.Count = 0 Then
            lblError.Text &= "No booking found for your selection criteria.<br>"
        End If

        ' The three counts repeat the grid's joins and add strPassFilterStr, so they follow the
        ' current filter but for the status, which each count fixes. Keep these joins in step
        ' with DG.strFrom.
        lbnPendBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID, "F.AdminTarget") & " " &
                     "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                     "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                     "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                     "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" &
                     " WHERE ApprovalStatus = 'P' AND FB.BookingType IN ('B','M')" & strPassFilterStr)) & "</div>"

        ' NZInt turns a NULL scalar into 0, so each count shows a number even when nothing
        ' matches.
        lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID, "F.AdminTarget") & " " &
                     "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                     "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                     "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                     "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" &
                     " WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')" & strPassFilterStr)) & "</div>"

        lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                     GenerateRecipientQueryStringForLoginID(iGWebAppSecure.GetCurrentLoginID, "F.AdminTarget") & " " &
                     "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                     "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                     "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                     "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" &
                     " WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')" & strPassFilterStr)) & "</div>"

    End Sub

    ''' <summary>
    ''' Wires the header select-all box and, for each data row, sets the status colour, the time
    ''' range text and whether the cancel-email button shows.
    ''' </summary>
    Private Sub dgBookings_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound

        If (e.Item.ItemType = ListItemType.Header) Then
            Dim cbxSelectAll As CheckBox = e.Item.FindControl("cbxSelectAll")

            ' The header checkbox's client ID goes to the page's SelectAll script so it can find
            ' itself among the rendered controls.
            cbxSelectAll.Attributes.Add("onclick", "javascript:SelectAll('" + cbxSelectAll.ClientID + "')")
        End If

        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then

            Dim ltrl As Literal = e.Item.FindControl("litBookingFromTill")

            If ltrl IsNot Nothing Then

                Dim dtStart, dtEnd As Date
                Dim setupTime, teardownTime As Integer

                ' Missing dates fall back to Date.MinValue, so the literal still gets a time
                ' string instead of failing.
                dtStart = NZDate(e.Item.DataItem("DateFrom"), Date.MinValue)
                dtEnd = NZDate(e.Item.DataItem("DateTo"), Date.MinValue)

                ' Cell index 12 is tied to the grid's column order; moving columns changes which
                ' cell turns red.
                If e.Item.DataItem("Status") = "Cancelled" Then e.Item.Cells(12).ForeColor = System.Drawing.Color.Red

                '//Change BookingFrom & BookingTill for Overall Facility Admin
                If IsOverallFacAdmin() Then
                    ' For overall facility admins the displayed range is narrowed by the setup and
                    ' teardown minutes: 09:00 to 11:00 with 15 setup and 30 teardown shows 09:15 -
                    ' 10:30.
                    setupTime = NZInt(e.Item.DataItem("SetupTime"), 0)
                    teardownTime = NZInt(e.Item.DataItem("TeardownTime"), 0)

                    dtStart = dtStart.AddMinutes(setupTime)
                    dtEnd = dtEnd.AddMinutes((0 - teardownTime))
                End If
                '//End

                ltrl.Text = Format(dtStart, "HH:mm") & " - " & Format(dtEnd, "HH:mm")

            End If

            ' Any one bound row with a pending email shows the button that LoadData hid before
            ' binding.
            If NZStr(e.Item.DataItem("EmailNotification"), "") = "Pending" Then
                btnCancelEmailChecked.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Cancels each checked booking through UserUpdateFacBookStatus with "C". Each checked row
    ''' counts as a request and each success counts separately; errors collect in lblError. With
    ''' three checked and two done, the alert reads "2/3 bookings(s) cancelled successfully.", and
    ''' with none checked it reads "0 booking(s)".
    ''' </summary>
    Private Sub btnCancelChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelChecked.Click
        Dim BookID As Integer, cb As CheckBox
        Dim strError As String

        Dim statusYes As String
        Dim nRequestYes As Integer
        Dim nRequestNo As Integer

        For Each r As DataGridItem In dgBookings.Items
            cb = r.FindControl("cbxSelect")

            If cb IsNot Nothing Then
                ' DataKeys is indexed by the row's ItemIndex and holds FacilityBookingID values,
                ' as set by DG.strKeyField.
                BookID = dgBookings.DataKeys(r.ItemIndex)


                strError = ""
                If cb.Checked Then
                    nRequestNo += 1
                    statusYes = GetFacBookStatus(BookID, False)
                    If Not (UserUpdateFacBookStatus(BookID, "C", strError)) Then
                        lblError.Text &= strError & "<br>"
                    Else
                        nRequestYes += 1
                    End If
                End If
            End If
        Next

        If nRequestNo = nRequestYes Then
            strError = nRequestNo & " booking(s) cancelled successfully."
        Else
            strError = nRequestYes & "/" & nRequestNo & " bookings(s) cancelled successfully."
        End If

        ' The tally is encoded as a JavaScript string and shown in an alert when the page loads.
        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "success", "alert(" & EncodeJsString(strError) & ");", True)

        ' With status set to any, cancelled rows stay in the list and only the grid is rebound;
        ' with a status filter, rows may leave the list, so the paging is rebuilt too.
        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If

        '//Send Cancel notification is implemented using button btnSendEmail

    End Sub

    ''' <summary>
    ''' Sets each checked booking to "D" through AdminUpdateFacBookStatus, passing the single
    ''' hApprovalComments value for every row, and reports the tally as unavailable bookings.
    ''' </summary>
    Private Sub btnRejectChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRejectChecked.Click
        Dim BookID As Integer, cb As CheckBox
        Dim strError As String

        Dim statusYes As String
        Dim nRequestYes As Integer
        Dim nRequestNo As Integer

        For Each r As DataGridItem In dgBookings.Items
            cb = r.FindControl("cbxSelect")

            If cb IsNot Nothing Then
                BookID = dgBookings.DataKeys(r.ItemIndex)


                strError = ""
                If cb.Checked Then
                    nRequestNo += 1
                    statusYes = GetFacBookStatus(BookID, False)
                    If Not (AdminUpdateFacBookStatus(BookID, "D", hApprovalComments.Value, strError)) Then
                        lblError.Text &= strError & "<br>"
                    Else
                        nRequestYes += 1
                    End If
                End If
            End If
        Next

        If nRequestNo = nRequestYes Then
            strError = nRequestNo & " booking(s) unavailable."
        Else
            strError = nRequestYes & "/" & nRequestNo & " bookings(s) unavailable."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "success", "alert(" & EncodeJsString(strError) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Cancels the pending email notice of each checked booking. Rows whose notification status is
    ''' not "P" get a message and count as failed requests.
    ''' </summary>
    Private Sub btnCancelEmailChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelEmailChecked.Click
        Dim BookID As Integer, cb As CheckBox
        Dim strError As String
        Dim status As String
        Dim nRequestYes As Integer
        Dim nRequestNo As Integer


        For Each r As DataGridItem In dgBookings.Items
            cb = r.FindControl("cbxSelect")

            If cb IsNot Nothing Then
                BookID = dgBookings.DataKeys(r.ItemIndex)


                strError = ""
                If cb.Checked Then
                    nRequestNo += 1
                    status = GetFacBookNotificationStatus(BookID)
                    If status = "P" Then
                        If Not (_CancelSendBookingNotification_ToRequestor(BookID, strError)) Then
                            lblError.Text &= strError & "<br>"
                        Else
                            nRequestYes += 1
                        End If
                    Else
                        lblError.Text &= "Unable to cancel booking " & BookID & " email notification as not in pending status.<br>"
                    End If
                End If
            End If
        Next

        If nRequestNo = nRequestYes Then
            strError = nRequestNo & " email notification(s) cancelled successfully."
        Else
            strError = nRequestYes & "/" & nRequestNo & " email notification(s) cancelled successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "success", "alert(" & EncodeJsString(strError) & ");", True)

        ' The rows don't change status here, so only the grid is rebound.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Deletes each checked booking request through DeleteFacBookingReq; the list is reloaded with
    ''' new paging only when at least one delete worked.
    ''' </summary>
    Private Sub btnDeleteChecked_Click(sender As Object, e As EventArgs) Handles btnDeleteChecked.Click
        Dim BookID As Integer, cb As CheckBox
        Dim strError As String

        Dim nRequestYes As Integer
        Dim nRequestNo As Integer

        For Each r As DataGridItem In dgBookings.Items
            cb = r.FindControl("cbxSelect")

            If cb IsNot Nothing Then
                BookID = dgBookings.DataKeys(r.ItemIndex)


                strError = ""
                If cb.Checked Then
                    nRequestNo += 1
                    If Not DeleteFacBookingReq(BookID, strError) Then
                        lblError.Text &= strError & "<br>"
                    Else
                        nRequestYes += 1
                    End If
                End If
            End If
        Next

        If nRequestNo = nRequestYes Then
            strError = nRequestNo & " booking(s) deleted successfully."
        Else
            strError = nRequestYes & "/" & nRequestNo & " bookings(s) deleted successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "success", "alert(" & EncodeJsString(strError) & ");", True)

        If nRequestYes > 0 Then
            LoadData()
        End If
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

    ''' <summary>
    ''' Choosing a page in the dropdown rebinds the grid and keeps the pager as it is.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Applies the current filters and rebuilds the paging.
    ''' </summary>
    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub

    Private Sub btnSendEmail_Click(sender As Object, e As EventArgs) Handles btnSendEmail.Click
        ' Sends the pending booking notices and then rebinds the grid so the email column shows
        ' their new state.
        Call _SendBookingNotification_ToRequestor(lblError.Text)
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Resets every filter control to its empty state so that a count link can set just the one
    ''' filter it needs.
    ''' </summary>
    Private Sub ClearFilter()
        txtDateEnd.SelectedDate = Nothing
        txtDateStart.SelectedDate = Nothing
        txtFacID.Text = ""
        txtRequestor.Text = ""
        ddlRoomType.SelectedValue = ""
        ddlStatus.SelectedValue = ""
        txtTitle.Text = ""
        txtProcessedStart.SelectedDate = Nothing
        txtProcessedEnd.SelectedDate = Nothing
    End Sub

    ''' <summary>
    ''' Shows all pending bookings with no date limit, which matches how the pending count is worked
    ''' out.
    ''' </summary>
    Private Sub lbnPendBK_Click(sender As Object, e As EventArgs) Handles lbnPendBK.Click
        ClearFilter()

        ddlStatus.SelectedValue = "P"
        LoadData()
    End Sub

    ''' <summary>
    ''' Shows confirmed bookings from now on; the count on this link has no date filter, so the list
    ''' can be shorter than the count.
    ''' </summary>
    Private Sub lbnApproveBK_Click(sender As Object, e As EventArgs) Handles lbnApproveBK.Click
        ClearFilter()

        txtDateStart.SelectedDate = Now()
        ddlStatus.SelectedValue = "A"
        LoadData()
    End Sub


    Protected Sub lbnCancelledBK_Click(sender As Object, e As EventArgs) Handles lbnCancelledBK.Click
        ClearFilter()

        txtDateStart.SelectedDate = Now()
        ddlStatus.SelectedValue = "C"
        LoadData()
    End Sub


    ''' <summary>
    ''' Clicking the current sort column flips between ascending and " DESC"; a new column starts
    ''' ascending. Clicking DateFrom twice gives DateFrom descending.
    ''' </summary>
    Private Sub dgBookings_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If

        LoadData()
    End Sub

    ''' <summary>
    ''' Assigns each checked booking to the facility chosen in ddlFac through AdminAssignFac with
    ''' "P".
    ''' </summary>
    Protected Sub btnAssignChecked_Click(sender As Object, e As EventArgs) Handles btnAssignChecked.Click
        Dim BookID As Integer, cb As CheckBox
        Dim strError As String

        Dim statusYes As String
        Dim nRequestYes As Integer
        Dim nRequestNo As Integer

        For Each r As DataGridItem In dgBookings.Items
            cb = r.FindControl("cbxSelect")

            If cb IsNot Nothing Then
                BookID = dgBookings.DataKeys(r.ItemIndex)


                strError = ""
                If cb.Checked Then
                    nRequestNo += 1
                    statusYes = GetFacBookStatus(BookID, False)
                    ' With no facility chosen, the row has already been counted but is skipped
                    ' with no message: two checked rows give "0/2 bookings(s) assigned
                    ' successfully."
                    If ddlFac.SelectedValue = "" Then Continue For
                    If Not (AdminAssignFac(BookID, "P", ddlFac.SelectedValue, strError, "")) Then
                        lblError.Text &= strError & "<br>"
                    Else
                        nRequestYes += 1
                    End If
                End If
            End If
        Next

        If nRequestNo = nRequestYes Then
            strError = nRequestNo & " booking(s) assigned successfully."
        Else
            strError = nRequestYes & "/" & nRequestNo & " bookings(s) assigned successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "success", "alert(" & EncodeJsString(strError) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

End Class
