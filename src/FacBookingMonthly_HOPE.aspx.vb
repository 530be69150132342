' Shows facility bookings in a scheduler, limited to facilities the user has picked and kept in a
' cookie. Page_Load fills the facility combo on first load, then calls LoadData. LoadData turns
' the cookie list into an IN clause, builds the SQL for the room resources and the bookings, and
' rebinds the scheduler. Each booking can come back as three rows: the booking itself, a setup
' block and a teardown block, with IDs prefixed S or T. AppointmentDataBound uses that prefix to
' allow editing only on the real booking row, and AppointmentDelete strips it before cancelling.
Imports System.Web
Imports IGWebAppSecure.Main

Public Class FacBookingMonthly_HOPE
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            ' The stylesheet paths come from the SkinPath session value, so each user session can
            ' point at its own skin folder.
            LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & _
                vbTab & vbTab & "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' With Print=1 in the query string the title shows the selected date, and overflow is
            ' set to Auto.
            If modData.NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Auto
            End If

            Dim dt As DataTable = Nothing
            modData.ExecSQLDR("SELECT Facility FROM tblFAFacilities WHERE FacilityStatus='A' ORDER BY Facility", _
                dt, 240, False, "")

            rcbFacility.DataTextField = "Facility"
            rcbFacility.DataValueField = "Facility"
            rcbFacility.DataSource = dt
            rcbFacility.DataBind()
            ' The blank first item means "no new facility". With it selected, LoadData uses the
            ' cookie list unchanged, and lbClearCookie_Click resets to it through index 0.
            rcbFacility.Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem("", ""))
            LoadData()
        ElseIf Request.Item("__EventTarget") = "ReloadSchd" Then
            LoadData()
        ElseIf hRefresh.Value <> "" Then
            sqlFAMgmtFunctions.RefreshParent(Me.Page, hRefresh.Value)
            hRefresh.Value = ""
            LoadData()
        ElseIf rcbFacility.SelectedValue <> "All" And rcbFacility.SelectedValue <> "" Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' The returned text is a SQL condition. It is placed directly in the room query and inside
        ' the CanEdit CASE of every part of the booking query.
        Dim strAccessFilter As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget")
        Dim strTargetFilter As String = strAccessFilter
        Dim strFacility As String = rcbFacility.SelectedValue

        ' The combo's value field is the facility name, so the cookie FilterFacilityID holds a
        ' comma-separated list of names.
        If strFacility <> "All" And strFacility <> "" Then
            Dim strFilter As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")
            Dim arrStr() As String = strFilter.Split(","c)

            Dim strTemp As String = ""
            ' If the selected name is already in the cookie list, the append and save are skipped.
            ' The code jumps straight to showing the current selection.
            For i As Integer = LBound(arrStr) To UBound(arrStr)
                If strFacility = arrStr(i) Then
                    strFacility = ""
                    GoTo CheckExist
                End If
            Next

            ' Update the set facilities
            If Len(strFilter) > 0 Then
                strFilter = strFilter & "," & strFacility
            Else
                strFilter = strFacility
            End If

            modSettings.SaveCookieSetting("FilterFacilityID", 0, strFilter, 100)
