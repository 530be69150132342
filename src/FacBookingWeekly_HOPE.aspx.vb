' Shows a weekly scheduler of facility bookings, filtered by a list of facilities that builds up
' in a cookie. Page_Load writes the skin stylesheet links and fills the facility combo on the
' first request, then calls LoadData on that request and on certain postbacks. LoadData turns the
' cookie list into an SQL filter, sets the SQL on the rooms and bookings data sources, and rebinds
' the scheduler. The navigation, pending-checkbox, facility-change and clear-cookie handlers all
' go back through LoadData. Each booking comes back as a main row plus optional setup and teardown
' rows with "S" and "T" prefixed IDs, and the data-bound and delete handlers use those prefixes.
Imports FacAssetKeyGen.User

Public Class FacBookingWeekly_HOPE
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LitCss.Text = "<LINK href=" & """" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=" & """" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' With Print=1 the title shows the scheduler's selected date, and Expand lets the
            ' scheduler grow to fit its bookings instead of overflowing.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Expand
            End If
            Dim dt As DataTable
            ' Only facilities with status 'A' are offered, matching the FacilityStatus='A' filter
            ' in both LoadData queries.
            ExecSQLDR("SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility", dt, 240, False, "")
            With rcbFacility
                .DataTextField = "Facility" : .DataValueField = "Facility"
                .DataSource = dt : .DataBind()
                ' The blank item at index 0 counts as "all facilities" in LoadData, and
                ' lbClearCookie_Click selects it to reset the filter.
                .Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem("", ""))
            End With
            LoadData()
        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            ' The hidden field is cleared after RefreshParent so the parent refresh happens only
            ' once per value posted.
            RefreshParent(Page, hRefresh.Value) : hRefresh.Value = ""
            LoadData()
        ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' LQS is spliced in as a raw SQL boolean condition, both to limit rooms and, as
        ' EditOverride, to grant CanEdit on bookings.
        Dim LQS As String = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "AdminTarget")
        Dim EditOverride As String = LQS
        Dim sFac As String = rcbFacility.SelectedValue
        ' A specific facility is appended to the comma-separated cookie list, so selections add up
        ' across postbacks until the list is cleared.
        If sFac <> "All" And sFac <> "" Then 'Single facility selected
            Dim sCurFacs As String: sCurFacs = GetCookieSetting("FilterFacilityID", 0, "")
            Dim aCurFacs() As String = sCurFacs.Split(",")
            Dim sFacs As String = ""
            For i As Integer = LBound(aCurFacs) To UBound(aCurFacs)
                If sFac = aCurFacs(i) Then
                    ' A facility already in the list skips the cookie save, leaving the stored
                    ' list unchanged.
                    sFac = "" : GoTo NoChange ' Existing Selection
                End If
            Next
            ' For example, cookie "Hall A" plus selection "Room 2" becomes "Hall A,Room 2"; an
            ' empty cookie becomes just "Room 2".
            If Len(sCurFacs) > 0 Then : sCurFacs &= "," & sFac : Else : sCurFacs = sFac : End If
            SaveCookieSetting("FilterFacilityID", 0, sCurFacs, 100)
