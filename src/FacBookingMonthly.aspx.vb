' Shows a scheduler of facility bookings and keeps a per-user facility filter in a cookie.
' Page_Load fills the facility combo on the first request. Each control event, or a matching
' postback, then calls LoadData. LoadData turns the current combo choice and the cookie list into
' an SQL IN clause, and rebuilds the select commands of the two data sources from that clause, the
' pending checkbox and the scheduler's visible range. The scheduler event handlers then style each
' bound appointment and route deletes back to the real booking.
Imports BizCubeMain.modData
Imports BizCubeMain.modPageHelper

Partial Public Class FacBookingMonthly
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The stylesheet paths come from the skin folder stored in the session, so the page
            ' follows whichever skin the session holds.
            LitCss.Text = "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=""" & Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' With Print=1 in the query string, the title shows the selected date. Overflow is set
            ' to Expand so every appointment in a slot is drawn instead of being clipped.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Expand
            End If

            Dim dtFacilities As DataTable = Nothing
            ExecSQLDR("SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility", dtFacilities, 240, False, "")
            rcbFacility.DataTextField = "Facility"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dtFacilities
            rcbFacility.DataBind()
            ' A blank item is inserted at index 0 so the combo can start with no facility chosen.
            ' LoadData treats "" as no new selection.
            rcbFacility.Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem("", ""))

            LoadData()
        Else
            ' Client script can post back with the event target ReloadSchd to force a reload
            ' without changing any filter.
            If Request("__EventTarget") = "ReloadSchd" Then
                LoadData()
            ElseIf hRefresh.Value <> "" Then
                RefreshParent(Me.Page, hRefresh.Value)
                ' The hidden field is cleared after the parent refresh, so later postbacks do not
                ' refresh the parent again.
                hRefresh.Value = ""
                LoadData()
            ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
                LoadData()
            End If
        End If
    End Sub

    Private Sub LoadData()

        ' This is an SQL condition for the current login. It is placed inside CASE WHEN to compute
        ' CanEdit and inside the rooms join to limit the rooms listed.
        Dim strQryCanEdit As String = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "AdminTarget")
        ' The combo's value field is Facility, so this holds a facility name, not a numeric ID.
        ' The cookie list and the IN clause hold names too.
        Dim strBookingFacilityID = rcbFacility.SelectedValue

        If strBookingFacilityID <> "All" And strBookingFacilityID <> "" Then
            Dim strFilteredFacilityIDs As String = GetCookieSetting("FilterFacilityID", 0, "")
            Dim strFilteredFacilities() As String = strFilteredFacilityIDs.Split(",")
            Dim FilterStr As String = ""

            ' If the chosen name is already in the cookie list, the append and the save are
            ' skipped, so a name is never stored twice.
            For i = LBound(strFilteredFacilities) To UBound(strFilteredFacilities)
                If strBookingFacilityID = strFilteredFacilities(i) Then
                    strBookingFacilityID = ""
                    GoTo Skip : ' already exists on cookie
                End If
            Next

            'check for Field length 
            If Len(strFilteredFacilityIDs) > 0 Then
                ' For example, cookie "Hall A" plus the choice "Room 2" becomes "Hall A,Room 2".
                strFilteredFacilityIDs &= "," & strBookingFacilityID
            Else
                strFilteredFacilityIDs = strBookingFacilityID
            End If

            SaveCookieSetting("FilterFacilityID", 0, strFilteredFacilityIDs, 100)

