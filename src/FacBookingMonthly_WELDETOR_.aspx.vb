' Shows a Telerik scheduler of facility bookings whose SQL is rebuilt on each load or filter
' change, with a cookie that remembers a growing list of chosen facilities. Page_Load fills the
' facility combo on first request and later calls LoadData only for certain postbacks. LoadData
' merges the combo's value into the cookie list, turns that list into an IN filter and sets the
' SELECT commands of both data sources before rebinding. The bind and delete handlers then style,
' restrict or cancel each appointment using columns that query returns.
Imports System.Web
Imports System.Web.UI
Imports IGWebAppSecure.Main
Imports Telerik.Web.UI

Public Class FacBookingMonthly_WELDETOR_ : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            ' The stylesheet links come from the session's skin path, so every page load needs
            ' that session value.
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
                                    vbTab & vbTab & "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' Print mode titles the page with the scheduler's selected date and lets the scheduler
            ' overflow instead of scrolling.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Auto
            End If

            Dim oDt As DataTable = Nothing
            modData.ExecSQLDR("SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility", oDt, 240, False, "")
            With rcbFacility
                .DataTextField = "Facility"
                .DataValueField = "Facility"
                .DataSource = oDt
                .DataBind()

                ' The blank first item means "no new facility"; the clear link resets the combo to
                ' it.
                .Items.Insert(0, New RadComboBoxItem("", ""))
            End With
            LoadData()

        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            ' The hidden field is cleared after the parent is refreshed, so later postbacks do not
            ' refresh it again.
            RefreshParent(Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then ' reload data for initial load only
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' The same login-based condition restricts the room list and decides CanEdit in the
        ' bookings query.
        Dim ParentCalendar = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "AdminTarget")
        Dim AdminTarget = ParentCalendar
        Dim strFacility As String = rcbFacility.SelectedValue

        ' A chosen facility is appended to the cookie list unless it is already there. Example:
        ' cookie "Room1" plus "Hall" saves "Room1,Hall"; choosing "Hall" again jumps to Done with
        ' the list unchanged.
        If strFacility <> "All" And strFacility <> "" Then

            Dim strprevSelect As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            Dim arrayprevSelect() As String = strprevSelect.Split(","c)
            Dim selectStr As String = ""

            For i As Integer = LBound(arrayprevSelect) To UBound(arrayprevSelect)
                If strFacility = arrayprevSelect(i) Then
                    ' The name is blanked before the jump, but the filter is still built from the
                    ' cookie list below.
                    strFacility = ""
                    GoTo Done
                End If
            Next
            If Len(strprevSelect) > 0 Then
                strprevSelect = strprevSelect & "," & strFacility
            Else
                strprevSelect = strFacility
            End If

            modSettings.SaveCookieSetting("FilterFacilityID", 0, strprevSelect, 100)