CheckExist:
            lblCookieFacility.Text = "Current Selection : " & IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")

            ' For example, a cookie of "Hall,Room 2" becomes the SQLQuotes form of each name
            ' joined by commas, with the trailing comma cut off. This gives "AND Facility IN
            ' (...)", which is appended to every part of the booking query.
            arrStr = strFilter.Split(","c)
            For i As Integer = LBound(arrStr) To UBound(arrStr)
                strTemp = strTemp & SQLQuotes(arrStr(i), modData.DBType.DBStringN) & ","
            Next

            'remove the last ,
            strFilter = strTemp.Substring(0, strTemp.Length - 1)


            strFacility = "AND Facility IN (" & strFilter & ")"
            lbClearCookie.Visible = True
        Else
            ' This means there is no change into the filter

            ' this means we will always take the value in cookie if it exists
            Dim strFilter As String = modSettings.GetCookieSetting("FilterFacilityID", 0, "")

            ' With no cookie there is no facility restriction, so bookings for all active
            ' facilities are loaded and the clear link is hidden.
            If Len(strFilter) <= 0 Then
                strFacility = ""
                lblCookieFacility.Text = ""

                lbClearCookie.Visible = False
            Else
                Dim arrStr() As String = strFilter.Split(","c)

                Dim strTemp As String = ""

                lblCookieFacility.Text = "Current Selection : " & IIf(Len(modSettings.GetCookieSetting("FilterFacilityID", 0, "")) > 0, modSettings.GetCookieSetting("FilterFacilityID", 0, ""), "")


                arrStr = strFilter.Split(","c)
                For i As Integer = LBound(arrStr) To UBound(arrStr)
                    strTemp = strTemp & SQLQuotes(arrStr(i), modData.DBType.DBStringN) & ","
                Next
                'remove the last ,
                strFilter = strTemp.Substring(0, strTemp.Length - 1)


                strFacility = "AND Facility IN (" & strFilter & ")"
                lbClearCookie.Visible = True
            End If
        End If


        ' The resources are active facilities with a positive ID whose type matches a lookup row
        ' in a category containing FACTYPE. They are limited by the access filter and ordered by
        ' the lookup's DefaultID, then by name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & strAccessFilter & ")" & _
            " AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"

        ' Only bookings overlapping the visible range are fetched, that is, those starting on or
        ' before its end and ending on or after its start.
        Dim strDateFromBase As Date = rsBookings.VisibleRangeStart
        Dim strDateToBase As Date = rsBookings.VisibleRangeEnd

        ' This is appended to the facility clause, so it applies to all three parts of the union.
        If cbxShowExt.Checked Then strFacility &= " AND FB.Purpose='EXT'"
        ' For a 09:00–12:00 booking with ID 123, SetupTime 30 and TeardownTime 15, the first part
        ' gives 09:30–11:45 with ID "123". The second gives 09:00–09:30 with ID "S123" and status
        ' "SA". The third gives 11:45–12:00 as "T123". Setup and teardown rows appear only when
        ' their time is numeric and above zero. DisplayText takes the first five characters of
        ' style 108, e.g. "Hall 09:30 - 11:45: Title".
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & strTargetFilter & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, ApprovalStatus, Comments, Facility, F.FacilityID, FB.BookingTitle, SetupTime AS SU, TeardownTime AS TD, " & _
            "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName, F.Facility + ' ' + (CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) + ': ' + FB.BookingTitle) AS DisplayText, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND " & _
            "LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & SQLQuotes(strDateToBase, modData.DBType.DBDate) & " AND FB.DateTo>=" & SQLQuotes(strDateFromBase, modData.DBType.DBDate) & " AND F.FacilityStatus='A' AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility & _
            " UNION ALL " & _
            "SELECT CASE WHEN " & strTargetFilter & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, DateFrom, " & _
            "DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, 'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, " & _
            "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND " & _
            "LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & SQLQuotes(strDateToBase, modData.DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(strDateFromBase, modData.DBType.DBDate) & " AND CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility & _
            " UNION ALL " & _
            "SELECT CASE WHEN " & strTargetFilter & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, " & _
            "DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, F.FacilityID, '' AS BookingTitle, 0 AS SU, 0 AS TD, " & _
            "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName,'' AS DisplayText, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) ' + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND " & _
            "LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0 " & _
            "WHERE FB.DateFrom<=" & SQLQuotes(strDateToBase, modData.DBType.DBDate) & " AND F.FacilityStatus='A' AND FB.DateTo>=" & SQLQuotes(strDateFromBase, modData.DBType.DBDate) & " AND CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") " & strFacility

        ' The data sources now hold the new commands, so the scheduler rebinds to run them.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick
    End Sub

    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        Dim ra As Telerik.Web.UI.Appointment = e.Appointment
        ' IDs prefixed S or T are not numeric, so setup and teardown blocks stay read-only even
        ' when CanEdit is 1.
        ra.AllowEdit = IsNumeric(e.Appointment.ID) And modData.NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1

        Dim rdvData As System.Data.DataRowView = e.Appointment.DataItem
        If IsNumeric(e.Appointment.ID) And modData.NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1 Then
            ' Has edit rights
            e.Appointment.ToolTip = rdvData("FacDisplay").ToString
        End If

        ' For example, status A with purpose "External Hire" gives "S_A P_Extern", and its setup
        ' block gives "S_SA P_Extern", so the CSS can style each status and purpose.
        e.Appointment.CssClass = "S_" & rdvData("ApprovalStatus").ToString & " P_" & Left(Replace(rdvData("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim strError As String = ""

        ' The S or T prefix is trimmed so that deleting a setup or teardown block cancels the
        ' booking itself, e.g. "S123" becomes 123 with status C. A result above zero shows
        ' strError in an alert.
        If sqlFAMgmtFunctions.UserUpdateFacBookStatus(modData.NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", strError) > 0 Then
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "DelErr", "alert('" & BizCubeMain.modPageHelper.EncodeJsString(strError) & "');", True)
        End If
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Private Sub cbxShowExt_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowExt.CheckedChanged
        LoadData()
    End Sub

    Protected Sub rcbFacility_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles rcbFacility.SelectedIndexChanged
        LoadData()
    End Sub

    Protected Sub lbClearCookie_Click(sender As Object, e As EventArgs) Handles lbClearCookie.Click
        ' Saving Nothing with -1 clears the stored facility list. The combo is then reset to the
        ' blank item so LoadData finds no cookie and shows all facilities.
        modSettings.SaveCookieSetting("FilterFacilityID", 0, Nothing, -1)
        rcbFacility.SelectedIndex = 0
        LoadData()
    End Sub

    Private Sub rsBookings_NavigationComplete(sender As Object, e As Telerik.Web.UI.SchedulerNavigationCompleteEventArgs) Handles rsBookings.NavigationComplete
        ' Navigating changes the visible range, so the booking query is rebuilt with the new
        ' dates.
        If IsPostBack Then
            LoadData()
        End If
    End Sub
End Class
