' Shows a one-day facility booking schedule in a scheduler control, with one row per room the
' current login may see. On first load it applies skin stylesheets, takes the date from the query
' string and sets print or normal layout. Every path that needs fresh data goes through LoadData:
' first load, a "ReloadSchd" postback, a hRefresh signal, date navigation and filter changes.
' LoadData rebuilds the SQL for both data sources and rebinds. Each booking can appear as up to
' three appointments (main, setup "S", teardown "T"), and the data-bound, delete and update
' handlers depend on those ID prefixes.
Imports Telerik.Web.UI
Imports BizCubeMain.modPageHelper
Imports System.ComponentModel
Imports System.Web
Imports PetersDatePackage.modDates

Public Class FacBookCalendarView_WELDETOR_
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' The skin folder comes from the session, so each stylesheet link points at the
            ' current user's skin.
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine & vbTab & vbTab & _
                            "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine & vbTab & vbTab & _
                            "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' A valid Date in the query string moves both the picker and the scheduler. Otherwise
            ' only the picker is set to Today and the scheduler keeps its own date.
            If IsDate(Request.QueryString("Date")) Then
                txtDate.SelectedDate = NZDate(Request.QueryString("Date"), Now)
                rsBookings.SelectedDate = CType(txtDate.SelectedDate, Date)
            Else
                txtDate.SelectedDate = Today
            End If

            ' Print mode titles the page with the scheduler's date, hides the controls and expands
            ' the scheduler so every booking row is laid out.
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
        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            sqlFAMgmtFunctions.RefreshParent(Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        End If
    End Sub

    Private Sub LoadData()

        Dim sAdminTarget As String, dTempDateTo As Date

        ' sIsOwner starts as a SQL predicate matching rows whose AdminTarget covers the current
        ' login. sAdminTarget keeps that admin-only form for the CanEdit column even after
        ' sIsOwner is widened.
        Dim sIsOwner As String = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "AdminTarget")
        sAdminTarget = sIsOwner

        ' View "B" adds an OR on the Target column, so rooms and bookings the login is targeted by
        ' also appear. The parentheses around sIsOwner in the SQL keep this OR from escaping the
        ' other join conditions.
        If rblCalView.SelectedValue = "B" Then sIsOwner &= " OR " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "Target")

        ' Room rows are active facilities with an ID above zero whose type is a lookup key in a
        ' FACTYPE category, sorted by name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey " & _
                                       "AND (" & sIsOwner & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY a.Facility"


        ' The day window is [selected date, selected date + 1 day). A booking is included when its
        ' raw DateTo is after the start and its raw DateFrom is before the end, so any overlap
        ' counts. For 10 Mar at midnight, a booking from 9 Mar 22:00 to 10 Mar 01:00 is kept.
        dTempDateTo = Convert.ToDateTime(txtDate.SelectedDate)

        dTempDateTo = dTempDateTo.AddDays(1)

        ' Three UNION ALL parts share the same columns, joins and filters. The main part shifts
        ' the start later by SetupTime minutes and the end earlier by TeardownTime minutes,
        ' treating non-numeric values as 0. The "S" part spans the original start plus setup, and
        ' the "T" part spans teardown up to the original end; each appears only when its minutes
        ' are above 0. Example: 09:00–12:00 with setup 30 and teardown 15 gives main 09:30–11:45,
        ' S123 09:00–09:30 and T123 11:45–12:00. Status N displays as A, with the S/T prefix on
        ' setup and teardown rows. Pending adds P and N.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & sAdminTarget & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
                                            "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                                            "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
                                            "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
                                            "CASE WHEN ApprovalStatus='N' THEN 'A' ELSE ApprovalStatus END AS ApprovalStatus, " & _
                                            "Comments, Facility, F.FacilityID, CASE WHEN LEN(ISNULL(FB.BookingTitle,''))=0 THEN ' ' ELSE FB.BookingTitle END AS [Booking Title], SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                                            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + " & _
                                            "CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                                            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " & _
                                            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
                                            "FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                            "FROM tblFAFacilities F " & _
                                            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sIsOwner & ") " & _
                                            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                            "WHERE ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, modData.DBType.DBDate) & " AND F.FacilityStatus='A' " & _
                                             "AND DateFrom < " & SQLQuotes(dTempDateTo, modData.DBType.DBDate) & " " & _
                                             "UNION ALL " & _
                                             "SELECT CASE WHEN " & sAdminTarget & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
                                             "'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                                             "DateFrom, " & _
                                             "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " & _
                                            "CASE WHEN ApprovalStatus='N' THEN 'S'+'A' ELSE 'S'+ApprovalStatus END AS ApprovalStatus, " & _
                                            "Comments, Facility, F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                                            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),DateFrom ,108),0,6) AS NVARCHAR)+' - ' + " & _
                                            "CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                                            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " & _
                                            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
                                            "FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                            "FROM tblFAFacilities F " & _
                                            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sIsOwner & ") " & _
                                            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                            "WHERE CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, modData.DBType.DBDate) & " AND F.FacilityStatus='A' " & _
                                                "AND DateFrom < " & SQLQuotes(dTempDateTo, modData.DBType.DBDate) & " " & _
                                             "UNION ALL " & _
                                            "SELECT CASE WHEN " & sAdminTarget & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
                                            "'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
                                            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, " & _
                                            "DateTo, " & _
                                              "CASE WHEN ApprovalStatus='N' THEN 'T'+'A' ELSE 'T'+ApprovalStatus END AS ApprovalStatus, " & _
                                            "Comments, Facility, F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
                                                 "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo)),108),0,6) AS NVARCHAR)+' - ' + " & _
                                            "CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DateTo),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
                                            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') + ' (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' )' AS FacDisplay, " & _
                                            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
                                            "FB.Purpose AS Purpose, ISNULL(FB.CustomData1,'') AS Ministry " & _
                                            "FROM tblFAFacilities F " & _
                                            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sIsOwner & ") " & _
                                            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                                            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                                            "WHERE CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, modData.DBType.DBDate) & " AND F.FacilityStatus='A' " & _
                                                "AND DateFrom < " & SQLQuotes(dTempDateTo, modData.DBType.DBDate)


        ' Rebind makes the scheduler query again with the commands just set. Without it,
        ' navigation would keep showing the previous day's rows.
        rsBookings.Rebind()

    End Sub

    Private Sub rsBookings_AppointmentClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub


    Private Sub rsBookings_AppointmentDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound

        Dim oItem As System.Data.DataRowView

        ' Only main appointments are editable, because their IDs are numeric, unlike S/T rows. The
        ' row's CanEdit must also be 1, meaning the login is an admin target or the requester.
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        oItem = ( _
          CType(e.Appointment.DataItem, System.Data.DataRowView))
        ' The tooltip joins ministry, requester name, facility and the "hh:mm - hh:mm title" text.
        e.Appointment.ToolTip = oItem("Ministry").ToString & ", " & _
                                oItem("DisplayName").ToString & " , " & _
                                oItem("Facility").ToString & " , " & _
                                oItem("FacTime").ToString
        ' Two classes drive styling: status, such as S_A, S_SP or S_TA, and purpose with spaces
        ' removed and cut to 6 characters. "Youth Meeting" gives P_YouthM.
        e.Appointment.CssClass = "S_" & oItem("ApprovalStatus").ToString & " P_" & Left(Replace(oItem("Purpose").ToString, " ", ""), 6)

    End Sub

    Private Sub rsBookings_AppointmentDelete(ByVal sender As Object, ByVal e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete

        Dim fDBErrMsg As String = ""

        ' Leading S and T characters are trimmed, so deleting a setup or teardown block acts on
        ' the underlying booking ("S123" becomes 123). The booking's status is set to "C", and any
        ' result above 0 shows the returned message in a JavaScript-encoded alert.
        If sqlFAMgmtFunctions.UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", fDBErrMsg) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "DelErr", "alert('" & BizCubeMain.modPageHelper.EncodeJsString(fDBErrMsg) & "');", True)
        End If


    End Sub


    Private Sub txtDate_TextChanged(sender As Object, e As System.EventArgs) Handles txtDate.SelectedDateChanged

        ' A cleared picker is restored from the scheduler's date before the two are synced, so the
        ' query always has a date.
        If Not txtDate.SelectedDate.HasValue Then txtDate.SelectedDate = rsBookings.SelectedDate
        rsBookings.SelectedDate = CType(txtDate.SelectedDate, Date)

        LoadData()
    End Sub

    Private Sub rblCalView_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles rblCalView.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Private Sub rsBookings_AppointmentUpdate(ByVal sender As Object, ByVal e As Telerik.Web.UI.AppointmentUpdateEventArgs) Handles rsBookings.AppointmentUpdate
        ' The scheduler's own update is cancelled, so drags and inline edits are not applied
        ' directly. Instead the booking form opens in a popup keyed by the appointment ID.
        ' LoadData then redraws the stored times over the change the client made.
        e.Cancel = True
        ClientScript.RegisterStartupScript(Page.GetType(), "BRF", _
            IGWebAppSecure.Main.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & e.Appointment.ID, _
                        "Edit" & e.Appointment.ID, 800, 630, True, True, False, True), True)
        LoadData()

    End Sub

    Protected Sub lbnPrev_Click(sender As Object, e As EventArgs) Handles lbnPrev.Click
        ' Steps back one day from the picker's date and keeps picker and scheduler in step before
        ' reloading.
        Dim dTmpDate As Date = Convert.ToDateTime(txtDate.SelectedDate)
        dTmpDate = dTmpDate.AddDays(-1)
        rsBookings.SelectedDate = dTmpDate
        txtDate.SelectedDate = dTmpDate
        LoadData()
    End Sub

    Protected Sub lbnNext_Click(sender As Object, e As EventArgs) Handles lbnNext.Click
        ' Steps forward one day from the picker's date, the mirror of the previous handler.
        Dim dTmpDate As Date = Convert.ToDateTime(txtDate.SelectedDate)
        dTmpDate = dTmpDate.AddDays(1)
        rsBookings.SelectedDate = dTmpDate
        txtDate.SelectedDate = dTmpDate
        LoadData()
    End Sub

    Protected Sub lbnToday_Click(sender As Object, e As EventArgs) Handles lbnToday.Click
        ' Resets both controls to the current date so the title, query window and scheduler agree.
        rsBookings.SelectedDate = Today
        txtDate.SelectedDate = Today
        LoadData()
    End Sub

End Class
