Imports BizCubeMain.modPageHelper
Imports IGWebAppSecure.Main

Public Class BookingListing
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The error label is cleared first so that each request shows only its own messages. On the
    ''' first request this builds the filter lists, sets the default sort and loads the grid. On a
    ''' postback it reloads only when the client has put a value in hRefresh, and otherwise leaves
    ''' the reload to the handler of the control that posted.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""
        If Not IsPostBack Then
            ' Adds a client-side statement that sets NotClosing to 1 whenever the form is
            ' submitted.
            Form.Attributes.Add("onsubmit", "NotClosing=1;")
            ' Room types come from active facilities whose Target or AdminTarget matches the
            ' current login. GenerateRecipientQueryStringForLoginID returns a condition for each
            ' column, and the two are joined with OR inside brackets. DISTINCT keeps one entry per
            ' type.
            ddlRoomType.SQLString = "SELECT DISTINCT Description, LookupKey FROM tblFAFacilities INNER JOIN tblFALookup ON FacilityType = LookupKey AND LookupCat = 'FACTYPE' AND FacilityStatus = 'A' AND (" & _
                GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & " OR " & _
                GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget") & ") ORDER BY Description"
            ddlRoomType.ConnectionString = ConnStr
            ddlRoomType.Populate(True, "Any", "")
            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate(True, "Any", "")
            ' Position 1 puts the combined choice right after the first entry. LoadData splits its
            ' value "P|A" on the bar into one condition per status. It is the default, so the
            ' first listing shows pending and approved bookings together.
            ddlStatus.Items.Insert(1, New ListItem("Pending/Approved", "P|A"))
            ddlStatus.SelectedValue = "P|A"

            ' Lists every facility with an ID above zero as "Facility (Details)"; this is the
            ' target list for the assign action.
            ddlFac.SQLString = "SELECT Facility + ' (' + Details + ')' AS Description, FacilityID FROM tblFAFacilities WHERE FacilityID > 0"
            ddlFac.ConnectionString = ConnStr
            ddlFac.Populate(True, "Any", "")

            ' Only overall facility admins see approve, reject and delete; LoadData sets these
            ' again after each load.
            btnApproveChecked.Visible = sqlFAMgmtFunctions.IsOverallFacAdmin
            btnRejectChecked.Visible = btnApproveChecked.Visible
            btnDeleteChecked.Visible = btnApproveChecked.Visible

            ' The default sort is ascending by booking start. ViewState keeps the sort between
            ' postbacks, and dgBookings_SortCommand changes it.
            ViewState("Sort") = "FB.DateFrom"
            ViewState("Order") = ""

            LoadData()
        Else
            ' hRefresh is a hidden field. Clearing it before the reload means the next postback
            ' does not reload again unless the client sets it anew.
            If hRefresh.Value <> "" Then
                hRefresh.Value = ""
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds SQLWhere from the filter controls, with each piece starting with " AND " so it can
    ''' follow the fixed booking-type condition. The status filter is kept apart in lblStatus so
    ''' that the count queries at the end can reuse SQLWhere without it. PagingOpt tells
    ''' DGPaging.GenGrid how to move or rebuild pages; the default rebuilds paging.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim SQLWhere As String = Nothing
        Dim lblStatus As String
        Dim sStatus As String
        Dim Paging As DGPaging
        Dim ExtDateTo As Date
        Dim strFromDate As String = ""
        Dim strToDate As String = ""

        'Decide if show send email notification buttons
        btnSendEmail.Visible = sqlFAMgmtFunctions.HavePendingNotification()
        ' Hidden here and shown again by dgBookings_ItemDataBound only when a row on the bound
        ' page has a pending email notification.
        btnCancelEmailChecked.Visible = False

        ' The requestor filter matches text anywhere in the display name, so "li" matches any name
        ' containing "li".
        If Trim(txtRequestor.Text) <> "" Then
            SQLWhere &= " AND RQ.DispName LIKE " & SQLQuotes("%" & txtRequestor.Text & "%", modData.DBType.DBStringN)
        End If

        ' The end bound is exclusive and one day later, so a booking starting at any time on the
        ' end day is included: an end of 5 Mar 00:00 gives DateFrom < 6 Mar 00:00.
        If Len(txtDateEnd.SelectedDate) > 0 Then
            'Booking need to start from current time, so add 1 day here to filter.
            ExtDateTo = NZDate(txtDateEnd.SelectedDate, Now)
            ExtDateTo = ExtDateTo.AddDays(1)
        End If

        ' Four cases: both dates, only the end, only the start, or neither, which adds no date
        ' condition.
        If txtDateStart.SelectedDate <> Date.MinValue OrElse txtDateEnd.SelectedDate <> Date.MinValue Then

            'The validation has been done in the form init
            If txtDateStart.SelectedDate <> Date.MinValue AndAlso txtDateEnd.SelectedDate <> Date.MinValue Then
                ' ExtDateTo was worked out from the old end date, so it is recomputed after the
                ' swap. Start 10 Mar and end 4 Mar become 4 Mar to 10 Mar, with the bound at 11
                ' Mar.
                If txtDateEnd.SelectedDate < txtDateStart.SelectedDate Then
                    Swap(txtDateEnd.SelectedDate, txtDateStart.SelectedDate)
                    ExtDateTo = NZDate(txtDateEnd.SelectedDate, Now).AddDays(1)
                End If

                'Use the date from the front-end datepicker
                SQLWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, modData.DBType.DBDateTime) & " AND DateFrom < " & SQLQuotes(ExtDateTo, modData.DBType.DBDateTime)
                ' strFromDate and strToDate record which date bounds were set; the branch that
                ' picks the count queries below tests them.
                strFromDate = CType(txtDateStart.SelectedDate, String)
                If Len(txtDateEnd.SelectedDate) > 0 Then
                    strToDate = ExtDateTo
                Else
                    strToDate = CType(txtDateEnd.SelectedDate, String)
                End If
            Else

                If txtDateEnd.SelectedDate <> Date.MinValue Then
                    SQLWhere &= " AND DateFrom < " & SQLQuotes(ExtDateTo, modData.DBType.DBDateTime)
                    strToDate = CType(txtDateEnd.SelectedDate, String)
                ElseIf txtDateStart.SelectedDate <> Date.MinValue Then
                    SQLWhere &= " AND DateFrom >= " & SQLQuotes(txtDateStart.SelectedDate, modData.DBType.DBDateTime)
                    strFromDate = CType(txtDateStart.SelectedDate, String)
                End If
            End If

        End If

        Dim PeToDate As Date

        ' Without an end date this falls back to now plus one day, but the bound is used only when
        ' an end date was given. The exclusive next-day rule for booking dates applies here to
        ' ProcessedDate.
        PeToDate = NZDate(txtProcessedEnd.SelectedDate, Now)
        PeToDate = PeToDate.AddDays(1)

        If txtProcessedStart.SelectedDate <> Date.MinValue OrElse txtProcessedEnd.SelectedDate <> Date.MinValue Then

            'The validation has been done in the form init
            If (txtProcessedStart.SelectedDate <> Date.MinValue AndAlso txtProcessedEnd.SelectedDate <> Date.MinValue) Then


                ' Same swap as for the booking dates, with PeToDate recomputed from the new end.
                If (txtProcessedEnd.SelectedDate < txtProcessedStart.SelectedDate) Then
                    Swap(txtProcessedEnd.SelectedDate, txtProcessedStart.SelectedDate)
                    PeToDate = NZDate(txtProcessedEnd.SelectedDate, Now).AddDays(1)
                End If

                'Use the date from the front-end datepicker
                SQLWhere &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, modData.DBType.DBDateTime) & " AND ProcessedDate < " & SQLQuotes(PeToDate, modData.DBType.DBDateTime)

            Else

                If txtProcessedEnd.SelectedDate <> Date.MinValue Then
                    SQLWhere &= " AND ProcessedDate < " & SQLQuotes(PeToDate, modData.DBType.DBDateTime)
                ElseIf txtProcessedStart.SelectedDate <> Date.MinValue Then
                    SQLWhere &= " AND ProcessedDate >= " & SQLQuotes(txtProcessedStart.SelectedDate, modData.DBType.DBDateTime)
                End If
            End If
        End If

        ' An empty selected value is the Any entry, which adds no condition; the same holds for
        ' ddlStatus below.
        If ddlRoomType.SelectedValue <> "" Then
            SQLWhere &= " AND FacilityType = " & SQLQuotes(ddlRoomType.SelectedValue, modData.DBType.DBStringN)
        End If

        ' Facility name and title match as substrings, like the requestor filter.
        If Len(txtFacID.Text) > 0 Then
            SQLWhere &= " AND F.Facility LIKE " & SQLQuotes("%" & txtFacID.Text & "%", modData.DBType.DBStringN)
        End If

        If Len(txtTitle.Text) > 0 Then
            SQLWhere &= " AND FB.BookingTitle LIKE " & SQLQuotes("%" & txtTitle.Text & "%", modData.DBType.DBStringN)
        End If

        ' Example: "P|A" gives " OR ApprovalStatus = 'P' OR ApprovalStatus = 'A'", with each value
        ' quoted by SQLQuotes. Mid from character 5 drops the leading " OR ", leaving " AND
        ' (ApprovalStatus = 'P' OR ApprovalStatus = 'A')". With Any selected, lblStatus stays
        ' Nothing and adds nothing to the WHERE text.
        If ddlStatus.SelectedValue <> "" Then
            lblStatus = ""
            For Each sStatus In ddlStatus.SelectedValue.Split("|"c)
                lblStatus = lblStatus & " OR ApprovalStatus = " & SQLQuotes(sStatus, modData.DBType.DBStringN)
            Next
            lblStatus = " AND (" & Mid(lblStatus, 5) & ")"
        End If

        ' DGPaging gets the grid, the paging panel, the no-records label and a new connection. The
        ' strings set next form its query, and GenGrid runs it.
        Paging = New DGPaging(dgBookings, pnlPaging, lblNoRecords, New SqlClient.SqlConnection(ConnStr))
        ' Conflicts comes from a database function for each booking and is empty when that
        ' function returns null. RequestComments is cut before the first "(RL:" marker, or failing
        ' that the first "(RF:" marker, so "Need projector (RL:x)" shows as "Need projector ".
        ' dgBookings_ItemDataBound reads DateFrom, DateTo, SetupTime, TeardownTime and
        ' EmailNotification by these names.
        Paging.strFields = "ISNULL(dbo.fnFA_GetFacBookClash_All(FB.FacilityBookingID),'') AS Conflicts, " & _
            "FacilityBookingID, " & _
            "RQ.DispName Requestor, LMB.DispName ModifiedPerson, " & _
            "FB.ModifiedDate, ProcessedDate, RequestDate, " & _
            "DateFrom, DateTo, F.Facility, " & _
            "FB.BookingTitle, " & _
            "CASE WHEN (CHARINDEX('(RL:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RL:',FB.RequestComments)-1) WHEN (CHARINDEX('(RF:',FB.RequestComments))>0 THEN LEFT(FB.RequestComments,CHARINDEX('(RF:',FB.RequestComments)-1) ELSE FB.RequestComments END AS RequestComments, " & _
            "FB.Comments, " & _
            "FB.EquipmentRequest, " & _
            "LKS.Description AS [Status], " & _
            "FB.SetupTime, " & _
            "FB.TeardownTime," & _
            "FB.BookingType," & _
            "FB.SeatingCapacity, " & _
            "LKN.Description AS EmailNotification"

        ' Inner joins list a booking only if its facility passes the current login's AdminTarget
        ' condition and its status, notification status, requestor and last editor all have
        ' matching rows. The last editor falls back to the creator when ModifiedBy is null.
        Paging.strFrom = "tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'"
        ' The status filter narrows the list only; the counts of pending, approved and cancelled
        ' bookings below keep to the other filters.
        Paging.strWhere = "FB.BookingType IN ('B','M')" & SQLWhere & lblStatus

        ' The key field fills dgBookings.DataKeys, which the bulk handlers index by row to get
        ' each booking ID.
        Paging.strKeyField = "FacilityBookingID"
        ' FacilityBookingID is added as a tie-breaker in the same direction unless it is already
        ' the sort column. Sort "FB.DateFrom" with order " DESC" gives "FB.DateFrom DESC,
        ' FB.FacilityBookingID DESC", so rows with equal start times keep a fixed order across
        ' pages.
        Paging.strOrderBy = ViewState("Sort") & ViewState("Order") & IIf(ViewState("Sort") <> "FB.FacilityBookingID", ", FB.FacilityBookingID" & ViewState("Order"), "")
        Paging.GenGrid(PagingOpt)

        ' The page selector's item count after GenGrid decides visibility. More than one entry
        ' shows the paging panel; none hides the grid and its panel and adds the no-records
        ' message.
        pnlPaging.Visible = cmbPage.Items.Count > 1
        pnBookings.Visible = cmbPage.Items.Count > 0
        dgBookings.Visible = pnBookings.Visible
        ' Approve, reject and delete need both rows on screen and an overall admin; cancel needs
        ' only rows.
        btnApproveChecked.Visible = pnBookings.Visible AndAlso IsOverallFacAdmin()

        btnRejectChecked.Visible = btnApproveChecked.Visible
        btnCancelChecked.Visible = pnBookings.Visible
        btnDeleteChecked.Visible = btnApproveChecked.Visible

        If cmbPage.Items.Count = 0 Then
            lblError.Text &= "No booking found for your selection criteria." & "<br>"
        End If

        ' The pending count uses the grid's joins and SQLWhere with ApprovalStatus fixed to 'P'.
        ' NZInt turns a null result into 0, and the figure is wrapped in a div for the link text.
        lbnPendBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'P' AND FB.BookingType IN ('B','M')" & SQLWhere _
            , 240, False, ""), 0) & "</div>"
        'No record check for all of these button which has to show in web page
        If (Len(strToDate) > 0 And Len(strFromDate) > 0) Then
            ' Each branch runs the same approved ('A') and cancelled ('C') count queries, built
            ' like the pending one, so the date bounds reach the counts only through SQLWhere.
            lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"

            lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"

        ElseIf (Len(strToDate) > 0 And Len(strFromDate) <= 0) Then
            lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"

            lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"

        ElseIf (Len(strToDate) <= 0 And Len(strFromDate) > 0) Then
            lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"

            lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"
        Else
            lbnApproveBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
             " FROM tblFAFacilityBooking FB" & _
             " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
             " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
             " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
             " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
             " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
             " WHERE ApprovalStatus = 'A' AND FB.BookingType IN ('B','M')" & SQLWhere _
              , 240, False, ""), 0) & "</div>"

            lbnCancelledBK.Text = "<div>" & NZInt(ExecSQLScalar("SELECT COUNT(FacilityBookingID)" & _
            " FROM tblFAFacilityBooking FB" & _
            " INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget") & _
            " INNER JOIN tblFALookup LKS ON FB.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" & _
            " INNER JOIN vwFASecLogins RQ ON FB.RequestedBy = RQ.LoginID" & _
            " INNER JOIN vwFASecLogins LMB ON ISNULL(FB.ModifiedBy,FB.CreatedBy) = LMB.LoginID" & _
            " INNER JOIN tblFALookup LKN ON LKN.LookupKey = FB.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" & _
            " WHERE ApprovalStatus = 'C' AND FB.BookingType IN ('B','M')" & SQLWhere _
             , 240, False, ""), 0) & "</div>"
        End If
    End Sub

    ''' <summary>
    ''' Runs for each grid row as it is bound. The header gets select-all wiring, and data rows get
    ''' their time-range text and may reveal the email-cancel button.
    ''' </summary>
    Private Sub dgBookings_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound
        Dim Lit As System.Web.UI.WebControls.Literal
        Dim dtFrom As Date
        Dim dtTo As Date
        Dim ckbox As CheckBox
        'Added 27-Mar-2013
        Dim intSu As Integer
        Dim intTd As Integer
        If (e.Item.ItemType = ListItemType.Header) Then
            ckbox = e.Item.FindControl("cbxSelectAll")
            ' The client SelectAll function receives the header checkbox's client ID.
            ckbox.Attributes.Add("onclick", "javascript:SelectAll('" + ckbox.ClientID + "')")
        End If
        'Checking the item type in case of the bad implementation that causes checking after each databind
        If ((e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem) Or (e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item)) Then
            Lit = e.Item.FindControl("litBookingFromTill")
            'Check to see if the object is null before checking the SU,TD
            If Not IsNothing(Lit) Then
                'Fetch the data from SQL
                dtFrom = NZDate(e.Item.DataItem("DateFrom"), Date.MinValue)
                dtTo = NZDate(e.Item.DataItem("DateTo"), Date.MinValue)

                ' For overall admins the displayed range leaves out setup and teardown minutes,
                ' with missing values counted as 0. For example, 09:00 to 12:00 with 30 minutes
                ' setup and 15 teardown shows "09:30 - 11:45". Other logins see the stored
                ' DateFrom and DateTo.
                If (IsOverallFacAdmin) Then
                    intSu = NZInt(e.Item.DataItem("SetupTime"), 0)
                    intTd = NZInt(e.Item.DataItem("TeardownTime"), 0)

                    dtFrom = dtFrom.AddMinutes(intSu)
                    dtTo = dtTo.AddMinutes(0 - intTd)

                End If

                ' Only hours and minutes in 24-hour form are shown; a missing date becomes
                ' Date.MinValue and shows "00:00".
                Lit.Text = Format(dtFrom, "HH:mm") & " - " & Format(dtTo, "HH:mm")
            End If
            ' A single pending row on the current page is enough to show the email-cancel button.
            If (NZStr(e.Item.DataItem("EmailNotification"), "") = "Pending") Then
                btnCancelEmailChecked.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Approves each checked booking through AdminUpdateFacBookStatus with status "A" and no
    ''' comment.
    ''' </summary>
    Private Sub btnApproveChecked_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApproveChecked.Click
        ' Admin rights are checked here on the server as well as through button visibility; for
        ' other logins the handler does nothing.
        If Not IsOverallFacAdmin() Then Exit Sub

        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim sOld As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                ' ItemIndex lines up with DataKeys because both come from the same bound page; the
                ' key is FacilityBookingID.
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    'Save a copy of old to compare
                    sOld = sqlFAMgmtFunctions.GetFacBookStatus(bkid, False)

                    'We are assuming that the value has been validated correctly
                    If Not sqlFAMgmtFunctions.AdminUpdateFacBookStatus(bkid, "A", "", sSuccess) Then
                        ' On failure, the message the call left in sSuccess is added to the error
                        ' label. The loop goes on with the next row, so one failure does not stop
                        ' the rest.
                        lblError.Text &= sSuccess & "<br>"
                    Else
                        ok += 1
                    End If
                End If
            End If
        Next dgitem

        ' With 3 checked and 2 done, the alert reads "2/3 bookings(s) approved successfully.".
        ' With none checked, total and ok are both 0 and it reads "0 booking(s) approved
        ' successfully.".
        If total = ok Then
            sSuccess = total & " booking(s) approved successfully."
        Else
            sSuccess = ok & "/" & total & " bookings(s) approved successfully."
        End If
        ' EncodeJsString turns the message into a JavaScript string literal for the alert.
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        ' With Any status only the current page is redrawn. With a status filter, paging is
        ' rebuilt, since changed rows may drop out of the filtered list and change the page count.
        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Cancels checked bookings with status "C" and has no admin check; the cancel button shows
    ''' whenever rows are listed. Counting, the alert and the reload follow the approve handler.
    ''' </summary>
    Private Sub btnCancelChecked_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelChecked.Click
        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim sOld As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    'Save a copy of old to compare
                    sOld = sqlFAMgmtFunctions.GetFacBookStatus(bkid, False)

                    'We are assuming that the value has been validated correctly
                    'Use the user's version instead of admin's
                    If Not sqlFAMgmtFunctions.UserUpdateFacBookStatus(bkid, "C", sSuccess) Then
                        lblError.Text &= sSuccess & "<br>"
                    Else
                        ok += 1
                    End If
                End If
            End If
        Next dgitem

        If total = ok Then
            sSuccess = total & " booking(s) cancelled successfully."
        Else
            sSuccess = ok & "/" & total & " bookings(s) cancelled successfully."
        End If
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Rejects with status "D" and is admin-only like approve. The same hApprovalComments value,
    ''' filled on the client, goes with every checked booking.
    ''' </summary>
    Private Sub btnRejectChecked_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRejectChecked.Click
        If Not IsOverallFacAdmin() Then Exit Sub
        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim sOld As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    'Save a copy of old to compare
                    sOld = sqlFAMgmtFunctions.GetFacBookStatus(bkid, False)

                    'We are assuming that the value has been validated correctly
                    If Not sqlFAMgmtFunctions.AdminUpdateFacBookStatus(bkid, "D", hApprovalComments.Value, sSuccess) Then
                        lblError.Text &= sSuccess & "<br>"
                    Else
                        ok += 1
                    End If
                End If
            End If
        Next dgitem

        If total = ok Then
            sSuccess = total & " booking(s) rejected successfully."
        Else
            sSuccess = ok & "/" & total & " bookings(s) rejected successfully."
        End If
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Cancels pending email notifications for checked bookings. Each booking's notification status
    ''' is read and must be "P"; any other status adds an error and counts toward total but not ok,
    ''' so the alert shows the shortfall. Afterwards only the current page is redrawn.
    ''' </summary>
    Private Sub btnCancelEmailChecked_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelEmailChecked.Click
        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem
        Dim bkstat As String

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    bkstat = GetFacBookNotificationStatus(bkid)
                    If (bkstat = "P") Then
                        If Not _CancelSendBookingNotification_ToRequestor(bkid, sSuccess) Then
                            lblError.Text &= sSuccess & "<br>"
                        Else
                            ok += 1
                        End If
                    Else
                        lblError.Text &= "Unable to cancel booking " & bkid & " email notification as not in pending status.<br>"
                    End If
                End If
            End If
        Next dgitem

        If total = ok Then
            sSuccess = total & " email notification(s) cancelled successfully."
        Else
            sSuccess = ok & "/" & total & " email notification(s) cancelled successfully."
        End If
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Deletes checked booking requests and is admin-only. LoadData, with paging rebuilt, runs only
    ''' when at least one delete succeeded.
    ''' </summary>
    Private Sub btnDeleteChecked_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteChecked.Click
        If Not IsOverallFacAdmin() Then Exit Sub
        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    If Not sqlFAMgmtFunctions.DeleteFacBookingReq(bkid, sSuccess) Then
                        lblError.Text &= sSuccess & "<br>"
                    Else
                        ok += 1
                    End If
                End If
            End If
        Next dgitem

        If total = ok Then
            sSuccess = total & " booking(s) deleted successfully."
        Else
            sSuccess = ok & "/" & total & " bookings(s) deleted successfully."
        End If
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        If ok > 0 Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Each page button passes its move to DGPaging through LoadData. SQLWhere is rebuilt from the
    ''' current filter controls, so filter edits not yet applied take effect on paging too.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData((DGPaging.Paging.GotoFirstPage))
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        LoadData((DGPaging.Paging.GotoPrevPage))
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData((DGPaging.Paging.GotoNextPage))
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData((DGPaging.Paging.GotoLastPage))
    End Sub

    ''' <summary>
    ''' Picking a page in the selector redraws the grid for that page without rebuilding the page
    ''' list.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData((DGPaging.Paging.RegenGridOnly))
    End Sub

    ''' <summary>
    ''' Applies the current filters and rebuilds paging.
    ''' </summary>
    Private Sub btnGenerate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub

    ''' <summary>
    ''' Sends pending notifications to requestors, then redraws the current page. LoadData also
    ''' hides the send button when HavePendingNotification now returns false.
    ''' </summary>
    Private Sub btnSendEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendEmail.Click
        _SendBookingNotification_ToRequestor(lblError.Text)
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Resets every filter control to empty, which LoadData reads as no condition. An empty
    ''' ddlStatus is the Any entry, not the default "P|A".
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
    ''' The count links switch the status filter and reload with paging rebuilt. The value must be
    ''' among ddlStatus's items, since ASP.NET list controls throw when set to a value they do not
    ''' hold.
    ''' </summary>
    Private Sub lbnPendBK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnPendBK.Click
        ddlStatus.SelectedValue = "P"
        LoadData()
    End Sub

    Private Sub lbnApproveBK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnApproveBK.Click
        ddlStatus.SelectedValue = "A"
        LoadData()
    End Sub

    Protected Sub lbnCancelledBK_Click(sender As Object, e As EventArgs) Handles lbnCancelledBK.Click
        ddlStatus.SelectedValue = "C"
        LoadData()
    End Sub

    ''' <summary>
    ''' Clicking the sorted column again flips between ascending ("") and " DESC", and a new column
    ''' starts ascending. The column's SortExpression goes into ORDER BY as given, and paging is
    ''' rebuilt.
    ''' </summary>
    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        If ViewState("Sort") = e.SortExpression Then
            ViewState("Order") = IIf(ViewState("Order") = "", " DESC", "")
        Else
            ViewState("Sort") = e.SortExpression
            ViewState("Order") = ""
        End If

        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    ''' <summary>
    ''' Moves each checked booking to the facility chosen in ddlFac through AdminAssignFac with
    ''' status "P"; there is no admin check.
    ''' </summary>
    Protected Sub btnAssignChecked_Click(sender As Object, e As EventArgs) Handles btnAssignChecked.Click
        Dim bkid As Integer
        Dim cbx As CheckBox
        Dim sSuccess As String
        Dim sOld As String
        Dim ok As Integer
        Dim total As Integer
        Dim dgitem As DataGridItem

        'Go thru each row in grid, and update the row if needed
        For Each dgitem In dgBookings.Items
            cbx = dgitem.FindControl("cbxSelect")
            If Not cbx Is Nothing Then
                bkid = dgBookings.DataKeys(dgitem.ItemIndex)
                sSuccess = ""

                If cbx.Checked Then
                    total += 1

                    'Save a copy of old to compare
                    sOld = sqlFAMgmtFunctions.GetFacBookStatus(bkid, False)

                    ' With no facility chosen, each checked row is counted and then skipped. Three
                    ' checked rows then give "0/3 bookings(s) assigned successfully." with no
                    ' error text.
                    If (ddlFac.SelectedValue = "") Then
                        Continue For
                    End If

                    'We are assuming that the value has been validated correctly
                    If Not sqlFAMgmtFunctions.AdminAssignFac(bkid, "P", ddlFac.SelectedValue, sSuccess, "") Then
                        lblError.Text &= sSuccess & "<br>"
                    Else
                        ok += 1
                    End If
                End If
            End If
        Next dgitem

        If total = ok Then
            sSuccess = total & " booking(s) assigned successfully."
        Else
            sSuccess = ok & "/" & total & " bookings(s) assigned successfully."
        End If
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "success", "alert(" & EncodeJsString(sSuccess) & ");", True)

        If ddlStatus.SelectedValue = "" Then
            LoadData(DGPaging.Paging.RegenGridOnly)
        Else
            LoadData()
        End If
    End Sub

End Class
