' Shows facility bookings in a Telerik scheduler, limited to what the current login may see and to
' a list of facilities kept in a cookie. On the first request Page_Load fills the facility combo
' and calls LoadData; on postbacks several triggers call LoadData again. LoadData works out the
' facility filter, rewrites the SQL of the rooms and bookings data sources and rebinds the
' scheduler. Each booking comes back as a main block plus optional setup ('S'-prefixed ID) and
' teardown ('T'-prefixed ID) blocks. The bound and delete handlers depend on those prefixes.
Imports System.Web
Imports BizCubeMain.modPageHelper
Imports FacAssetMgmt2.sqlFAMgmtFunctions
Imports Telerik.Web.UI
Imports PetersCSS.CommonModule
Imports PetersCSS.ModSettings

Partial Public Class FacBookingMonthly_SOLNEZO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (Not IsPostBack) Then
            ' Stylesheet links are built from the session's SkinPath and written only on the first
            ' request.
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"

            ' With Print=1 in the query string, the title shows the selected date and appointments
            ' expand instead of scrolling, so the whole schedule is visible for printing.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Expand
            End If

            Dim dt As DataTable

            ' The combo's value is the facility name, not an ID. The cookie list and the later
            ' "Facility IN (...)" filter therefore hold names.
            Dim strFacSQL = "SELECT Facility,Facility + ' (' + Details + ')' AS FacDetails " & _
                            "FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility"
            dt = Nothing : ExecSQLDR(strFacSQL, dt, 240, False, "")

            rcbFacility.DataTextField = "FacDetails"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dt
            rcbFacility.DataBind()
            ' A blank item sits at index 0, so no facility is selected at first;
            ' lbClearCookie_Click resets to this item.
            rcbFacility.Items.Insert(0, New RadComboBoxItem("", ""))

            LoadData()
        Else
            ' A postback raised with the event target "ReloadSchd" only reloads the schedule.
            If Request("__EventTarget") = "ReloadSchd" Then

                LoadData()

            ElseIf hRefresh.Value <> "" Then
                ' hRefresh is passed to RefreshParent and then cleared, so the refresh runs once
                ' per value set.
                RefreshParent(Page, hRefresh.Value)
                hRefresh.Value = ""

                LoadData()
            Else
                ' Other postbacks reload only when a real facility is selected; the event handlers
                ' below also call LoadData themselves.
                If rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
                    LoadData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the facility filter from the combo and the cookie, then rewrites both SelectCommands
    ''' for the scheduler's current visible range. The scheduler must already hold that range when
    ''' this runs.
    ''' </summary>
    Private Sub LoadData()

        ' Returns an SQL predicate for the current login. It is put straight into both queries to
        ' restrict the rooms shown and to compute CanEdit.
        Dim strCtcRecipQueryStr As String = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "AdminTarget")

        Dim strFAFilterFields As String = strCtcRecipQueryStr
        Dim strFAFilterValues As String = rcbFacility.SelectedValue

        ' A specific facility is appended to the cookie list unless it is already in it. For
        ' example, a cookie of "Hall,Gym" plus a selection of "Pool" becomes "Hall,Gym,Pool";
        ' selecting "Gym" leaves it unchanged.
        If strFAFilterValues <> "All" And strFAFilterValues <> "" Then
            Dim strFacCK As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            Dim strFacArray() As String = strFacCK.Split(",")
            Dim strFacNew As String = ""
            Dim iFacCt As Integer

            ' A match skips the save. Clearing strFAFilterValues has no lasting effect, because it
            ' is rebuilt from the cookie list at the end of this branch.
            For iFacCt = LBound(strFacArray) To UBound(strFacArray)
                If strFAFilterValues = strFacArray(iFacCt) Then
                    strFAFilterValues = ""
                    GoTo noSave
                End If
            Next

            If Len(strFacCK) > 0 Then
                strFacCK &= "," & strFAFilterValues
            Else
                strFacCK = strFAFilterValues
            End If

            modSettings.SaveCookieSetting("FilterFacilityID", 0, strFacCK, 100)
noSave:
            lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))

            ' The list is split again because it may have just grown. Each name goes through
            ' SQLQuotes as DBStringN and is joined with commas.
            strFacArray = strFacCK.Split(",")
            For iFacCt = LBound(strFacArray) To UBound(strFacArray)
                strFacNew &= ModData.SQLQuotes(strFacArray(iFacCt), modData.DBType.DBStringN) & ","
            Next
            ' Split always returns at least one element, so strFacNew is never empty and dropping
            ' its last character only removes the trailing comma.
            strFacCK = strFacNew.Substring(0, strFacNew.Length - 1)

            strFAFilterValues = "AND Facility IN (" & strFacCK & ")"
            lbClearCookie.Visible = True
        Else
            ' With "All" or a blank selection, the stored cookie list still filters the bookings.
            ' Only an empty cookie removes the filter and hides the clear link.
            Dim strfacCK As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            If Len(strfacCK) <= 0 Then
                strFAFilterValues = ""
                lblCookieFacility.Text = ""
                lbClearCookie.Visible = False
            Else
                Dim strFacArray() As String = strfacCK.Split(",")
                Dim strFacNew As String = ""
                Dim iFacCt As Integer
                lblCookieFacility.Text = "Current Selection : " & HttpUtility.HtmlEncode(CStr(IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")))

                strFacArray = strfacCK.Split(",")
                For iFacCt = LBound(strFacArray) To UBound(strFacArray)
                    strFacNew &= ModData.SQLQuotes(strFacArray(iFacCt), modData.DBType.DBStringN) & ","
                Next
                strfacCK = strFacNew.Substring(0, strFacNew.Length - 1)

                strFAFilterValues = "AND Facility IN (" & strfacCK & ")"
                lbClearCookie.Visible = True
            End If
        End If

        ' Scheduler resources are active facilities with an ID above 0 and a FACTYPE lookup type,
        ' limited by the login predicate. They are ordered by the lookup's DefaultID and then by
        ' name. The cookie filter is not applied here, so every permitted room stays on the grid.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility " & _
                                     "FROM tblFAFacilities a INNER JOIN tblFALookup b " & _
                                     "ON a.FacilityType = b.LookupKey AND (" & strCtcRecipQueryStr & ") " & _
                                     "AND a.FacilityStatus = 'A' " & _
                                     "AND a.FacilityID > 0 " & _
                                     "AND b.LookupCat LIKE '%FACTYPE%' " & _
                                     "ORDER BY b.DefaultID, a.Facility"

        ' A booking is selected when it overlaps the visible range: DateFrom is on or before
        ' maxDate and DateTo is on or after minDate.
        Dim minDate As Date = rsBookings.VisibleRangeStart
        Dim maxDate As Date = rsBookings.VisibleRangeEnd

        ' Three branches are joined with UNION ALL. The first branch shifts the main block inward
        ' by numeric SetupTime and TeardownTime minutes. For example, 09:00–12:00 with setup 30
        ' and teardown 15 gives a main block of 09:30–11:45, an 'S' block of 09:00–09:30 and a 'T'
        ' block of 11:45–12:00. Setup and teardown rows appear only when those values are above 0,
        ' and carry no title or display text. DisplayText takes the first five characters of
        ' CONVERT style 108 (hh:mm). Pending bookings are included only when cbxShowPending is
        ' checked.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
            "ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, " & _
            "F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + " & _
            "CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " & _
            "FB.Purpose AS Purpose " & _
                        "FROM tblFAFacilities F " & _
                        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                         "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                         "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                         "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                        "WHERE FB.DateFrom<=" & ModData.SQLQuotes(maxDate, ModData.DBType.DBDate) & _
                         " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(minDate, ModData.DBType.DBDate) & _
                         " AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFAFilterValues & _
                         " AND (" & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & ")" & _
                        " UNION ALL " & _
                        "SELECT CASE WHEN " & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DateFrom, " & _
            "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, " & _
            "'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
            "'' AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " & _
            "FB.Purpose AS Purpose " & _
                        "FROM tblFAFacilities F " & _
                        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                         "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                         "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                         "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                        "WHERE FB.DateFrom<=" & ModData.SQLQuotes(maxDate, ModData.DBType.DBDate) & _
                         " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(minDate, ModData.DBType.DBDate) & _
                         " AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 " & _
                         "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFAFilterValues & _
                         " AND (" & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & ")" & _
            " UNION ALL " & _
                        "SELECT CASE WHEN " & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, " & _
            "DateTo, " & _
            "'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
            "'' AS DisplayText, " & _
            "FB.BookingTitle + ' ' + ISNULL(P.DisplayName,N'?') + ' ' + ISNULL(R.Mobile,N'') AS FacDisplay, " & _
            "FB.Purpose AS Purpose " & _
                        "FROM tblFAFacilities F " & _
                        "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID " & _
                         "INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus " & _
                         "LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID " & _
                         "LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
                        "WHERE FB.DateFrom<=" & ModData.SQLQuotes(maxDate, ModData.DBType.DBDate) & _
                         " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(minDate, ModData.DBType.DBDate) & _
                         " AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 " & _
                         "AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFAFilterValues & _
                         " AND (" & strCtcRecipQueryStr & " OR FB.RequestedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & ")"

        ' Rebinding makes the scheduler run the new SelectCommands.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        With e.Appointment
            ' 'S' and 'T' IDs are not numeric, so setup and teardown blocks can never be edited.
            ' Main blocks are editable only when the row's CanEdit is 1.
            .AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
            Dim drv As DataRowView = CType(e.Appointment.DataItem, DataRowView)
            e.Appointment.ToolTip = drv("DisplayName").ToString & ", " & drv("DisplayText").ToString
            ' The CSS class uses the status and up to six characters of the purpose with spaces
            ' removed. For example, status "A" and purpose "Staff Meeting" give "S_A P_StaffM"; a
            ' setup block gets "S_SA".
            e.Appointment.CssClass = "S_" & drv("ApprovalStatus").ToString & " P_" & Microsoft.VisualBasic.Left(Replace(drv("Purpose").ToString, " ", ""), 6)
        End With
    End Sub


    Private Sub rsBookings_AppointmentDelete(ByVal sender As Object, ByVal e As SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim strError = ""
        ' Stripping the 'S' and 'T' prefixes recovers the booking ID, so deleting a setup or
        ' teardown block acts on the whole booking. The recovered ID is passed with status code
        ' "C". A result above 0 is treated as an error, and strError is shown in a JavaScript
        ' alert after encoding for a JS string.
        If UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", strError) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType, "DelErr", "alert('" & EncodeJsString(strError) & "');", True)
        End If
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        ' The pending checkbox changes the ApprovalStatus list, so the query is rebuilt.
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        ' The new selection goes through LoadData's cookie-append path.
        LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lbClearCookie.Click
        ' The cookie is saved with no value, and the combo goes back to the blank item. LoadData
        ' then takes the no-selection path and, with an empty cookie, applies no facility filter.
        modSettings.SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Navigation changes VisibleRangeStart and VisibleRangeEnd, so the date bounds in the
        ' bookings query must be rebuilt. On the first request Page_Load has already loaded the
        ' data.
        If IsPostBack Then
            LoadData()
        End If
    End Sub
End Class
