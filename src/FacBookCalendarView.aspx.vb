Imports System.Web.UI
Imports Telerik.Web.UI
Imports BizCubeMain

''' <summary>
''' Day-view calendar page for facility bookings. Every data change goes through LoadData, which
''' rebuilds the scheduler's SQL from the selected date, the view choice and the pending checkbox,
''' then rebinds. Scheduler events are mapped back to booking records by stripping the S/T segment
''' prefixes from appointment IDs.
''' </summary>
Public Class FacBookCalendarView
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(sender As Object, _
 e As System.EventArgs) _
 Handles Me.Load

        ' On first load only, the page sets up styles, date and print mode. Postbacks instead
        ' reload when triggered by a client-side postback to "ReloadSchd" or by a non-empty
        ' hRefresh value.
        If Not (IsPostBack) Then
            ' The stylesheet links are built from the session's SkinPath, so each user's skin
            ' folder supplies the three CSS files.
            LitCss.Text = _
             "<LINK href=" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/BizCube.css" & _
             " type=text/css" & _
             " rel=stylesheet>" & vbCrLf & _
             vbTab & vbTab & _
             "<LINK href=" & System.Web.HttpContext.Current.Session("SkinPath") _
             & "/css/FA/FAMgmt.css" & _
             " type=text/css" & _
             " rel=stylesheet>" & vbCrLf & _
             vbTab & vbTab & _
             "<LINK href=" & System.Web.HttpContext.Current.Session("SkinPath") _
             & "/css/PDate.css" & _
             " type=text/css" & _
             " rel=stylesheet>"
            ' The scheduler's date is set only when the query string holds a valid date. Otherwise
            ' only the picker is set to today, and the scheduler keeps its own date.
            If IsDate(Request.QueryString("Date")) Then
                txtDate.SelectedDate = NZDate(Request.QueryString("Date"), Now())
                rsBookings.SelectedDate = txtDate.SelectedDate
            Else
                txtDate.SelectedDate = Today
            End If
            ' Print=1 turns the page into a print view. It hides the navigation controls, titles
            ' the page with the scheduler's date (for example "Schedule for: 5 Mar 2024"), and
            ' sets the scheduler's OverflowBehavior to Auto.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                divPrintHelp.Visible = True
                divCtrls.Visible = False
                rsBookings.OverflowBehavior = OverflowBehavior.Auto
            Else
                divPrintHelp.Visible = False
                divCtrls.Visible = True
            End If
            LoadData()
        ElseIf (Request("__EventTarget") = "ReloadSchd") Then
            LoadData()
        ElseIf (Not hRefresh.Value = "") Then
            sqlFAMgmtFunctions.RefreshParent(Me.Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        End If

    End Sub

    Private Sub LoadData()

        ' strCondn2 keeps only the AdminTarget condition and decides CanEdit. strCondn filters
        ' which facilities and bookings appear, and view "B" widens it with the Target condition.
        Dim strCondn As String = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "AdminTarget")
        Dim strCondn2 As String = strCondn
        If rblCalView.SelectedValue = "B" Then 'Facilities and Bookings
            strCondn = strCondn & " OR " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "Target")
        End If
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & strCondn _
            & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' " _
            & " ORDER BY b.DefaultID, a.Facility"

        ' Bookings are selected when they overlap the day: DateTo after the selected day and
        ' DateFrom before the next day. For 5 Mar, a booking from 4 Mar 22:00 to 5 Mar 01:00 is
        ' included.
        Dim dteDateTo As DateTime = Convert.ToDateTime(txtDate.SelectedDate)
        dteDateTo = dteDateTo.AddDays(1)
        ' Three UNION ALL parts each yield rows with the same columns. The main part shrinks a
        ' booking by its setup and teardown minutes, and the other two return those setup and
        ' teardown periods as separate appointments. Example: 09:00–11:00 with SetupTime 30 and
        ' TeardownTime 15 gives 09:30–10:45 (ID 123), S123 for 09:00–09:30 and T123 for
        ' 10:45–11:00. Non-numeric setup or teardown times count as zero in the main part and in
        ' the S and T filters. A blank title becomes a space. CanEdit is 1 for admin targets or
        ' the requester. Style 108 time trimmed to five characters gives FacTime such as "09:30 -
        ' 10:45 Title". Only roles with an empty Organisation supply mobile and email. Status 'P'
        ' rows are added only when cbxShowPending is checked.
        FABookingsDataSource.SelectCommand = _
       "SELECT CASE WHEN " & strCondn2 & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " _
        & "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " _
       & "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " _
                & "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " _
                & "ApprovalStatus, Comments, " _
        & "Facility, " _
        & "F.FacilityID, CASE WHEN LEN(ISNULL(FB.BookingTitle,''))=0 THEN ' ' ELSE FB.BookingTitle END AS [Booking Title], " _
        & "SetupTime AS SU, TeardownTime AS TD, " _
        & "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," _
        & "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " _
        & "FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " _
        & "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, " _
        & "ISNULL(R.Email1,'') AS Email " _
        & "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strCondn & ") " _
        & "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " _
        & "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " _
        & "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " _
        & "WHERE ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) _
        & " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(dteDateTo, DBType.DBDate) _
        & " UNION ALL " _
        & "SELECT CASE WHEN " & strCondn2 & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " _
        & "'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " _
        & "DateFrom, " _
                & "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " _
        & "'S'+ApprovalStatus AS ApprovalStatus, Comments, " _
        & "Facility, " _
        & "F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, " _
        & "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," _
        & "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),DateFrom ,108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " _
        & "FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " _
        & "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, " _
        & "ISNULL(R.Email1,'') AS Email " _
        & "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strCondn & ") " _
        & "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " _
        & "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " _
        & "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " _
        & "WHERE CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND " _
        & "ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND F.FacilityStatus='A' AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) _
        & " AND DateFrom < " & SQLQuotes(dteDateTo, DBType.DBDate) _
        & " UNION ALL " _
        & "SELECT CASE WHEN " & strCondn2 & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " _
        & "'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " _
        & "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, " _
        & "DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, " _
        & "Facility, " _
        & "F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, " _
        & "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," _
        & "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DateTo),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " _
        & "FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " _
        & "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, " _
        & "ISNULL(R.Email1,'') AS Email " _
        & "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strCondn & ") " _
        & "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " _
        & "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " _
        & "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " _
        & "WHERE CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND " _
        & "ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND F.FacilityStatus='A' AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) _
        & " AND DateFrom < " & SQLQuotes(dteDateTo, DBType.DBDate)
        ' Rebind makes the scheduler re-run the new SelectCommand.
        rsBookings.Rebind()

    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick


    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound

        With e.Appointment
            ' Only main booking rows, whose IDs are numeric, can be edited. Setup and teardown
            ' segments carry S/T-prefixed IDs and stay read-only even when CanEdit is 1.
            .AllowEdit = (IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1)
        End With
        Dim drwAppointment As DataRowView = CType(e.Appointment.DataItem, DataRowView)
        e.Appointment.ToolTip = _
        drwAppointment("DisplayName").ToString & " , " & _
        drwAppointment("Email").ToString & " , " & _
        drwAppointment("Facility").ToString & " , " & _
        drwAppointment("FacTime").ToString
        ' The CSS class combines status and purpose. Status gives, for example, S_A, S_SA or S_TP.
        ' Purpose has spaces removed and keeps its first six characters, so "Staff Meeting"
        ' becomes P_StaffM.
        e.Appointment.CssClass = "S_" & drwAppointment("ApprovalStatus").ToString & " P_" & Left(Replace(drwAppointment("Purpose").ToString, " ", ""), 6)

    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete

        Dim strMsg As String = ""
        ' Leading S and T characters are trimmed from the ID, so deleting a setup or teardown
        ' segment sets status "C" on the underlying booking. A result above zero shows strMsg in
        ' an alert, escaped by EncodeJsString for the JavaScript string literal.
        If sqlFAMgmtFunctions.UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", strMsg) > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "DelErr", "alert('" & modPageHelper.EncodeJsString(strMsg) & "');", True)
        End If

    End Sub


    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.SelectedDateChanged

        ' If the picker is cleared, it falls back to the scheduler's current date, so LoadData
        ' still has a date to query.
        If Not txtDate.SelectedDate.HasValue Then txtDate.SelectedDate = rsBookings.SelectedDate
        rsBookings.SelectedDate = txtDate.SelectedDate
        LoadData()

    End Sub

    Private Sub rblCalView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblCalView.SelectedIndexChanged

        LoadData()

    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged

        LoadData()

    End Sub

    Private Sub rsBookings_AppointmentUpdate(sender As Object, e As AppointmentUpdateEventArgs) Handles rsBookings.AppointmentUpdate

        ' The scheduler's own move or resize is cancelled, and the booking form opens in an
        ' 800x630 popup for that ID instead. The reload puts the appointment back in its stored
        ' position.
        e.Cancel = True
        ClientScript.RegisterStartupScript(Me.Page.GetType, "BRF", _
        IGWebAppSecure.Main.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & e.Appointment.ID, "Edit" & e.Appointment.ID, 800, 630, True, True, False, True), True)
        LoadData()


    End Sub

    Protected Sub lbnPrev_Click(sender As Object, e As EventArgs) Handles lbnPrev.Click

        ' The picker and scheduler are shifted together by one day so both show the same date
        ' before reloading.
        Dim dte As DateTime = CDate(txtDate.SelectedDate)
        dte = dte.AddDays(-1)
        rsBookings.SelectedDate = dte
        txtDate.SelectedDate = dte
        LoadData()

    End Sub
    Protected Sub lbnNext_Click(sender As Object, e As EventArgs) Handles lbnNext.Click

        ' This mirrors lbnPrev_Click, moving one day forward.
        Dim dte As DateTime = CDate(txtDate.SelectedDate)
        dte = dte.AddDays(1)
        rsBookings.SelectedDate = dte
        txtDate.SelectedDate = dte
        LoadData()

    End Sub
    Protected Sub lbnToday_Click(sender As Object, e As EventArgs) Handles lbnToday.Click

        ' Both controls are reset to the current date before reloading.
        rsBookings.SelectedDate = Today()
        txtDate.SelectedDate = Today()
        LoadData()

    End Sub

End Class
