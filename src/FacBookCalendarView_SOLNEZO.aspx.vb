' Shows one day of facility bookings for the current login in a Telerik scheduler, with facilities
' as the resources. Page_Load picks the day from the query string or today, can switch to a print
' layout, and then calls LoadData. LoadData rebuilds the SQL for the facility list and the
' bookings and rebinds the scheduler, and every navigation or filter event ends by calling it
' again. A booking with setup or teardown minutes comes back as up to three appointments, and the
' prefixes S and T on the extra rows' IDs later decide editing and deletion.
Imports System.Web.UI
Imports IGWebAppSecure
Imports BizCubeMain
Imports Telerik.Web.UI
Imports PetersDatePackage


Public Class FacBookCalendarView_SOLNEZO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' The stylesheet links are built from the SkinPath session value and are written only
            ' on the first request.
            LitCss.Text = "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbCrLf & _
                    "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbCrLf & _
                    "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' Set the calendar date
            If IsDate(Request.QueryString("Date")) Then
                ' The string has already passed IsDate, so Now is only a fallback. The scheduler
                ' is moved too, so both controls show the requested day.
                txtDate.SelectedDate = NZDate(Request.QueryString("Date"), Now)
                rsBookings.SelectedDate = txtDate.SelectedDate
            Else
                txtDate.SelectedDate = Today
            End If

            ' Check for a printable view
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                ' Only a valid Date parameter moves the scheduler, so that is the date the print
                ' title shows.
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                divPrintHelp.Visible = True
                divCtrls.Visible = False
                ' In print mode the navigation controls are hidden and the scheduler's overflow is
                ' set to Auto.
                rsBookings.OverflowBehavior = OverflowBehavior.Auto
            Else
                divPrintHelp.Visible = False
                divCtrls.Visible = True
            End If

            LoadData()

        Else ' Postback... check for postback events

            ' A postback whose event target is "ReloadSchd" only rebuilds and rebinds the
            ' schedule.
            If Request("__EventTarget") = "ReloadSchd" Then
                LoadData()

            ElseIf hRefresh.Value <> "" Then
                ' A non-empty hRefresh passes its value to RefreshParent and is then cleared, so a
                ' later postback does not repeat the refresh.
                sqlFAMgmtFunctions.RefreshParent(Me.Page, hRefresh.Value)
                hRefresh.Value = ""
                LoadData()

            End If

        End If

    End Sub

    Private Sub LoadData()

        Dim lsQry As String
        Dim ldDate As Date

        ' lsQry keeps only the AdminTarget recipient condition and later drives CanEdit. In view
        ' "B", lsBKRecipients is widened with the Target condition, so the user sees more bookings
        ' but edit rights stay the same.
        Dim lsBKRecipients As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget")
        lsQry = lsBKRecipients
        If rblCalView.SelectedValue = "B" Then lsBKRecipients &= " OR " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target")

        ' The resource list holds active facilities with a positive ID and a type found in a
        ' FACTYPE lookup category, sorted by the lookup's DefaultID and then by name. The
        ' recipient filter sits in the join condition.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a " & _
                                        "INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey " & _
                                        "AND (" & lsBKRecipients & ") AND a.FacilityStatus = 'A' " & _
                                        "AND a.FacilityID > 0 " & _
                                        "AND b.LookupCat LIKE '%FACTYPE%' " & _
                                        "ORDER BY b.DefaultID, a.Facility"


        ' ldDate is the start of the following day. Each branch keeps bookings with DateTo after
        ' the selected day and DateFrom before ldDate, so any booking that overlaps the day is
        ' included. For example, a booking from 22:00 the day before until 01:00 is included.
        ldDate = Convert.ToDateTime(txtDate.SelectedDate)
        ldDate = ldDate.AddDays(1)

        ' The first branch gives the main appointment, with its start moved forward by SetupTime
        ' minutes and its end moved back by TeardownTime minutes; non-numeric values count as 0.
        ' For a 09:00–12:00 booking with setup 30 and teardown 15, it shows 09:30–11:45. The
        ' second branch adds "S"+ID for 09:00–09:30 and the third adds "T"+ID for 11:45–12:00,
        ' each with a prefixed ApprovalStatus. Style 108 with SUBSTRING(…,0,6) keeps hh:mm.
        ' Pending status 'P' is added only when cbxShowPending is checked.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & lsQry & " OR FB.RequestedBy = " & CStr(GetCurrentLoginID()) & " THEN 1 ELSE 0 END AS CanEdit, " & _
                    "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                    "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
                    "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
                    "ApprovalStatus, Comments, Facility, F.FacilityID, " & _
                    "CASE WHEN LEN(ISNULL(FB.BookingTitle,''))=0 THEN ' ' ELSE FB.BookingTitle END AS [Booking Title], " & _
                    "SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                        "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose" & _
                            " FROM tblFAFacilities F " & _
                    "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & lsBKRecipients & ") " & _
                    "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                    "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                    "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                    "WHERE ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ")" & _
                        " AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
                        " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(ldDate, DBType.DBDate) & _
                        " UNION ALL " & _
                    "SELECT CASE WHEN " & lsQry & " OR FB.RequestedBy = " & CStr(GetCurrentLoginID()) & " THEN 1 ELSE 0 END AS CanEdit, " & _
                            "'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " & _
                                "'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, " & _
                                "'' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                                "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),DateFrom ,108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                                "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose" & _
                            " FROM tblFAFacilities F " & _
                    "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & lsBKRecipients & ") " & _
                    "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                    "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                    "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                    "WHERE CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 " & _
                        "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ")" & _
                        " AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
                        " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(ldDate, DBType.DBDate) & _
                        " UNION ALL " & _
                    "SELECT CASE WHEN " & lsQry & " OR FB.RequestedBy = " & CStr(GetCurrentLoginID()) & " THEN 1 ELSE 0 END AS CanEdit, " & _
                            "'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, " & _
                                "'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, " & _
                                "'' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                                "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DateTo),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                                "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, (CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, FB.Purpose AS Purpose" & _
                              " FROM tblFAFacilities F " & _
                    "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & lsBKRecipients & ") " & _
                    "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                    "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                    "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                    "WHERE CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 " & _
                        "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ")" & _
                        " AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
                        " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(ldDate, DBType.DBDate)

        ' Rebinding makes the scheduler read both data sources again with the new commands.
        rsBookings.Rebind()

    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick

        'Not in use - client side handling

    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound

        With e.Appointment
            ' The S and T rows have non-numeric IDs, so only main booking rows can be edited, and
            ' only when CanEdit is 1. CanEdit is 1 for admin targets or when the current user is
            ' the requester.
            .AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        End With

        Dim ldr As DataRowView = CType(e.Appointment.DataItem, DataRowView)
        ' The tooltip shows the requester, the facility and the time range with the title.
        e.Appointment.ToolTip = ldr("DisplayName").ToString & " , " & _
                                ldr("Facility").ToString & " , " & _
                                ldr("FacTime").ToString
        ' The CSS classes combine the status and the first six non-space characters of Purpose. An
        ' approved setup row for "Staff Meeting" gets "S_SA P_StaffM".
        e.Appointment.CssClass = "S_" & ldr("ApprovalStatus").ToString & " " & "P_" & Microsoft.VisualBasic.Left(Replace(ldr("Purpose").ToString, " ", ""), 6)

    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete

        ' Removing a leading S or T means deleting a setup or teardown row sets the underlying
        ' booking to status "C". If the update fails, its message is shown in a JavaScript alert.
        Dim lsMsg As String = ""

        ' Attempt to set the status to cancelled
        If Not sqlFAMgmtFunctions.UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", lsMsg) Then
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "DelErr", "alert('" & EncodeJsString(lsMsg) & "');", True)
        End If

    End Sub

    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.SelectedDateChanged

        ' If the picker was cleared, it falls back to the scheduler's current day, so LoadData
        ' always has a date.
        If Not txtDate.SelectedDate.HasValue Then txtDate.SelectedDate = rsBookings.SelectedDate
        rsBookings.SelectedDate = txtDate.SelectedDate
        LoadData()

    End Sub

    Private Sub rblCalView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblCalView.SelectedIndexChanged

        ' The view choice changes the recipient filter inside the SQL, so the schedule must be
        ' rebuilt.
        LoadData()

    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged

        ' The pending checkbox adds or removes status 'P' from all three query branches.
        LoadData()

    End Sub

    Private Sub rsBookings_AppointmentUpdate(sender As Object, e As AppointmentUpdateEventArgs) Handles rsBookings.AppointmentUpdate

        ' The scheduler's own update, such as a drag or resize, is cancelled. Instead the booking
        ' request form opens in a popup for that ID, and the reload puts the appointment back at
        ' its stored times.
        e.Cancel = True
        ClientScript.RegisterStartupScript(Me.Page.GetType(), "BRF", _
                                           IGWebAppSecure.Main.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & e.Appointment.ID, "Edit" & CStr(e.Appointment.ID), 800, 630, True, True, False, True), True)

        LoadData()

    End Sub


    Protected Sub lbnPrev_Click(sender As Object, e As EventArgs) Handles lbnPrev.Click

        Dim ldDate As Date

        ' Moving back one day updates the scheduler and the picker together, so the title, the
        ' query window and the display stay in step.
        ldDate = CDate(txtDate.SelectedDate)
        ldDate = ldDate.AddDays(-1)

        rsBookings.SelectedDate = ldDate
        txtDate.SelectedDate = ldDate
        LoadData()

    End Sub

    Protected Sub lbnNext_Click(sender As Object, e As EventArgs) Handles lbnNext.Click

        Dim ldDate As Date

        ' This works like lbnPrev_Click but moves forward one day.
        ldDate = CDate(txtDate.SelectedDate)
        ldDate = ldDate.AddDays(1)

        rsBookings.SelectedDate = ldDate
        txtDate.SelectedDate = ldDate
        LoadData()

    End Sub

    Protected Sub lbnToday_Click(sender As Object, e As EventArgs) Handles lbnToday.Click

        ' Both controls go back to today before the data is reloaded.
        rsBookings.SelectedDate = Today
        txtDate.SelectedDate = Today
        LoadData()

    End Sub

End Class
