' Shows a scheduler of facility bookings for the dates currently in view, filtered by a list of
' facilities kept in a cookie and by whether pending bookings are included. Page_Load fills the
' facility combo on the first request, and it and every filter, navigation and clear handler then
' call LoadData, which rebuilds the SQL of both data sources and rebinds the scheduler. LoadData
' returns each booking plus separate setup and teardown blocks whose IDs carry an "S" or "T"
' prefix. The data-bound handler uses that prefix to block editing, and the delete handler strips
' it to cancel the underlying booking.
Imports PetersDatePackage
Imports Telerik.Web.UI
Imports BizCubeMain.modPageHelper
Imports IGWebAppSecure.Main
Public Class FacBookingWeekly_SOLNEZO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Both stylesheet links are built from the SkinPath session value.
            LitCss.Text = "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & _
                vbTab & vbTab & "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' A Print=1 query string turns the page into a printable view: the title shows the
            ' scheduler's selected date as day, short month and four-digit year.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = OverflowBehavior.Auto
            End If

            ' Only active ('A') facilities are listed. The item value is the facility name rather
            ' than its ID, so the cookie list and LoadData's IN filter both work with names
            ' matched against the Facility column.
            Dim sSQl As String = "SELECT Facility,Facility + ' (' + Details + ')' AS FacDetails FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility"
            Dim oRs As DataTable = Nothing
            ExecSQLDR(sSQl, oRs, 240, False, "")
            rcbFacility.DataTextField = "FacDetails"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = oRs
            rcbFacility.DataBind()
            ' The blank item at index 0 means "nothing newly picked". LoadData treats "" the same
            ' as "All", and lbClearCookie_Click resets the combo to this item.
            rcbFacility.Items.Insert(0, New RadComboBoxItem("", ""))
            LoadData()
        ElseIf Request.Item("__EventTarget") = "ReloadSchd" Then
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            ' The value is cleared after RefreshParent uses it, so the next postback does not
            ' repeat the refresh.
            Call sqlFAMgmtFunctions.RefreshParent(Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        ElseIf Not rcbFacility.SelectedValue = "All" And Not rcbFacility.SelectedValue = "" Then 'need to refresh data when returning from FacBookingDetail page
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' The result is used as a SQL condition for the current login. It limits the rooms list,
        ' and, as sCol, it both filters bookings and decides CanEdit.
        Dim sCanEditSQL As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget")
        Dim sCol As String = sCanEditSQL
        Dim sFac As String = rcbFacility.SelectedValue
        ' A real facility was picked, so it is added to the saved cookie list unless it is already
        ' there.
        If Not sFac = "All" And Not sFac = "" Then
            Dim sCookieList As String
            Dim aFacilityIDs As String()
            sCookieList = GetCookieSetting("FilterFacilityID", 0, "")
            aFacilityIDs = sCookieList.Split(",")
            Dim sNewList As String = ""
            ' Finding the facility blanks sFac, which skips the save. Example: with cookie
            ' "Hall,Gym", picking "Gym" leaves the cookie unchanged, while picking "Pool" saves
            ' "Hall,Gym,Pool".
            For nInd As Integer = LBound(aFacilityIDs) To UBound(aFacilityIDs)
                If sFac = aFacilityIDs(nInd) Then
                    sFac = ""
                    Exit For
                End If
            Next
            If sFac <> "" Then
                If Len(sCookieList) > 0 Then
                    sCookieList = sCookieList & "," & sFac
                Else
                    sCookieList = sFac
                End If
                SaveCookieSetting("FilterFacilityID", 0, sCookieList, 100)
            End If
            lblCookieFacility.text = "Current Selection : " & Server.HtmlEncode(CStr(IIf((Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0), GetCookieSetting("FilterFacilityID", 0, ""), "")))
            ' The list is split again because it may now hold the new facility. Each name is
            ' quoted as a Unicode SQL string and followed by a comma.
            aFacilityIDs = sCookieList.Split(",")
            For nInd As Integer = LBound(aFacilityIDs) To UBound(aFacilityIDs)
                sNewList = sNewList & SQLQuotes(aFacilityIDs(nInd), DBType.DBStringN) & ","
            Next

            ' The list here is never empty, since it holds either the existing entries or the new
            ' facility, so sNewList ends with at least one comma for Substring to drop.
            sCookieList = sNewList.Substring(0, sNewList.Length - 1)
            sFac = "AND Facility IN (" & sCookieList & ")"
            lbClearCookie.Visible = True
        Else
            ' With no facility picked, the filter comes only from the cookie. An empty cookie
            ' means no facility clause and hides the clear link.
            Dim sCookieList As String
            Dim aFacilityIDs As String()
            sCookieList = GetCookieSetting("FilterFacilityID", 0, "")
            If Len(sCookieList) <= 0 Then
                sFac = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                aFacilityIDs = sCookieList.Split(",")
                Dim sNewList As String = ""
                lblCookieFacility.text = "Current Selection : " & Server.HtmlEncode(CStr(IIf((Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0), GetCookieSetting("FilterFacilityID", 0, ""), "")))
                aFacilityIDs = sCookieList.Split(",")
                For nInd As Integer = LBound(aFacilityIDs) To UBound(aFacilityIDs)
                    sNewList = sNewList & SQLQuotes(aFacilityIDs(nInd), DBType.DBStringN) & ","
                Next
                ' The trailing comma is dropped, as in the branch above. "Hall,Gym" becomes an IN
                ' list of the two quoted names.
                sCookieList = sNewList.Substring(0, sNewList.Length - 1)
                sFac = "AND Facility IN (" & sCookieList & ")"
                lbClearCookie.Visible = True
            End If
        End If
        ' Scheduler rooms are the active facilities with a positive ID whose type lookup category
        ' contains FACTYPE, limited by the edit condition and ordered by the lookup's DefaultID,
        ' then by name. The cookie filter is not applied here.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & _
            sCanEditSQL & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"
        ' A booking is fetched when it overlaps the visible range: it starts on or before the
        ' range end and ends on or after the range start.
        Dim dteRangeStart As Date = rsBookings.VisibleRangeStart
        Dim dteRangeEnd As Date = rsBookings.VisibleRangeEnd
        ' The query has three UNION ALL parts sharing the same date, status, facility and
        ' permission filters; 'P' is added to the status list only when pending bookings are
        ' shown. The first part shows the booking with numeric SetupTime added to its start and
        ' TeardownTime taken from its end. The second part is a setup block from DateFrom, only
        ' when SetupTime > 0. The third is a teardown block ending at DateTo, only when
        ' TeardownTime > 0. Example: 09:00–12:00 with setup 30 and teardown 15 gives blocks
        ' 09:00–09:30 ("S" ID), 09:30–11:45 and 11:45–12:00 ("T" ID). DisplayText then reads
        ' "Facility 09:30 - 11:45: Title", using the first five characters of style 108.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, " & _
            "F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose " & _
            "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & _
            SQLQuotes(dteRangeEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dteRangeStart, DBType.DBDate) & " AND F.FacilityStatus='A' AND ApprovalStatus IN ('A'" & _
            IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac & " AND (" & _
                          sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & ")" & _
                    " UNION ALL " & "SELECT CASE WHEN " & sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, " & _
            "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, 'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose " & _
            "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & _
            SQLQuotes(dteRangeEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dteRangeStart, DBType.DBDate) & " AND F.FacilityStatus='A' AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & _
            IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac & " AND (" & _
                          sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & ")" & _
                    " UNION ALL " & "SELECT CASE WHEN " & sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, FB.Purpose AS Purpose " & _
            "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
            "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & _
            SQLQuotes(dteRangeEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dteRangeStart, DBType.DBDate) & " AND F.FacilityStatus='A' AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & _
            IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac & " AND (" & _
                          sCol & " OR FB.RequestedBy = " & GetCurrentLoginID() & ")"
        ' Rebinding makes the scheduler re-run the data sources with the SQL just set.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick
    End Sub
    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        Dim oApp As Appointment = e.Appointment
        ' Setup and teardown blocks have "S"/"T" IDs that are not numeric, so only main bookings
        ' with CanEdit = 1 can be edited.
        oApp.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        Dim dr As DataRowView = DirectCast(e.Appointment.DataItem, DataRowView)
        e.Appointment.ToolTip = dr("DisplayName").ToString & ", " & dr("DisplayText").ToString
        ' Examples: status "P" gives "S_P", a pending setup block gives "S_SP", and the purpose
        ' "Staff Meeting" becomes "P_StaffM" (spaces removed, first six characters).
        e.Appointment.CssClass = "S_" & dr("ApprovalStatus").ToString & " P_" & Left(Replace(dr("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim sErr As String = ""
        ' Removing the "S"/"T" prefix means deleting a setup or teardown block sets status "C" on
        ' the underlying booking. On failure, the returned error is escaped and shown in a browser
        ' alert.
        If sqlFAMgmtFunctions.UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", sErr) = False Then Call ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & EncodeJsString(sErr) & "');", True)
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        ' The pending checkbox changes the status list in the query, so the data is rebuilt.
        Call LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        ' Picking a facility adds it to the cookie list inside LoadData.
        Call LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' The saved facility list is cleared and the combo is reset to the blank item, so LoadData
        ' takes the no-selection branch.
        SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Navigation changes the visible range, so the date window in the booking query is
        ' rebuilt.
        LoadData()
    End Sub
End Class
