' Shows a weekly scheduler of facility bookings, filtered by a facility list that is kept in the
' cookie setting FilterFacilityID. On first load, Page_Load fills the facility combo with active
' facilities and calls LoadData. LoadData updates the cookie filter, builds the rooms and bookings
' SelectCommand strings for the current visible date range, and rebinds the scheduler. Bookings
' come back as main rows plus setup and teardown rows, whose IDs are prefixed with 'S' or 'T'. The
' data-bound and delete handlers treat those non-numeric IDs as read-only. Postback events such as
' navigation, the pending checkbox, a facility change and the clear link all call LoadData again.
Option Explicit On

Imports System.Data
Imports BizCubeMain
Imports iControls
Imports iContact
Imports iGcfnos
Imports Telerik.Web.UI
Imports IGWebAppSecure

Public Class FacBookingWeekly
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The stylesheet links are built from the SkinPath session value, so that value must
            ' be set before the page is requested.
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine & vbTab & vbTab & "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' With Print=1 in the query string, the title shows the scheduler's selected date and
            ' the scheduler's overflow behaviour is set to Auto.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = OverflowBehavior.Auto
            End If

            Dim dt As DataTable = Nothing
            Dim sSql As String = "SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility"
            ExecSQLDR(sSql, dt, 240, False, "")
            rcbFacility.DataTextField = "Facility"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dt
            rcbFacility.DataBind()
            ' A blank item at index 0 means no facility is chosen, so LoadData adds nothing to the
            ' cookie filter; lbClearCookie_Click resets the combo to this item.
            rcbFacility.Items.Insert(0, New RadComboBoxItem("", ""))
            LoadData()

        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            LoadData()

        ElseIf hRefresh.Value <> "" Then
            ' hRefresh is cleared after it is used, so the parent refresh runs once per value set.
            RefreshParent(Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        Else
            ' Any other postback reloads only when a specific facility is selected. The event
            ' handlers below also call LoadData, so one postback can build the queries twice.
            If rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
                LoadData()
            End If
        End If


    End Sub

    Private Sub LoadData()

        'set up the sql call
        Dim sUserWhere As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget")
        ' This holds the selected facility name until it is replaced further down by a SQL
        ' fragment or by an empty string.
        Dim sFacWhere As String = rcbFacility.SelectedValue

        ' A selected facility is added to the cookie list, and the list then becomes the filter;
        ' with no selection, the existing cookie list alone sets the filter.
        If sFacWhere <> "All" And sFacWhere <> "" Then
            Dim sFac As String = GetCookieSetting("FilterFacilityID", CStr(0), "")
            Dim arFac() As String = sFac.Split(",")
            Dim sFacInString As String = ""
            ' Duplicate check: if the facility is already in the list, the jump skips the append,
            ' and sFac keeps the cookie contents unchanged.
            For i = LBound(arFac) To UBound(arFac)
                If sFacWhere = arFac(i) Then
                    sFacWhere = ""  'this facility already selected, don't add it again
                    GoTo FilterCookieAlreadySet
                End If
            Next
            '=========================================
            'if we have reached this point we need to append the cookie with the new filter
            '=========================================
            If Len(sFac) > 0 Then
                ' Example: the cookie holds "Hall A" and "Gym" is selected, so the new value is
                ' "Hall A,Gym".
                sFac = sFac & "," & sFacWhere
            Else
                sFac = sFacWhere
            End If
            SaveCookieSetting("FilterFacilityID", CStr(0), sFac, 100)

FilterCookieAlreadySet:
            ' The label re-reads the cookie setting and HTML-encodes it before showing it.
            lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", CStr(0), "")) > 0, GetCookieSetting("FilterFacilityID", CStr(0), ""), "")))

            ' Each name is quoted through SQLQuotes and followed by a comma, then the final comma
            ' is cut off. "Hall A,Gym" becomes the two quoted names inside IN ( ... ), which is
            ' appended to each WHERE clause of the bookings query.
            arFac = sFac.Split(",")
            For i = LBound(arFac) To UBound(arFac)
                sFacInString &= SQLQuotes(arFac(i), DBType.DBStringN) & ","
            Next
            sFac = sFacInString.Substring(0, sFacInString.Length - 1)
            sFacWhere = "AND Facility IN (" & sFac & ")"

            lbClearCookie.Visible = True
        Else
            Dim sFac As String = GetCookieSetting("FilterFacilityID", CStr(0), "")
            ' An empty cookie list leaves the bookings unfiltered by facility and hides the clear
            ' link.
            If Len(sFac) <= 0 Then
                sFacWhere = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                ' Builds the same IN clause as above from the stored list, without changing the
                ' cookie.
                Dim arFac() As String = sFac.Split(",")
                Dim sFacInString As String = ""
                lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", CStr(0), "")) > 0, GetCookieSetting("FilterFacilityID", CStr(0), ""), "")))
                arFac = sFac.Split(",")
                For i = LBound(arFac) To UBound(arFac)
                    sFacInString &= SQLQuotes(arFac(i), DBType.DBStringN) & ","
                Next
                sFac = sFacInString.Substring(0, sFacInString.Length - 1)
                sFacWhere = "AND Facility IN (" & sFac & ")"

                lbClearCookie.Visible = True
            End If
        End If

        'setup the room source
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & sUserWhere & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"

        'setup the date range
        Dim startDate As DateTime = rsBookings.VisibleRangeStart
        ' The scheduler's visible range sets the overlap filter: a booking is included when
        ' DateFrom is on or before the range end and DateTo is on or after the range start.
        Dim endDate As DateTime = rsBookings.VisibleRangeEnd

        'setup the booking source
        Me.FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & sUserWhere & " OR FB.RequestedBy = " & GetCurrentLoginID() &
        " THEN 1 ELSE 0 END AS CanEdit, CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & " AND ApprovalStatus IN ('A'" & IIf(Me.cbxShowPending.Checked, ",'P'", "") & ") " & sFacWhere & " UNION ALL " &
"SELECT CASE WHEN " & sUserWhere & " OR FB.RequestedBy = " & GetCurrentLoginID() &
" THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, 'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & " AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(Me.cbxShowPending.Checked, ",'P'", "") & ") " & sFacWhere & " UNION ALL " &
"SELECT CASE WHEN " & sUserWhere & " OR FB.RequestedBy = " & GetCurrentLoginID() &
" THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & " AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(Me.cbxShowPending.Checked, ",'P'", "") & ") " & sFacWhere

        ' The bookings command is three UNION ALL parts. The main row has its times narrowed by
        ' SetupTime and TeardownTime minutes, the second part is the setup block, and the third is
        ' the teardown block. Example: 09:00–12:00 with setup 30 and teardown 15 gives a main row
        ' of 09:30–11:45, an 'S' row of 09:00–09:30 and a 'T' row of 11:45–12:00. Pending bookings
        ' are added when cbxShowPending is checked. CanEdit is 1 when the admin clause matches or
        ' the current login made the request.
        rsBookings.Rebind()

    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick
    End Sub

    Private Sub rsBookings_AppointmentDataBound(ByVal sender As Object, ByVal e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        ' Only main rows have numeric IDs, so setup and teardown rows can never be edited. Main
        ' rows also need CanEdit = 1.
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        Dim drv As DataRowView = CType(e.Appointment.DataItem, DataRowView)
        e.Appointment.ToolTip = drv("DisplayName").ToString & " , " & drv("Email").ToString & ", " & drv("DisplayText").ToString
        ' The CSS class combines the approval status and the first six characters of Purpose with
        ' spaces removed. Example: status "SA" and purpose "Board Meeting" give "S_SA P_BoardM".
        e.Appointment.CssClass = "S_" & drv("ApprovalStatus").ToString & " P_" & Left(Replace(drv("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(ByVal sender As Object, ByVal e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim sErr As String = ""
        ' Setup and teardown rows ('S' or 'T' IDs) cannot be deleted, so the delete is cancelled
        ' for them.
        If Not IsNumeric(e.Appointment.ID) Then
            e.Cancel = True
            Exit Sub
        End If
        ' A delete sets the booking status to "C" rather than removing the row. A positive return
        ' code shows sErr in a browser alert, escaped for JavaScript.
        If UserUpdateFacBookStatus(NZInt(e.Appointment.ID, 0), "C", sErr) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & modPageHelper.EncodeJsString(sErr) & "');", True)
        End If
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        ' Toggling pending visibility rebuilds the queries, because the ApprovalStatus list is
        ' fixed when the command text is built.
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        ' Selecting a facility adds it to the cookie list through LoadData.
        LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' The setting is saved as Nothing with -1 and the combo goes back to its blank item, so
        ' the following LoadData finds no filter and shows every facility.
        SaveCookieSetting("FilterFacilityID", CStr(0), Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' The visible range changes after navigation, so the date bounds in the bookings query
        ' must be rebuilt.
        LoadData()
    End Sub


End Class