Skip:
            lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, GetCookieSetting("FilterFacilityID", 0, ""), "")))

            ' On the skip path this variable still holds the unchanged cookie list. Otherwise it
            ' holds the list with the new name added.
            strFilteredFacilities = strFilteredFacilityIDs.Split(",")
            For i = LBound(strFilteredFacilities) To UBound(strFilteredFacilities)
                ' Each name goes through SQLQuotes before it joins the list, and a trailing comma
                ' follows each one.
                FilterStr &= SQLQuotes(strFilteredFacilities(i), DBType.DBStringN) & ","
            Next

            ' This removes the last comma, so two names give "q1,q2". The list always has at least
            ' one entry here, so FilterStr is never empty.
            strFilteredFacilityIDs = FilterStr.Substring(0, FilterStr.Length - 1)

            strBookingFacilityID = "AND Facility IN (" & strFilteredFacilityIDs & ")"

            lbClearCookie.Visible = True
        Else
            ' With no facility chosen, the saved cookie list alone decides the filter. An empty
            ' cookie leaves the query unfiltered and hides the clear link.
            Dim StrCookie As String = GetCookieSetting("FilterFacilityID", 0, "")
            If Len(StrCookie) > 0 Then
                Dim strFilteredFacilities() As String = StrCookie.Split(",")
                Dim FilterStr As String = ""


                lblCookieFacility.Text = "Current Selection : " & Server.HtmlEncode(CStr(IIf(Len(GetCookieSetting("FilterFacilityID", 0, "")) > 0, GetCookieSetting("FilterFacilityID", 0, ""), "")))

                strFilteredFacilities = StrCookie.Split(",")
                For i = LBound(strFilteredFacilities) To UBound(strFilteredFacilities)
                    FilterStr &= SQLQuotes(strFilteredFacilities(i), DBType.DBStringN) & ","
                Next

                StrCookie = FilterStr.Substring(0, FilterStr.Length - 1)

                strBookingFacilityID = "AND Facility IN (" & StrCookie & ")"
                lbClearCookie.Visible = True
            Else
                strBookingFacilityID = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            End If
        End If


        'Rooms Data
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & strQryCanEdit & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"
        ' The query reads the scheduler's current visible range, so LoadData must run after any
        ' navigation that changes it.
        Dim dDateStart As Date = rsBookings.VisibleRangeStart
        Dim dDateEnd As Date = rsBookings.VisibleRangeEnd
        ' Three SELECTs are joined by UNION ALL and must keep the same column count and order. The
        ' first gives the booking proper. Its start moves forward by SetupTime minutes and its end
        ' moves back by TeardownTime minutes when these are numeric. The second gives a setup
        ' block whose ID is prefixed with S, covering DateFrom to DateFrom plus SetupTime. The
        ' third gives a teardown block with a T prefix, covering DateTo minus TeardownTime to
        ' DateTo. Take 09:00–11:00 with setup 30 and teardown 15: this yields 09:00–09:30 (S),
        ' 09:30–10:45 (main) and 10:45–11:00 (T). Each part keeps bookings that overlap the
        ' visible range, have status A (plus P when pending is shown) and match the facility
        ' clause.
        FABookingsDataSource.SelectCommand = "SELECT " & _
            "CASE WHEN " & strQryCanEdit & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " &
             "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
             "ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, " &
             "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, " &
             "F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + " & _
             "CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " & _
             "FB.Purpose AS Purpose, " & _
             "ISNULL(R.Email1,'') AS Email " & _
            "FROM tblFAFacilities F " & _
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
             "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE " & _
              "FB.DateFrom<=" & SQLQuotes(dDateEnd, DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(dDateStart, DBType.DBDate) & _
              " AND F.FacilityStatus='A' " &
              "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " &
              strBookingFacilityID &
            " UNION ALL " &
            "SELECT " & _
            "CASE WHEN " & strQryCanEdit & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DateFrom, " & _
             "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " & _
             "'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, " & _
             "0 AS SU, 0 AS TD, " &
             "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," &
             "'' AS DisplayText, " &
             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " &
             "FB.Purpose AS Purpose, " & _
             "ISNULL(R.Email1,'') AS Email " &
            "FROM tblFAFacilities F " & _
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
            "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " &
             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
             "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
              "WHERE " & _
              "FB.DateFrom<=" & SQLQuotes(dDateEnd, DBType.DBDate) &
              " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(dDateStart, DBType.DBDate) &
              " AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 " &
              "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " &
              strBookingFacilityID &
            " UNION ALL " &
            "SELECT " & _
            "CASE WHEN " & strQryCanEdit & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, " & _
             "DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, " & _
             "0 AS SU, 0 AS TD, " &
             "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
             "'' AS DisplayText, " &
             "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " &
             "FB.Purpose AS Purpose, " & _
             "ISNULL(R.Email1,'') AS Email " &
             "FROM tblFAFacilities F " & _
             "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
             "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " &
             "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
             "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
              "WHERE " & _
              "FB.DateFrom<=" & SQLQuotes(dDateEnd, DBType.DBDate) &
              " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(dDateStart, DBType.DBDate) &
              " AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 " &
              "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " &
              strBookingFacilityID
        ' Rebind makes the scheduler run the select commands just rebuilt.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        Dim apt As Telerik.Web.UI.Appointment = e.Appointment
        ' Setup and teardown blocks have IDs such as "S12", which are not numeric, so they can
        ' never be edited. A main booking is editable only when the query returned CanEdit = 1.
        apt.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1

        Dim dr As DataRowView = e.Appointment.DataItem
        ' DisplayText is empty for setup and teardown rows, so their tooltip ends with a trailing
        ' separator.
        e.Appointment.ToolTip = dr("DisplayName").ToString() & " , " & dr("Email").ToString() & ", " & dr("DisplayText").ToString()
        ' The status class separates the block types, for example S_A for a main booking and S_SA
        ' or S_TA for its setup or teardown. The purpose class keeps the first six characters of
        ' the purpose with spaces removed, so "Board Meeting" gives P_BoardM.
        e.Appointment.CssClass = "S_" & dr("ApprovalStatus").ToString() & " P_" & Left(Replace(dr("Purpose").ToString(), " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim ErrMsg As String = ""
        ' The S or T prefix is trimmed, so deleting a setup or teardown block acts on the whole
        ' booking. The status is set to C, and a negative return value shows ErrMsg in a browser
        ' alert.
        If -UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", ErrMsg) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "DelErr", "alert('" & EncodeJsString(ErrMsg) & "');", True)
        End If
    End Sub

    ''' <summary>
    ''' Toggling pending bookings changes the ApprovalStatus IN list, so the query is rebuilt.
    ''' </summary>
    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub
    Protected Sub lbClearCookie_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lbClearCookie.Click
        ' The cookie setting is written with Nothing and -1. The combo then goes back to the blank
        ' item, so LoadData takes the no-selection branch.
        SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As Telerik.Web.UI.SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' The data is reloaded only on postback, because after navigation the visible range used
        ' by the query has changed.
        If IsPostBack Then
            LoadData()
        End If
    End Sub


End Class
