' Shows a scheduler of facility bookings for the visible date range, filtered by a list of
' facility names kept in a cookie setting. Page_Load fills the facility combo on first load, and
' every path that changes the view (combo, pending checkbox, clear link, navigation, a
' "ReloadSchd" postback or a set hRefresh) calls LoadData. LoadData adds the chosen facility to
' the cookie list, turns that list into an IN clause, rewrites the SQL of both data sources and
' rebinds the scheduler. The bookings query joins three parts with UNION ALL: the booking itself
' and, as separate blocks, its setup and teardown time, whose IDs and statuses start with S or T.
' AppointmentDataBound and AppointmentDelete both depend on that prefix.
Imports IGWebAppSecure.Main
Imports FacAssetMgmt2.modData
Imports FacAssetMgmt2.modSettings
Imports Telerik.Web.UI

Public Class FacBookingWeekly_PRIBEVAN
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Both stylesheet links come from the session's SkinPath, so each visitor's skin sets
            ' the page and date-picker styling.
            LitCss.Text = "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & _
                vbTab & vbTab & "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' Print mode is on only when the Print query value reads as 1. The title then uses the
            ' scheduler's selected date, e.g. "Schedule for: 3 Mar 2014".
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = OverflowBehavior.Auto
            End If

            ' Only facilities with status 'A' are offered. Text and value are both the facility
            ' name, which is what the cookie list stores.
            Dim SQL As String = "SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility"
            Dim dr As System.Data.DataTable = Nothing
            ExecSQLDR(SQL, dr, 240, False, "")
            rcbFacility.DataTextField = "Facility"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dr
            rcbFacility.DataBind()
            ' The blank first item means "no single facility". LoadData then filters by the cookie
            ' list alone, and lbClearCookie_Click resets the combo to this item.
            rcbFacility.Items.Insert(0, New RadComboBoxItem("", ""))

            LoadData()
        Else
            ' A client script can post back with event target "ReloadSchd" to force the schedule
            ' to reload.
            If Request.Item("__EventTarget") = "ReloadSchd" Then
                LoadData()
            ElseIf hRefresh.Value <> "" Then
                RefreshParent(Page, hRefresh.Value)
                hRefresh.Value = ""

                LoadData()
            ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
                LoadData()
            End If
        End If
    End Sub

