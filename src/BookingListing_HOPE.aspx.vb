' Shows a filterable, sortable, paged grid of facility bookings for the current login and applies
' bulk actions to the rows the user checks. Page_Load sets default filters and fills the dropdowns
' on the first request. LoadData turns the filter controls into a WHERE fragment and gives fields,
' joins, filter and order to a DGPaging object, which fills dgBookings and the pager. ViewState
' keeps the sort column and direction between postbacks. Each bulk handler walks the current
' page's rows, calls a status helper for each checked row, appends failures to lblError and
' reloads. Button visibility is set in Page_Load, then recomputed by LoadData and ItemDataBound,
' so the order of these calls decides what the user sees.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports BizCubeMain.modPageHelper
Imports System.Web.UI
Imports IGWebAppSecure

Partial Class BookingListing_HOPE
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request so the messages that handlers and LoadData append later in the
        ' same round trip describe only this postback.
        lblError.Text = ""
        If Not IsPostBack Then
            ' Every form submit sets the script variable NotClosing to 1 before the page posts.
            Form.Attributes.Add("onsubmit", "NotClosing=1;")
            ' The default window is today through 30 days ahead; LoadData adds a day to the end so
            ' bookings on the last day are included.
            txtDateStart.SelectedDate = Now
            txtDateEnd.SelectedDate = Now.AddDays(30)

            ' Room types are the distinct types of active ('A') facilities whose Target or
            ' AdminTarget matches the current login; the two recipient clauses are joined with OR.
            ddlRoomType.SQLString = "SELECT DISTINCT Description, LookupKey FROM tblFAFacilities " &
                                        "INNER JOIN tblFALookup ON FacilityType = LookupKey AND LookupCat = 'FACTYPE' AND FacilityStatus = 'A'" &
                                        " AND (" & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & " OR " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget") & ") ORDER BY Description"
            ddlRoomType.ConnectionString = modData.ConnStr
            ' The empty value given for the leading entry matches the "" test LoadData uses to
            ' skip this filter.
            ddlRoomType.Populate(True, "Any", "")

            ddlStatus.ConnectionString = modData.ConnStr
            ddlStatus.Populate(True, "Any", "")
            ' Inserted at index 1, after the leading entry, and selected by default; LoadData
            ' splits "P|A" on the pipe into two ApprovalStatus tests.
            ddlStatus.Items.Insert(1, New ListItem("Pending/Approved", "P|A"))
            ddlStatus.SelectedValue = "P|A"

            ' Lists facilities as "Facility (Details)" for the assign action; rows with FacilityID
            ' 0 or below are left out.
            ddlFac.SQLString = "SELECT Facility + ' (' + Details + ')' AS Description, FacilityID FROM tblFAFacilities WHERE FacilityID > 0"
            ddlFac.ConnectionString = modData.ConnStr
            ddlFac.Populate(True, "Any", "")

            ' Approve, reject and delete are shown only to overall facility admins; LoadData later
            ' narrows this further by whether any rows are shown.
            btnApproveChecked.Visible = IsOverallFacAdmin()
            btnRejectChecked.Visible = btnApproveChecked.Visible
            btnDeleteChecked.Visible = btnApproveChecked.Visible
            ' Sort holds a column expression and Order is "" for ascending or " DESC"; both are
            ' appended directly into the ORDER BY clause.
            ViewState("Sort") = "FB.DateFrom"
            ViewState("Order") = ""
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            ' Cleared before reloading so that a later postback does not reload again unless the
            ' hidden field is set once more.
            hRefresh.Value = ""
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the current filter controls, then refreshes button visibility and the
    ''' three status counts. The default RegenPaging rebuilds the pager; callers that want to keep
    ''' the current page pass RegenGridOnly.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        btnSendEmail.Visible = HavePendingNotification()
        ' Hidden here so that ItemDataBound, which GenGrid triggers below, can turn it back on
        ' only if a bound row has a pending email.
        btnCancelEmailChecked.Visible = False

        ' Each filter appends " AND …", so the fragment can be placed straight after the fixed
        ' BookingType condition in strWhere.
        Dim sWhere = ""

        If Trim(txtRequestor.Text) <> "" Then
            ' Wrapped in % so the requestor's display name matches as a substring.
            sWhere &= " AND RQ.DispName LIKE " & SQLQuotes("%" & txtRequestor.Text & "%", DBType.DBStringN)
        End If

        Dim dtPeriodEnd, dtProcessedEnd As Date
        ' An empty end falls back to now and is moved one day later to serve as an exclusive
        ' bound. For example, an end of 10 Mar 00:00 gives DateFrom < 11 Mar 00:00, so a booking
        ' at 10 Mar 15:00 is kept.
        dtPeriodEnd = NZDate(txtDateEnd.SelectedDate, Now)
        dtPeriodEnd = dtPeriodEnd.AddDays(1)
        ' A picker counts as set only when it is not Nothing and not the zero date literal, which
        ' Date.MinValue equals.
        If (txtDateStart.SelectedDate IsNot Nothing AndAlso txtDateStart.SelectedDate <> #12:00:00 AM#) AndAlso (txtDateEnd.SelectedDate IsNot Nothing AndAlso txtDateEnd.SelectedDate <> #12:00:00 AM#) Then
            If (txtDateEnd.SelectedDate < txtDateStart.SelectedDate) Then
                ' Swapping the controls themselves shows the corrected range to the user;
                ' dtPeriodEnd must then be recomputed because it was derived from the old end.
                Swap(txtDateEnd.SelectedDate, txtDateStart.SelectedDate)
                dtPeriodEnd = NZDate(txtDateEnd.SelectedDate, Now).AddDays(1)
            End If
            sWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime) & " AND DateFrom < " & SQLQuotes(dtPeriodEnd, DBType.DBDateTime)
        ElseIf txtDateEnd.SelectedDate IsNot Nothing AndAlso txtDateEnd.SelectedDate <> #12:00:00 AM# Then
            sWhere &= " AND DateFrom < " & SQLQuotes(dtPeriodEnd, DBType.DBDateTime)
        ElseIf txtDateStart.SelectedDate IsNot Nothing AndAlso txtDateStart.SelectedDate <> #12:00:00 AM# Then
            sWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, DBType.DBDateTime)
        End If

        ' Processed dates follow the same rules as the booking period: the end is exclusive and
        ' moved one day later, a reversed range is swapped, and one-sided ranges are allowed.
        dtProcessedEnd = NZDate(txtProcessedEnd.SelectedDate, Now)
        dtProcessedEnd = dtProcessedEnd.AddDays(1)
        If (txtProcessedStart.SelectedDate IsNot Nothing AndAlso txtProcessedStart.SelectedDate <> #12:00:00 AM#) AndAlso (txtProcessedEnd.SelectedDate IsNot Nothing AndAlso txtProcessedEnd.SelectedDate <> #12:00:00 AM#) Then
            If (txtProcessedEnd.SelectedDate < txtProcessedStart.SelectedDate) Then
                Swap(txtProcessedEnd.SelectedDate, txtProcessedStart.SelectedDate)
                dtProcessedEnd = NZDate(txtProcessedEnd.SelectedDate, Now).AddDays(1)
            End If
            sWhere &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, DBType.DBDateTime) & " AND ProcessedDate < " & SQLQuotes(dtProcessedEnd, DBType.DBDateTime)
        ElseIf txtProcessedEnd.SelectedDate IsNot Nothing AndAlso txtProcessedEnd.SelectedDate <> #12:00:00 AM# Then
            sWhere &= " AND ProcessedDate < " & SQLQuotes(dtProcessedEnd, DBType.DBDateTime)
        ElseIf txtProcessedStart.SelectedDate IsNot Nothing AndAlso txtProcessedStart.SelectedDate <> #12:00:00 AM# Then
            sWhere &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, DBType.DBDateTime)
        End If

        If ddlRoomType.SelectedValue <> "" Then
            ' The selected value is the facility-type lookup key that the room-type query
            ' returned.
            sWhere &= " AND FacilityType = " & SQLQuotes(ddlRoomType.SelectedValue, DBType.DBStringN)
        End If


        ' Unlike the requestor filter, this text is not trimmed, so input made only of spaces
        ' still adds a LIKE clause.
        If Len(txtFacID.Text) > 0 Then
            sWhere &= " AND F.Facility LIKE " & SQLQuotes("%" & txtFacID.Text & "%", DBType.DBStringN)
        End If

        If Len(txtTitle.Text) > 0 Then
            sWhere &= " AND FB.BookingTitle LIKE " & SQLQuotes("%" & txtTitle.Text & "%", DBType.DBStringN)
        End If

        If ddlStatus.SelectedValue <> "" Then
            Dim sSQLStr, sVals As String

            sSQLStr = ""
            ' A value can hold several pipe-separated status codes, and each becomes an OR term.
            For Each sVals In ddlStatus.SelectedValue.Split("|"c)
                sSQLStr &= " OR ApprovalStatus = " & SQLQuotes(sVals, DBType.DBStringN)
            Next

            ' Mid from position 5 drops the leading " OR " (four characters). For "P|A" the result
            ' is "(ApprovalStatus = …P… OR ApprovalStatus = …A…)".
            sWhere &= " AND (" & Mid(sSQLStr, 5) & ")"
        End If

        ModuleLog(sWhere, SeverityLvl.DebugInfo, False, False)

        ' The paging helper receives the grid, the pager panel, the no-records label and a new
        ' connection built from the shared connection string.
        Dim FAPaging As New DGPaging(dgBookings, pnlPaging, lblNoRecords, New SqlConnection(modData.ConnStr))

        ' Conflicts holds the clash function's result, or an empty string when it returns null.
        ' RequestComments is cut just before the first "(RL:" marker, or failing that "(RF:". For
        ' example, "Need projector (RL: x)" becomes "Need projector ".
        FAPaging.strFields = "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts, FacilityBookingID, RQ.DispName Requestor, LMB.DispName ModifiedPerson, FB.ModifiedDate, " &
                "ProcessedDate, RequestDate, DateFrom, DateTo, F.Facility, FB.BookingTitle, " &
                "CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1) " &
                "WHEN (CHARINDEX('(RF:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1) ELSE FB.RequestComments END AS RequestComments, " &
                "FB.Comments, FB.EquipmentRequest, LKS.Description AS [Status], FB.SetupTime, FB.TeardownTime,FB.BookingType,FB.SeatingCapacity, LKN.Description AS EmailNotification"
        ' Only facilities whose AdminTarget matches the login are joined. Because every join is
        ' INNER, a booking with no matching status lookup, requestor, modifier or notification
        ' lookup drops out of the list. The modifier falls back to the creator when ModifiedBy is
        ' null.
        FAPaging.strFrom = "tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
            GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & " " &
            "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
            "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
            "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
            "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'"
        ' Only booking types B and M are listed, ahead of any user filters.
        FAPaging.strWhere = "FB.BookingType IN ('B','M')" & sWhere
        ' This key feeds dgBookings.DataKeys, which the bulk handlers read for each row.
        FAPaging.strKeyField = "FacilityBookingID"
        ' FacilityBookingID is added as a tie-breaker in the same direction unless it is already
        ' the sort column, so rows keep a fixed order across pages. For example, Sort
        ' "FB.DateFrom" with Order " DESC" gives "FB.DateFrom DESC, FB.FacilityBookingID DESC".
        FAPaging.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "FB.FacilityBookingID", ", FB.FacilityBookingID" & ViewState("Order"), "")

        FAPaging.GenGrid(PagingOpt)

        ' cmbPage is read after GenGrid: more than one item shows the pager, and none hides the
        ' grid and its panel.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnBookings.Visible = (cmbPage.Items.Count > 0)
        dgBookings.Visible = pnBookings.Visible
        ' These combine the admin-based visibility from Page_Load with whether any rows are shown,
        ' because LoadData runs after it.
        btnApproveChecked.Visible = pnBookings.Visible AndAlso IsOverallFacAdmin()
        btnRejectChecked.Visible = btnApproveChecked.Visible
        ' Cancel needs no admin check, so it appears whenever rows are shown.
        btnCancelChecked.Visible = pnBookings.Visible
        btnDeleteChecked.Visible = btnApproveChecked.Visible

        If cmbPage.Items.Count = 0 Then
            lblError.Text &= "No booking found for your selection criteria.<br>"
        End If

        ' The three counts use the grid's joins and admin filter but ignore the user's filters,
        ' grouping only by ApprovalStatus P, A and C with types B and M; a null count shows as 0.
        lbnPendBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB " &
                                                       "INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                                                       GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & " " &
                                                       "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                                                       "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                                                       "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                                                       "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT' " &
                                                       "WHERE ApprovalStatus = 'P' AND FB.BookingType IN ('B','M')", 240, False, ""), 0) & "</div>"
        lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB " &
                                                       "INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                                                       GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & " " &
                                                       "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                                                       "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                                                       "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                                                       "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT' " &
                                                       "WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')", 240, False, ""), 0) & "</div>"
        lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID) FROM tblFAFacilityBooking FB " &
                                                       "INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID AND " &
                                                       GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & " " &
                                                       "INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus' " &
                                                       "INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID " &
                                                       "INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID " &
                                                       "INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT' " &
                                                       "WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')", 240, False, ""), 0) & "</div>"
    End Sub

    ''' <summary>
    ''' Wires the select-all checkbox on the header and formats each data row's time range. It also
    ''' re-shows the cancel-email button, which LoadData has just hidden.
    ''' </summary>
    Private Sub dgBookings_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim cbxSelectAll As CheckBox = CType(e.Item.FindControl("cbxSelectAll"), CheckBox)
            ' The client-side SelectAll function receives the header checkbox's ClientID.
            cbxSelectAll.Attributes.Add("onclick", "javascript:SelectAll('" + cbxSelectAll.ClientID + "')")
        End If

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim litBookingFromTill As Literal = e.Item.FindControl("litBookingFromTill")

            If litBookingFromTill IsNot Nothing Then
                Dim dtBookingStart, dtBookingEnd As Date
                Dim dtSetupTime, dtTeardownTime As Integer
                ' A missing start or end date falls back to the zero date, which then prints as
                ' 00:00.
                dtBookingStart = NZDate(e.Item.DataItem("DateFrom"), #12:00:00 AM#)
                dtBookingEnd = NZDate(e.Item.DataItem("DateTo"), #12:00:00 AM#)

                ' For admins the shown range is the inner window: the start moves later by
                ' SetupTime minutes and the end earlier by TeardownTime. For example, 09:00–11:00
                ' with 15 and 30 shows "09:15 - 10:30".
                If IsOverallFacAdmin() Then
                    dtSetupTime = NZInt(e.Item.DataItem("SetupTime"), 0)
                    dtTeardownTime = NZInt(e.Item.DataItem("TeardownTime"), 0)

                    dtBookingStart = dtBookingStart.AddMinutes(dtSetupTime)
                    dtBookingEnd = dtBookingEnd.AddMinutes(-dtTeardownTime)
                End If

                ' Only hours and minutes are shown, in 24-hour format; the date is not part of
                ' this text.
                litBookingFromTill.Text = Format(dtBookingStart, "HH:mm") & " - " & Format(dtBookingEnd, "HH:mm")
            End If

            ' This compares the notification lookup's description, not its key; a single matching
            ' row on the page is enough to show the button.
            If NZStr(e.Item.DataItem("EmailNotification"), "") = "Pending" Then
                btnCancelEmailChecked.Visible = True
            End If
        End If
    End Sub

    Private Sub btnApproveChecked_Click(sender As Object, e As EventArgs) Handles btnApproveChecked.Click
        ' Repeats the visibility rule on the server, so a post from a non-admin changes nothing.
        If Not IsOverallFacAdmin() Then Exit Sub
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes, stat As String
        Dim TotalSuccess, TotalSelected As Integer

        ' Only the rows on the current page are visited, so checks on other pages have no effect.
        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                ' DataKeys is indexed by ItemIndex and holds FacilityBookingID, as set through
                ' strKeyField.
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    stat = GetFacBookStatus(cBookingID, False)
                    ' Sets status "A" with the shared approval comments. On failure the helper's
                    ' message in RowRes is added to lblError and the row is not counted as a
                    ' success.
                    If Not AdminUpdateFacBookStatus(cBookingID, "A", hApprovalComments.Value, RowRes) Then
                        lblError.Text &= RowRes & "<br>"
                    Else
                        TotalSuccess += 1
                    End If
                End If
            End If
        Next

        ' With nothing checked, both totals are 0 and the message reads "0 booking(s) approved
        ' successfully."
        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " booking(s) approved successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " bookings(s) approved successfully."
        End If

        ' The text is encoded as a JavaScript string literal, and the alert runs when the reloaded
        ' page renders.
        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        ' With the status filter at Any, changed rows still match the filter, so only the grid is
        ' rebound and the page is kept. A specific status can remove rows, so paging is rebuilt.
        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Follows the approve loop but calls the user-level status update with "C" and has no admin
    ''' check.
    ''' </summary>
    Private Sub btnCancelChecked_Click(sender As Object, e As EventArgs) Handles btnCancelChecked.Click
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes, stat As String
        Dim TotalSuccess, TotalSelected As Integer

        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    stat = GetFacBookStatus(cBookingID, False)
                    If Not UserUpdateFacBookStatus(cBookingID, "C", RowRes) Then
                        lblError.Text &= RowRes & "<br>"
                    Else
                        TotalSuccess += 1
                    End If
                End If
            End If
        Next

        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " booking(s) cancelled successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " bookings(s) cancelled successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub


    ''' <summary>
    ''' Follows the approve loop with status "D" and the same approval comments.
    ''' </summary>
    Private Sub btnRejectChecked_Click(sender As Object, e As EventArgs) Handles btnRejectChecked.Click
        If Not IsOverallFacAdmin() Then Exit Sub
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes, stat As String
        Dim TotalSuccess, TotalSelected As Integer

        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    stat = GetFacBookStatus(cBookingID, False)
                    ' A failed row's message from RowRes is appended to lblError and leaves
                    ' TotalSuccess unchanged.
                    If Not AdminUpdateFacBookStatus(cBookingID, "D", hApprovalComments.Value, RowRes) Then
                        lblError.Text &= RowRes & "<br>"
                    Else
                        TotalSuccess += 1
                    End If
                End If
            End If
        Next

        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " booking(s) rejected successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " bookings(s) rejected successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Cancels pending email notifications for the checked rows; only rows whose notification
    ''' status is "P" are passed to the cancel helper.
    ''' </summary>
    Private Sub btnCancelEmailChecked_Click(sender As Object, e As EventArgs) Handles btnCancelEmailChecked.Click
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes, stat As String
        Dim TotalSuccess, TotalSelected As Integer

        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    stat = GetFacBookNotificationStatus(cBookingID)
                    If stat = "P" Then
                        If Not _CancelSendBookingNotification_ToRequestor(cBookingID, RowRes) Then
                            lblError.Text &= RowRes & "<br>"
                        Else
                            TotalSuccess += 1
                        End If
                    Else
                        ' A non-pending row still counts as selected, so the summary shows a
                        ' partial result such as 1/2.
                        lblError.Text &= "Unable to cancel booking " & cBookingID & " email notification as not in pending status.<br>"
                    End If

                End If
            End If
        Next

        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " email notification(s) cancelled successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " email notification(s) cancelled successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        ' Only the grid is rebound, because cancelling an email does not change which bookings
        ' match the filters.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Deletes the checked bookings for admins only, using the same loop and summary as the other
    ''' bulk actions.
    ''' </summary>
    Private Sub btnDeleteChecked_Click(sender As Object, e As EventArgs) Handles btnDeleteChecked.Click
        If Not IsOverallFacAdmin() Then Exit Sub
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes As String
        Dim TotalSuccess, TotalSelected As Integer

        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    If Not DeleteFacBookingReq(cBookingID, RowRes) Then
                        lblError.Text &= RowRes & "<br>"
                    Else
                        TotalSuccess += 1
                    End If
                End If
            End If
        Next

        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " booking(s) deleted successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " bookings(s) deleted successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        ' The grid reloads with rebuilt paging only when something was removed, because the row
        ' count then changes.
        If TotalSuccess > 0 Then
            LoadData()

        End If
    End Sub

    ''' <summary>
    ''' Each pager button passes its direction to LoadData, which rebuilds the filters from the
    ''' controls and gives the option to GenGrid.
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
    ''' Choosing a page from the dropdown rebinds the grid without rebuilding the page list.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub


    ''' <summary>
    ''' Sends pending requestor notifications and then rebinds the grid so the notification column
    ''' and the send button reflect the new state.
    ''' </summary>
    Private Sub btnSendEmail_Click(sender As Object, e As EventArgs) Handles btnSendEmail.Click
        _SendBookingNotification_ToRequestor(lblError.Text)

        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Resets every filter to empty or Any; the sort, ddlFac and the paging state are left as they
    ''' are.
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
    ''' All dates are cleared, so the list covers pending bookings of any date, matching how the
    ''' pending count is computed.
    ''' </summary>
    Private Sub lbnPendBK_Click(sender As Object, e As EventArgs) Handles lbnPendBK.Click
        ClearFilter()
        ddlStatus.SelectedValue = "P"
        LoadData()
    End Sub

    Private Sub lbnApproveBK_Click(sender As Object, e As EventArgs) Handles lbnApproveBK.Click
        ClearFilter()
        ' The approved list starts today with no end date, while its count above covers all dates,
        ' so the two numbers can differ.
        txtDateStart.SelectedDate = Now

        ddlStatus.SelectedValue = "A"
        LoadData()
    End Sub

    Protected Sub lbnCancelledBK_Click(sender As Object, e As EventArgs) Handles lbnCancelledBK.Click
        ClearFilter()
        ' Like the approved link, cancelled bookings are listed from today onward with no end.
        txtDateStart.SelectedDate = Now

        ddlStatus.SelectedValue = "C"
        LoadData()
    End Sub

    Private Sub dgBookings_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        ' Clicking the current sort column flips between ascending and " DESC"; a new column
        ' starts ascending.
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If

        LoadData()
    End Sub

    ''' <summary>
    ''' Assigns the checked bookings to the facility chosen in ddlFac, passing status "P".
    ''' </summary>
    Protected Sub btnAssignChecked_Click(sender As Object, e As EventArgs) Handles btnAssignChecked.Click
        Dim cBookingID As Integer
        Dim Selected As CheckBox
        Dim RowRes, stat As String
        Dim TotalSuccess, TotalSelected As Integer

        For Each Row As DataGridItem In dgBookings.Items
            Selected = CType(Row.FindControl("cbxSelect"), CheckBox)

            If Selected IsNot Nothing Then
                cBookingID = dgBookings.DataKeys(Row.ItemIndex)
                RowRes = ""

                If Selected.Checked Then
                    TotalSelected += 1
                    stat = GetFacBookStatus(cBookingID, False)
                    ' With no facility chosen, checked rows are skipped but still counted, so the
                    ' summary reads 0/N.
                    If ddlFac.SelectedValue = "" Then ' Not selected
                        Continue For
                    End If
                    If Not AdminAssignFac(cBookingID, "P", ddlFac.SelectedValue, RowRes, "") Then
                        lblError.Text &= RowRes & "<br>"
                    Else
                        TotalSuccess += 1
                    End If
                End If
            End If
        Next

        If TotalSelected = TotalSuccess Then
            RowRes = CStr(TotalSelected) & " booking(s) assigned successfully."
        Else
            RowRes = CStr(TotalSuccess) & "/" & CStr(TotalSelected) & " bookings(s) assigned successfully."
        End If

        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "success", "alert(" & BizCubeMain.modPageHelper.EncodeJsString(RowRes) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Applies the current filters with rebuilt paging.
    ''' </summary>
    Protected Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub
End Class
