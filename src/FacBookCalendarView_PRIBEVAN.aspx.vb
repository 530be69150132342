' Shows one day of facility bookings in a Telerik scheduler, with active facilities as rows and
' approved bookings as appointments. Page_Load picks the date and the print or screen layout from
' the query string, then LoadData puts SQL into the two data sources and rebinds. Every date, view
' and filter control changes state and then calls LoadData again, so the SQL always reflects the
' current controls. Edits are cancelled in place and opened in a popup form. Deleting an
' appointment sets the booking's status to "C".
Imports Telerik.Web.UI
Imports BizCubeMain
Imports IGWebAppSecure.Main

Public Class FacBookCalendarView_PRIBEVAN
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Built only on the first request from the session skin path; postbacks do not rebuild
            ' these stylesheet links.
            LitCss.Text = "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
                    vbTab & vbTab & "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
                    vbTab & vbTab & "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"


            ' A parseable Date sets both the picker and the scheduler. Otherwise only the picker
            ' gets Today, and the scheduler keeps its own date.
            If IsDate(Request.QueryString("Date")) Then
                txtDate.SelectedDate = NZDate(Request.QueryString("Date"), Now)
                rsBookings.SelectedDate = txtDate.SelectedDate
            Else
                txtDate.SelectedDate = Today
            End If

            ' Print=1 hides the controls and expands overflowing appointments so the whole day
            ' prints. The title reads the scheduler's date, which only matches the picker when a
            ' valid Date was also given.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                divPrintHelp.Visible = True
                divCtrls.Visible = False
                rsBookings.OverflowBehavior = OverflowBehavior.Expand
            Else
                divPrintHelp.Visible = False
                divCtrls.Visible = True
            End If

            LoadData()
        Else
            ' "ReloadSchd" is a postback target raised from client script. A non-empty hRefresh is
            ' passed to RefreshParent once, then cleared so later postbacks do not repeat it.
            If Request("__EventTarget") = "ReloadSchd" Then
                LoadData()
            ElseIf hRefresh.Value <> "" Then
                RefreshParent(Me.Page, hRefresh.Value)
                hRefresh.Value = ""

                LoadData()
            End If
        End If

    End Sub

    Private Sub LoadData()
        Dim strFacQry As String, strCanEditQry As String, dtDateTo As Date

        ' strCanEditQry keeps only the AdminTarget condition. View "B" widens which facilities are
        ' visible with Target, but not who may edit.
        strFacQry = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget")
        strCanEditQry = strFacQry
        If rblCalView.SelectedValue = "B" Then
            strFacQry = strFacQry & " OR " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target")
        End If

        ' Facility rows: active facilities with a positive ID whose type matches a FACTYPE lookup,
        ' ordered by the lookup's DefaultID, then by name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & strFacQry & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"

        ' The day window is [selected date, next midnight). A booking is kept when DateTo > start
        ' and DateFrom < end, so 22:00 on the previous day to 02:00 on this day is shown.
        dtDateTo = Convert.ToDateTime(txtDate.SelectedDate)
        dtDateTo = dtDateTo.AddDays(1)
        ' Three UNION ALL parts. The main block moves DateFrom forward by SetupTime and DateTo
        ' back by TeardownTime, in minutes. For example, 09:00–12:00 with setup 30 and teardown 15
        ' shows as 09:30–11:45. The 'S' part shows 09:00–09:30 and the 'T' part shows 11:45–12:00;
        ' each is emitted only when its time is above 0. Both prefixes are added to the ID and to
        ' the status. The day filter uses the unshifted times. Pending ('P') bookings are added
        ' only when cbxShowPending is checked. FacTime takes the first five characters of style
        ' 108 (hh:mi). Refreshment is 'Food' when RequestComments contains "(RF:".
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & strCanEditQry & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, ApprovalStatus, Comments, Facility, F.FacilityID, CASE WHEN LEN(ISNULL(FB.BookingTitle,''))=0 THEN ' ' ELSE FB.BookingTitle END AS [Booking Title], SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, RequestComments, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F " &
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strFacQry & ") " &
            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " &
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " &
            "WHERE ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(dtDateTo, DBType.DBDate) & " " &
            "UNION ALL " &
            "SELECT CASE WHEN " & strCanEditQry & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, 'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,(CAST(SUBSTRING (CONVERT(NVARCHAR(30),DateFrom ,108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, RequestComments, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F " &
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strFacQry & ") " &
            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " &
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " &
            "WHERE CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND F.FacilityStatus='A' AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & " AND DateFrom < " & SQLQuotes(dtDateTo, DBType.DBDate) & " " &
            "UNION ALL " &
            "SELECT CASE WHEN " & strCanEditQry & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DateTo),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, FB.BookingTitle + N' ' + ISNULL(P.DisplayName,N'?') + N' ' + ISNULL(R.Mobile,N'') + N' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, RequestComments, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose, ISNULL(R.Email1,'') AS Email FROM tblFAFacilities F " &
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & strFacQry & ") " &
            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " &
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " &
            "WHERE CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND F.FacilityStatus='A' AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & " AND DateFrom < " & SQLQuotes(dtDateTo, DBType.DBDate)
        ' Rebind makes the scheduler query both data sources again with the new commands.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(ByVal sender As Object, ByVal e As SchedulerEventArgs) Handles rsBookings.AppointmentClick
        '' Must be blank to prevent control crash
    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        ' Only main blocks have purely numeric IDs, so setup and teardown blocks ('S'/'T' prefix)
        ' are never editable. Main blocks are editable only when CanEdit = 1.
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1

        Dim drv As DataRowView = e.Appointment.DataItem
        e.Appointment.ToolTip = drv("DisplayName").ToString() & ", " & drv("Email").ToString() & ", " & drv("Facility").ToString() & ", " & drv("FacTime").ToString() & ", " & drv("RequestComments").ToString()
        ' Yields classes such as "S_A P_StaffM" for status A with purpose "Staff Meeting", or
        ' "S_SA …" for a setup block. Only the first six characters of the space-stripped purpose
        ' are used.
        e.Appointment.CssClass = "S_" & drv("ApprovalStatus").ToString() & " P_" & Left(Replace(drv("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim strError As String = ""

        ' Removing the S/T prefix means deleting a setup or teardown block cancels the whole
        ' underlying booking. A non-numeric remainder gives ID 0. The alert with strError is
        ' registered when the call returns True.
        If UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", strError) Then
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "DelErr", "alert('" & EncodeJsString(strError) & "');", True)
        End If
    End Sub

    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.SelectedDateChanged
        ' A cleared picker falls back to the scheduler's date, so LoadData always has a day to
        ' query.
        If Not txtDate.SelectedDate.HasValue Then txtDate.SelectedDate = rsBookings.SelectedDate
        rsBookings.SelectedDate = txtDate.SelectedDate
        LoadData()
    End Sub

    ''' <summary>
    ''' The view choice changes which facilities and bookings the SQL selects, so the data is
    ''' rebuilt.
    ''' </summary>
    Private Sub rblCalView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblCalView.SelectedIndexChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' Switches whether pending bookings are included in all three UNION parts.
    ''' </summary>
    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Private Sub rsBookings_AppointmentUpdate(sender As Object, e As AppointmentUpdateEventArgs) Handles rsBookings.AppointmentUpdate
        ' Inline moves and resizes are discarded. The booking form opens in a popup for that ID
        ' instead, and the reload puts the appointment back at its stored times.
        e.Cancel = True

        ClientScript.RegisterStartupScript(Me.Page.GetType(), "BRF",
                                        IGWebAppSecure.Main.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & e.Appointment.ID, "Edit" & e.Appointment.ID, 800, 630, True, True, False, True),
                                        True)

        LoadData()
    End Sub

    Protected Sub lbnPrev_Click(sender As Object, e As EventArgs) Handles lbnPrev.Click
        Dim dtNewDate As Date

        ' CDate converts the picker's nullable date. A cleared picker is not restored here, unlike
        ' in txtDate_TextChanged.
        dtNewDate = CDate(txtDate.SelectedDate)
        dtNewDate = dtNewDate.AddDays(-1)

        ' The scheduler and the picker are both set so the grid, the picker and LoadData's day
        ' window agree.
        rsBookings.SelectedDate = dtNewDate
        txtDate.SelectedDate = dtNewDate

        LoadData()
    End Sub

    Protected Sub lbnNext_Click(sender As Object, e As EventArgs) Handles lbnNext.Click
        Dim dtNewDate As Date

        ' Same as lbnPrev_Click, but one day forward.
        dtNewDate = CDate(txtDate.SelectedDate)
        dtNewDate = dtNewDate.AddDays(1)

        rsBookings.SelectedDate = dtNewDate
        txtDate.SelectedDate = dtNewDate

        LoadData()
    End Sub

    Protected Sub lbnToday_Click(sender As Object, e As EventArgs) Handles lbnToday.Click
        ' Jumps both the scheduler and the picker to the current day before reloading.
        rsBookings.SelectedDate = Today
        txtDate.SelectedDate = Today()

        LoadData()
    End Sub
End Class
