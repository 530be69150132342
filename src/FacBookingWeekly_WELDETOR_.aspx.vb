' Shows facility bookings in a Telerik scheduler for its visible date range, limited to a set of
' facility names remembered in a cookie. Page_Load fills the facility combo on the first request,
' and it and each event handler then call LoadData. LoadData builds SQL for two data sources from
' the combo, the cookie, the pending checkbox and the current login's access condition, then
' rebinds the scheduler. Each booking can yield three appointments: the main one, trimmed by setup
' and teardown minutes, and separate setup and teardown blocks whose IDs start with S or T.
' AppointmentDataBound styles these rows and AppointmentDelete strips the prefix before
' cancelling.
Imports IGWebAppSecure
Imports System.Web
Imports BizCubeMain
Imports Telerik.Web.UI
Partial Public Class FacBookingWeekly_WELDETOR_
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On postback, data reloads here only for a ReloadSchd event target, a pending refresh value
    ''' or a specific facility choice; otherwise the event handlers below call LoadData.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' Print=1 in the query string puts the scheduler's selected date in the title and
            ' changes the scheduler's overflow behaviour for printing.
            If modData.NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = 2
            End If

            ' Fill facility drop-down...
            Dim dtFacilities As DataTable = Nothing
            ' Both the text and the value fields are the facility name, so the cookie and the SQL
            ' filter built in LoadData work with names, not numeric IDs.
            modData.ExecSQLDR("SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility", dtFacilities, 240, False, "")
            rcbFacility.DataTextField = "Facility"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dtFacilities
            rcbFacility.DataBind()
            ' The blank item is added after binding so it sits at index 0; a blank selection makes
            ' LoadData use the cookie alone, and lbClearCookie_Click resets to this item.
            rcbFacility.Items.Insert(0, New RadComboBoxItem("", ""))

            LoadData()
        Else
            If Request.Item("__EventTarget") = "ReloadSchd" Then
                LoadData()
            ElseIf hRefresh.Value <> "" Then
                ' The hidden field is cleared after use so the same refresh does not run again on
                ' the next postback.
                sqlFAMgmtFunctions.RefreshParent(Page, hRefresh.Value)
                hRefresh.Value = ""
                LoadData()
            ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' qs is a SQL condition for the current login. It is pasted into the room query as a join
    ''' filter and into each part of the booking query to work out CanEdit.
    ''' </summary>
    Private Sub LoadData()
        Dim qs As String
        qs = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "AdminTarget")

        ' Build query...
        Dim fltr As String = rcbFacility.SelectedValue
        ' Only bookings overlapping this visible range are fetched, so navigation must call
        ' LoadData again.
        Dim sDateFrom As Date = rsBookings.VisibleRangeStart
        Dim sDateTo As Date = rsBookings.VisibleRangeEnd

        ' Facility Filter handling...
        If fltr <> "All" And fltr <> "" Then
            ' The cookie holds comma-separated facility names. If the selection is already listed,
            ' the jump skips saving. For example, with cookie "Hall,Kitchen", choosing "Kitchen"
            ' changes nothing, while choosing "Chapel" saves "Hall,Kitchen,Chapel".
            Dim filterCookie As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            Dim speard As String() = filterCookie.Split(CChar(","))
            Dim newFilter As String = ""
            For i As Integer = LBound(speard) To UBound(speard)
                If fltr = speard(i) Then
                    fltr = ""
                    GoTo processed
                End If
            Next i
            ' An empty cookie takes the name alone, so the list never starts with a comma.
            If Len(filterCookie) > 0 Then filterCookie = filterCookie & "," & fltr Else filterCookie = fltr
            modSettings.SaveCookieSetting("FilterFacilityID", 0, filterCookie, 100)
processed:
            lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))
            ' The list is split again because filterCookie may now include the new name.
            speard = filterCookie.Split(CChar(","))


            For i As Integer = LBound(speard) To UBound(speard)
                ' Each name goes through SQLQuotes before entering the SQL. The trailing comma is
                ' then cut off, giving an IN list with one quoted value per name.
                newFilter &= modData.SQLQuotes(CStr(speard(i)), modData.DBType.DBStringN) & ","
            Next i
            filterCookie = newFilter.Substring(0, newFilter.Length - 1)
            fltr = "AND Facility IN (" & filterCookie & ")"
            lbClearCookie.Visible = True
        Else
            Dim filterCookie As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            ' With no selection and an empty cookie, no facility filter is applied and the clear
            ' link is hidden.
            If Len(filterCookie) <= 0 Then
                fltr = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                Dim speard As String() = filterCookie.Split(CChar(","))
                Dim newFilter As String = ""
                lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))

                speard = filterCookie.Split(CChar(","))
                For i As Integer = LBound(speard) To UBound(speard)
                    newFilter &= modData.SQLQuotes(CStr(speard(i)), modData.DBType.DBStringN) & ","
                Next i
                filterCookie = newFilter.Substring(0, newFilter.Length - 1)
                fltr = "AND Facility IN (" & filterCookie & ")"
                lbClearCookie.Visible = True
            End If
        End If
        ' Rooms are active facilities with a positive ID whose type matches a lookup key in a
        ' category containing FACTYPE and passes qs, ordered by the lookup's DefaultID, then name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & qs & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"
        ' Three UNION ALL parts share the same overlap test, status list and facility filter. The
        ' main part moves DateFrom forward by SetupTime and DateTo back by TeardownTime when each
        ' is numeric; for example, 09:00–12:00 with setup 30 and teardown 15 shows as 09:30–11:45.
        ' The second part adds a 09:00–09:30 block with ID S plus the booking ID, and the third
        ' adds an 11:45–12:00 block with ID T plus the ID. Each of these appears only when its
        ' minutes are numeric and above zero. Status N is shown as A, and the pending checkbox
        ' adds P and N.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & qs & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
                                             "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, CASE WHEN ApprovalStatus='N' THEN 'A' ELSE ApprovalStatus END AS ApprovalStatus, " & _
                                             "Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
                                             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                             "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                                             "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                             "WHERE FB.DateFrom<=" & modData.SQLQuotes(sDateTo, modData.DBType.DBDate) & " " & _
                                             "AND FB.DateTo>=" & modData.SQLQuotes(sDateFrom, modData.DBType.DBDate) & " " & _
                                             "AND F.FacilityStatus='A' " & _
                                             "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") " & fltr & " " & _
                                             "UNION ALL SELECT CASE WHEN " & qs & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                                             "DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, CASE WHEN ApprovalStatus='N' THEN 'S'+'A' ELSE 'S'+ApprovalStatus END AS ApprovalStatus, " & _
                                             "Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
                                             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                             "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                                             "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                             "WHERE FB.DateFrom<=" & modData.SQLQuotes(sDateTo, modData.DBType.DBDate) & " " & _
                                             "AND FB.DateTo>=" & modData.SQLQuotes(sDateFrom, modData.DBType.DBDate) & " " & _
                                             "AND F.FacilityStatus='A' " & _
                                             "AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 " & _
                                             "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") " & fltr & " " & _
                                             "UNION ALL SELECT CASE WHEN " & qs & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                                             "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, CASE WHEN ApprovalStatus='N' THEN 'T'+'A' ELSE 'T'+ApprovalStatus END AS ApprovalStatus, " & _
                                             "Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
                                             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                             "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                                             "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                             "WHERE FB.DateFrom<=" & modData.SQLQuotes(sDateTo, modData.DBType.DBDate) & " " & _
                                             "AND FB.DateTo>=" & modData.SQLQuotes(sDateFrom, modData.DBType.DBDate) & " " & _
                                             "AND F.FacilityStatus='A' " & _
                                             "AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 " & _
                                             "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") " & fltr
        ' Rebinding makes the scheduler run the new select commands.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub

    ''' <summary>
    ''' Setup and teardown IDs carry a letter prefix, so IsNumeric fails and only main booking rows
    ''' can ever be edited, and only when CanEdit is 1.
    ''' </summary>
    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        'Set appointment status visually and allow edit
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And modData.NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1

        Dim row As DataRowView = CType(e.Appointment.DataItem, DataRowView)

        ' Change the appointment.
        e.Appointment.ToolTip = row("Ministry").ToString() & ", " & row("DisplayName").ToString() & ", " & row("DisplayText").ToString()
        ' Status classes come out like S_A, S_SA or S_TP. The purpose has its spaces removed and
        ' is cut to six characters, so "Youth Group" gives P_YouthG.
        e.Appointment.CssClass = "S_" & row("ApprovalStatus").ToString() & " P_" & Left(Replace(row("Purpose").ToString(), " ", "", , , CompareMethod.Binary), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        'Cancel booking if user has access to cancel bookings
        Dim msg As String = ""

        ' Trimming the S or T prefix means deleting a setup or teardown block cancels its parent
        ' booking with status C; a positive return shows msg in an alert, escaped for JavaScript.
        If sqlFAMgmtFunctions.UserUpdateFacBookStatus(modData.NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", msg) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & EncodeJsString(msg) & "');", True)
        End If

    End Sub
    ''' <summary>
    ''' Ticking or clearing the box changes which approval statuses the booking query includes, so
    ''' the data is rebuilt.
    ''' </summary>
    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    ' Occurs when the user selects an item
    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub

    ' Occurs when the user clicks clear cookie
    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' The cookie is cleared, and the combo is reset to the blank item so LoadData takes its
        ' no-selection branch.
        modSettings.SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Reload data when the view or the visible date range changes
        LoadData()
    End Sub
End Class