NoChange:
            lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, GetCookieSetting("FilterFacilityID", 0, ""), "")))
            ' The list is split again because sCurFacs may have gained the new facility since the
            ' first split.
            aCurFacs = sCurFacs.Split(",")
            For i As Integer = LBound(aCurFacs) To UBound(aCurFacs)
                sFacs &= SQLQuotes(aCurFacs(i), DBType.DBStringN) & ","
            Next
            ' Each name was quoted with a trailing comma; dropping the last comma leaves a list
            ' that fits the IN clause.
            sCurFacs = sFacs.Substring(0, sFacs.Length - 1)
            sFac = "AND Facility IN (" & sCurFacs & ")"
            lbClearCookie.Visible = True
        Else ' All facilities selected
            ' With "All" or blank selected, a non-empty cookie still filters the bookings; only an
            ' empty cookie removes the filter and hides the clear link.
            Dim sCurFacs As String: sCurFacs = GetCookieSetting("FilterFacilityID", 0, "")
            If Len(sCurFacs) <= 0 Then
                sFac = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                Dim aCurFacs() As String = sCurFacs.Split(",")
                Dim sFacs As String = ""
                lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, GetCookieSetting("FilterFacilityID", 0, ""), "")))
                aCurFacs = sCurFacs.Split(",")
                For i As Integer = LBound(aCurFacs) To UBound(aCurFacs)
                    sFacs &= SQLQuotes(aCurFacs(i), DBType.DBStringN) & ","
                Next
                sCurFacs = sFacs.Substring(0, sFacs.Length - 1)
                sFac = "AND Facility IN (" & sCurFacs & ")"
                lbClearCookie.Visible = True
            End If
        End If
        ' The rooms query is limited by LQS but not by the facility filter, and orders rooms by
        ' the lookup's DefaultID and then by facility name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey" &
                " AND (" & LQS & ")" &
                " AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"
        ' A booking is included when it overlaps the visible range: it starts on or before the
        ' range end and ends on or after the range start.
        Dim dStart As Date = rsBookings.VisibleRangeStart
        Dim dEnd As Date = rsBookings.VisibleRangeEnd
        ' Three SELECTs are joined with UNION ALL. The first is the booking itself, moved in by
        ' numeric SetupTime and TeardownTime minutes: 09:00–12:00 with 30 and 15 shows as
        ' 09:30–11:45, and DisplayText takes the first five characters of style 108, giving "09:30
        ' - 11:45". The second is a setup row 09:00–09:30 with ID and status prefixed "S",
        ' returned only when setup is above zero. The third is a teardown row 11:45–12:00 prefixed
        ' "T". Pending bookings are added only when cbxShowPending is checked.
        FABookingsDataSource.SelectCommand = "SELECT" &
          " CASE WHEN " & EditOverride & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit," &
          " CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID," &
          " DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, " &
          "DateFrom) AS DateFrom, DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 " &
          "END, DateTo) AS DateTo, ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, " &
          "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, " &
          "F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) " &
          "ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN " &
          "ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': " &
          "' + FB.BookingTitle) AS DisplayText, " &
          "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10)) " &
          " + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END + " &
          "CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END " &
          "ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest " &
          "WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest " &
          "ELSE '' END AS FacDisplay, FB.Purpose AS Purpose" &
          " FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID" &
          " INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus" &
          " LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" &
          " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" &
          " WHERE FB.DateFrom<=" & SQLQuotes(dEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dStart, DBType.DBDate) &
          " AND F.FacilityStatus='A' AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac &
          " UNION ALL SELECT" &
          " CASE WHEN " & EditOverride & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit," &
          " 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID," &
          " DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " &
          "'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, " &
          "ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + " &
          "CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 " &
          "THEN 'Food ' ELSE '' END + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN " &
          "RequestComments ELSE '' END ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN " &
          "CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " &
          "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID" &
          " INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus" &
          " LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" &
          " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" &
          " WHERE FB.DateFrom<=" & SQLQuotes(dEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dStart, DBType.DBDate) &
          " AND F.FacilityStatus='A' " &
          "AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac &
          " UNION ALL SELECT" &
          " CASE WHEN " & EditOverride & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit," &
          " 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID," &
          " DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, " &
          "'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, " &
          "ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + " &
          "CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 " &
          "THEN 'Food ' ELSE '' END + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN " &
          "RequestComments ELSE '' END ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN " &
          "CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " &
          "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID" &
          " INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus" &
          " LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" &
          " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" &
          " WHERE FB.DateFrom<=" & SQLQuotes(dEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dStart, DBType.DBDate) &
          " AND F.FacilityStatus='A' " &
          "AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & sFac
        ' Rebinding makes the scheduler run the newly set select commands.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick
    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        ' Disables the resizing, dragging and right-click of the appointment
        Dim curApp As Telerik.Web.UI.Appointment = e.Appointment
        ' Only a main booking row (numeric ID) with CanEdit = 1 can be edited; setup and teardown
        ' rows such as "S123" never can.
        curApp.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        Dim drv As DataRowView = e.Appointment.DataItem
        If IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1 Then e.Appointment.ToolTip = drv("FacDisplay").ToString
        ' For example, status "SA" and purpose "Staff Meeting" give classes "S_SA P_StaffM":
        ' spaces are removed and six characters kept.
        e.Appointment.CssClass = "S_" & drv("ApprovalStatus").ToString & " P_" & Left(Replace(drv("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim sMsg As String = ""
        ' Removing the S/T prefix maps any row of a booking to its number ("T123" becomes 123), so
        ' deleting a setup or teardown row sets the whole booking to "C". A result above zero is
        ' shown as a JavaScript alert holding sMsg.
        If UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", sMsg) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & BizCubeMain.modPageHelper.EncodeJsString(sMsg) & "');", True)
        End If
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        ' The pending checkbox changes the ApprovalStatus list in the query, so the SQL is
        ' rebuilt.
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' The cookie is emptied and the blank item selected, so LoadData takes the all-facilities
        ' branch with no filter.
        SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As Telerik.Web.UI.SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Navigation changes the visible range, and the booking query has that range's dates built
        ' into it.
        LoadData()
    End Sub
End Class