#Region "Load Events"
    ''' <summary>
    ''' Builds the SQL for the rooms and bookings data sources from the current facility choice, the
    ''' cookie list, the pending checkbox and the scheduler's visible range, then rebinds the
    ''' scheduler.
    ''' </summary>
    Private Sub LoadData()

        ' CanEdit is a SQL condition for the current login, pasted into both queries. It limits
        ' the rooms and decides each booking's CanEdit column.
        Dim CanEdit As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget")
        Dim strFacility As String = rcbFacility.SelectedValue
        'Update cookie then create query string

        If strFacility <> "All" And strFacility <> "" Then
            'Concatenate facilities for query from cookie settings
            Dim FacilityCookieValues As String = GetCookieSetting("FilterFacilityID", 0, "")
            Dim FacilityQSArray() As String = FacilityCookieValues.Split(",")
            Dim FacilityQS As String = ""
            ' A facility already in the cookie list jumps to FacSaved and skips the save. For
            ' example, with cookie "Hall,Gym", choosing "Gym" leaves the list unchanged.
            For i = LBound(FacilityQSArray) To UBound(FacilityQSArray)
                If strFacility = FacilityQSArray(i) Then
                    strFacility = ""
                    GoTo FacSaved
                End If
            Next i

            'Facility not in cookie so add to cookie setting
            If Len(FacilityCookieValues) > 0 Then
                ' New names are appended: cookie "Hall" plus choice "Gym" gives "Hall,Gym".
                FacilityCookieValues = FacilityCookieValues & "," & strFacility
            Else
                FacilityCookieValues = strFacility
            End If
            SaveCookieSetting("FilterFacilityID", 0, FacilityCookieValues, 100)
FacSaved:

            lblCookieFacility.Text = "Current Selection : " & IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, Server.HtmlEncode(GetCookieSetting("FilterFacilityID", 0, "")), "")

            ' The list is split again here because it may have just grown. Each name is quoted by
            ' SQLQuotes as a Unicode string and followed by a comma.
            FacilityQSArray = FacilityCookieValues.Split(",")
            For i = LBound(FacilityQSArray) To UBound(FacilityQSArray)
                FacilityQS = FacilityQS & SQLQuotes(FacilityQSArray(i), DBType.DBStringN) & ","
            Next

            ' Drops the last comma, so "Hall,Gym" ends up as two quoted names with one comma
            ' between them.
            FacilityCookieValues = FacilityQS.Substring(0, FacilityQS.Length - 1)

            ' strFacility now holds a whole clause, which is appended to the WHERE of all three
            ' bookings parts.
            strFacility = "AND Facility IN (" & FacilityCookieValues & ")"

            lbClearCookie.Visible = True
        Else

            ' With no single facility chosen, the cookie list alone filters the view. An empty
            ' cookie adds no facility clause at all.
            Dim FacilityCookieValues As String = GetCookieSetting("FilterFacilityID", 0, "")

            If Len(FacilityCookieValues) <= 0 Then
                strFacility = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                Dim FacilityQSArray() As String = FacilityCookieValues.Split(",")
                Dim FacilityQS As String = ""

                lblCookieFacility.Text = "Current Selection : " & IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, Server.HtmlEncode(GetCookieSetting("FilterFacilityID", 0, "")), "")

                FacilityQSArray = FacilityCookieValues.Split(",")
                For i = LBound(FacilityQSArray) To UBound(FacilityQSArray)
                    FacilityQS = FacilityQS & SQLQuotes(FacilityQSArray(i), DBType.DBStringN) & ","
                Next

                FacilityCookieValues = FacilityQS.Substring(0, FacilityQS.Length - 1)

                strFacility = "AND Facility IN (" & FacilityCookieValues & ")"

                lbClearCookie.Visible = True
            End If
        End If

        ' The rooms (scheduler resources) are active facilities with an ID above 0 that pass
        ' CanEdit and have a FACTYPE lookup. They are ordered by the lookup's DefaultID, then by
        ' name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & CanEdit & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"

        ' A booking is included when it overlaps the visible range: it starts on or before the end
        ' and ends on or after the start.
        Dim startDate As Date = rsBookings.VisibleRangeStart
        Dim endDate As Date = rsBookings.VisibleRangeEnd
        ' In the main part, the start moves later by SetupTime minutes and the end moves earlier
        ' by TeardownTime, whenever those values are numeric. For example, 09:00–12:00 with setup
        ' 30 and teardown 15 shows as 09:30–11:45. DisplayText takes the first five characters of
        ' style 108 ("09:30") to give "Hall 09:30 - 11:45: title".
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & CanEdit & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " & _
        "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
        "ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, RequestedBy, " & _
        "ISNULL(P.DisplayName,N'?') AS DisplayName, " & _
        "F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
        "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email, FB.RequestComments " & _
        "FROM tblFAFacilities F " & _
        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
        "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
        "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 "
        ' Approved bookings always show. Pending ones ('P') are added only when cbxShowPending is
        ' checked.
        FABookingsDataSource.SelectCommand = FABookingsDataSource.SelectCommand & "WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & " AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility
        'Handle setup and teardown time
        FABookingsDataSource.SelectCommand = FABookingsDataSource.SelectCommand & " UNION ALL " & _
        "SELECT CASE WHEN " & CanEdit & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " & _
        "'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, " & _
        "ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
        "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email, FB.RequestComments " & _
        "FROM tblFAFacilities F " & _
        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
        "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
        "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 "
        ' The setup part runs from DateFrom to DateFrom plus SetupTime, and only when SetupTime is
        ' numeric and above 0. Its ID and status get an S prefix, and its title and display text
        ' are empty.
        FABookingsDataSource.SelectCommand = FABookingsDataSource.SelectCommand & "WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & _
            " AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility
        FABookingsDataSource.SelectCommand = FABookingsDataSource.SelectCommand & " UNION ALL " & _
        "SELECT CASE WHEN " & CanEdit & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, " & _
        "'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, " & _
        "ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
        "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile, N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email, FB.RequestComments " & _
        "FROM tblFAFacilities F " & _
        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
        "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
        "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 "
        ' The teardown part mirrors the setup part. It ends at DateTo, starts TeardownTime minutes
        ' earlier, and is prefixed with T.
        FABookingsDataSource.SelectCommand = FABookingsDataSource.SelectCommand & "WHERE FB.DateFrom<=" & SQLQuotes(endDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(startDate, DBType.DBDate) & _
            " AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility

        ' The scheduler is rebound so it runs the newly built SelectCommand strings.
        rsBookings.Rebind()
    End Sub
#End Region

#Region "Keep for late reference"
    Private Sub rsBookings_AppointmentClick(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick
    End Sub
#End Region

#Region "Rad Weekly View - None Gantt"
    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound

        ' Setup and teardown blocks have IDs like "S42", which are not numeric, so they can never
        ' be edited. Real bookings are editable only when the query gave CanEdit = 1.
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        Dim item As DataRowView
        item = CType(e.Appointment.DataItem, DataRowView)

        e.Appointment.ToolTip = item("DisplayName").ToString &
                                ", " &
                                item("Email").ToString() &
                                ", " &
                                item("DisplayText").ToString() &
                                ", " &
                                item("RequestComments").ToString()

        ' The CSS class combines the status and up to six characters of the purpose with spaces
        ' removed. For example, status "A" with purpose "Staff Meeting" gives "S_A P_StaffM", and
        ' a setup block gives "S_SA".
        e.Appointment.CssClass = "S_" & item("ApprovalStatus").ToString() & " P_" & Left(Replace(item("Purpose").ToString(), " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim sError As String = ""
        ' Trimming the S/T prefix maps a setup or teardown block back to its booking, so deleting
        ' it sets status "C" on the whole booking. A return above 0 shows sError in a
        ' JavaScript-encoded alert.
        If UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", sError) > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "DelErr", "alert('" & BizCubeMain.modPageHelper.EncodeJsString(sError) & "');", True)
        End If
    End Sub
#End Region

#Region "Controls"
    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        ' Changing the checkbox adds or removes pending bookings from every part of the query.
        LoadData()
    End Sub
    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub
    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' Clears the cookie setting and goes back to the blank item, so LoadData runs its
        ' no-selection branch.
        SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub
#End Region

    ''' <summary>
    ''' Navigating changes VisibleRangeStart and VisibleRangeEnd, so the bookings SQL is rebuilt for
    ''' the new dates.
    ''' </summary>
    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete

        LoadData()

    End Sub
End Class