' Both paths meet here with strprevSelect holding the full list to filter on.
Done:
            lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))

            Dim array() As String = strprevSelect.Split(","c)

            For i As Integer = LBound(array) To UBound(array)
                selectStr = selectStr & modData.SQLQuotes((array(i)), DBType.DBStringN) & ","
            Next
            ' Drops the trailing comma left by the loop; the list always has at least one entry
            ' here.
            strprevSelect = selectStr.Substring(0, selectStr.Length - 1)
            strFacility = "AND Facility IN (" & strprevSelect & ")"
            lbClearCookie.Visible = True
        Else
            ' With no facility chosen, the filter falls back to whatever the cookie holds; an
            ' empty cookie means no facility filter and hides the clear link.
            Dim strCookie = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            If Len(strCookie) <= 0 Then
                strFacility = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else

                Dim array() As String = strCookie.Split(","c)
                Dim selectStr As String = ""
                lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))
                Dim arrayCookie() As String = strCookie.Split(","c)
                For i As Integer = LBound(arrayCookie) To UBound(arrayCookie)
                    selectStr = selectStr & modData.SQLQuotes((arrayCookie(i)), DBType.DBStringN) & ","
                Next
                strCookie = selectStr.Substring(0, selectStr.Length - 1)
                strFacility = "AND Facility IN (" & strCookie & ")"
                lbClearCookie.Visible = True
            End If
        End If

        ' The resource list holds active facilities with a positive ID whose type is a FACTYPE
        ' lookup row matching the login-based condition, ordered by the lookup's DefaultID and
        ' then by name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID," _
                                        & " a.Facility" _
                                        & " FROM tblFAFacilities a" _
                                        & " INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & ParentCalendar & ")" _
                                        & " AND a.FacilityStatus = 'A'" _
                                        & " AND a.FacilityID > 0" _
                                        & " AND b.LookupCat LIKE '%FACTYPE%'" _
                                        & " ORDER BY b.DefaultID, a.Facility"

        ' Only bookings overlapping the scheduler's visible range are fetched, so navigating to
        ' another range needs a new query.
        Dim dFrom As Date = rsBookings.VisibleRangeStart
        Dim DTo As Date = rsBookings.VisibleRangeEnd

        ' The start moves later by SetupTime minutes and the end earlier by TeardownTime minutes,
        ' non-numeric values counting as 0; each row also gains 10 ms times its row number.
        ' Example: 09:00 with setup '30' on row 2 gives 09:30:00.020. Style 108 with SUBSTRING
        ' from 0 keeps "hh:mm", giving text like "Hall 09:30 - 11:00: Title". Status 'N' reads as
        ' 'A'; pending rows appear only when the checkbox is ticked.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & AdminTarget & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit" _
                                             & ", FacilityBookingID" _
                                             & ", DATEADD(ms, 10 * ROW_NUMBER() OVER (ORDER BY FacilityBookingID), CONVERT(datetime, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom))) AS DateFrom" _
                                             & ", DATEADD(ms, 10 * ROW_NUMBER() OVER (ORDER BY FacilityBookingID), CONVERT(datetime, DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo))) AS DateTo" _
                                             & ", CASE WHEN ApprovalStatus='N' THEN 'A' ELSE ApprovalStatus END AS ApprovalStatus, Comments" _
                                             & ", Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD" _
                                             & ", RequestedBy" _
                                             & ", ISNULL(P.DisplayName,N'?') AS DisplayName" _
                                             & ", F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText" _
                                             & ", FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay" _
                                             & ", FB.Purpose AS Purpose" _
                                             & ", ISNULL(FB.CustomData1,'') AS Ministry" _
                                             & " FROM tblFAFacilities F" _
                                             & " INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID" _
                                             & " INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus" _
                                             & " LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" _
                                             & " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" _
                                             & " WHERE FB.DateFrom<=" & SQLQuotes(DTo, DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(dFrom, DBType.DBDate) _
                                             & " AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P','N'", "") & ") " & strFacility _
                                             & " AND FacilityBookingID NOT IN (SELECT FacilityBookingID FROM tblFAFacBookDontShowMonthly)"

        ' Writes the full bookings query to the module log at debug level.
        ModuleLog(vbCrLf & vbCrLf & "FABookingsDataSource:" & FABookingsDataSource.SelectCommand & vbCrLf & vbCrLf, modLogging.SeverityLvl.DebugInfo, False, False)

        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(ByVal sender As Object, ByVal e As SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        ' Editing needs both a numeric appointment ID and CanEdit equal to 1 from the query.
        e.Appointment.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1

        Dim oRow = CType(e.Appointment.DataItem, DataRowView)
        e.Appointment.ToolTip = oRow("Ministry").ToString & ", " & oRow("DisplayName").ToString & ", " & oRow("DisplayText").ToString

        ' Classes combine status and the first six characters of the space-free purpose, e.g.
        ' status A with purpose "Meeting Room" gives "S_A P_Meetin".
        e.Appointment.CssClass = "S_" & oRow("ApprovalStatus").ToString & " P_" & Left(Replace(oRow("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(ByVal sender As Object, ByVal e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim strErr As String = ""
        ' Leading S and T characters are trimmed from the ID before it is read as a number, and
        ' the booking's status is set to "C" rather than the row being deleted; a failure message
        ' is shown in a JavaScript alert.
        If Not UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", strErr) Then
            ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & BizCubeMain.modPageHelper.EncodeJsString(strErr) & "');", True)
        End If
    End Sub

    Private Sub cbxShowPending_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' After the cookie is saved empty, the combo returns to the blank item so LoadData takes
        ' its no-selection path.
        modSettings.SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Reloads on postback navigation because the bookings query depends on the new visible
        ' range.
        If IsPostBack Then LoadData()
    End Sub
End Class
