' Shows one day of facility bookings in a Telerik RadScheduler, together with a room list, and
' lets the user move between days and filter what is shown. Page_Load sets the date and the print
' or interactive layout. Each navigation or filter event sets the scheduler's and the picker's
' dates, then calls LoadData, which rebuilds both SELECT commands and rebinds. A union query
' splits each booking into a main block plus optional setup and teardown blocks, whose IDs carry
' an S or T prefix. Appointment handlers use that prefix to decide what is editable. Edits open a
' popup form, and deletes set status C.
Imports BizCubeMain.modPageHelper
Imports IGWebAppSecure.Main
Imports System.Web.UI

Public Class FacBookCalendarView_HOPE
    Inherits Page

    ''' <summary>
    ''' On first load it links three stylesheets under the session's SkinPath, sets the date, picks
    ''' the layout and loads data. On postback it reloads only when the posted event target is
    ''' ReloadSchd or hRefresh holds a value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LitCss.Text = "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">"
            ' Only a value that IsDate accepts moves the scheduler. Otherwise the picker gets
            ' Today while rsBookings keeps whatever selected date it already has.
            If IsDate(Request.QueryString("Date")) Then
                txtDate.SelectedDate = NZDate(Request.QueryString("Date"), Now)
                rsBookings.SelectedDate = CType(txtDate.SelectedDate, DateTime)
            Else
                txtDate.SelectedDate = Today
            End If
            ' Print=1 hides the navigation controls and shows the print help. The title uses the
            ' scheduler's date, not the picker's. Expand overflow lets the day view grow rather
            ' than scroll, so every block is laid out on the page.
            If NZInt(Request.QueryString("Print"), 0) = 1 Then
                lblPageTitle.Text = "Schedule for: " & Format(rsBookings.SelectedDate, "d MMM yyyy")
                divPrintHelp.Visible = True
                divCtrls.Visible = False
                rsBookings.OverflowBehavior = Telerik.Web.UI.OverflowBehavior.Expand
            Else
                divPrintHelp.Visible = False
                divCtrls.Visible = True
            End If
            ' The data sources receive their SELECT commands only inside LoadData, so it must run
            ' before the scheduler binds.
            LoadData()
        Else
            'Used so that when the Room filter is on and LBN's are pressed the page is refreshed ajax style instead of a full refresh
            If Request("__EventTarget") = "ReloadSchd" Then LoadData()
            'This is also called from ajax calls in NewCalendar.aspx after updates are made to the bookings by other page controls
            If hRefresh.Value <> "" Then
                ' The hidden value is passed on once and then cleared, so a later unrelated
                ' postback does not repeat the parent refresh.
                Call RefreshParent(Me.Page, hRefresh.Value)
                hRefresh.Value = ""
                LoadData()
            End If
        End If
    End Sub

    Private Sub LoadData()
        Dim sTargetString As String, sAdminTargetString As String, dFetchTo As DateTime
        ' The admin clause alone decides CanEdit below. View "B" ORs in the Target clause as well,
        ' which widens both the room list and the bookings without granting edit rights.
        sAdminTargetString = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget")
        sTargetString = sAdminTargetString
        If rblCalView.SelectedValue = "B" Then sTargetString &= " OR " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target")
        ' Rooms must have status A and an ID above 0, with a type found in a lookup category
        ' containing FACTYPE. They are ordered by the lookup's DefaultID, then by name.
        RoomsDataSource.SelectCommand = "SELECT a.FacilityID, a.Facility FROM tblFAFacilities a INNER JOIN tblFALookup b ON a.FacilityType = b.LookupKey AND (" & sTargetString & ") AND a.FacilityStatus = 'A' AND a.FacilityID > 0 AND b.LookupCat LIKE '%FACTYPE%' ORDER BY b.DefaultID, a.Facility"
        ' The window is the selected day up to the next midnight. A booking qualifies when DateTo
        ' is after the start and DateFrom is before the end. For example, one running from 23:00
        ' the day before until 01:00 on the selected day is still shown.
        dFetchTo = Convert.ToDateTime(txtDate.SelectedDate)
        dFetchTo = dFetchTo.AddDays(1)
        ' All three UNION ALL branches return the same columns. The first is the main block:
        ' DateFrom moves later by SetupTime minutes and DateTo earlier by TeardownTime minutes,
        ' when numeric. So a 09:00–12:00 booking with 30 and 15 becomes 09:30–11:45 under its
        ' plain ID. The second yields 09:00–09:30 with ID and status prefixed by S, only when
        ' SetupTime is above 0. The third yields 11:45–12:00 prefixed by T. FacTime takes the
        ' first five characters of style 108, for example "09:30". Pending (P) rows are added only
        ' when cbxShowPending is checked.
        FABookingsDataSource.SelectCommand = "SELECT CASE WHEN " & sAdminTargetString & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, " & _
            "CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom) AS DateFrom, " & _
            "DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo) AS DateTo, " & _
            "ApprovalStatus, " & _
            "Comments, " & _
            "Facility, F.FacilityID, " & _
            "CASE WHEN LEN(ISNULL(FB.BookingTitle,''))=0 THEN ' ' ELSE FB.BookingTitle END AS [Booking Title], " & _
            "SetupTime AS SU, TeardownTime AS TD, " & _
            "RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(SetupTime) = 1 THEN CAST(SetupTime AS INTEGER) ELSE 0 END, DateFrom)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN -CAST(TeardownTime AS INTEGER) ELSE 0 END, DateTo)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) '" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
            "FB.Purpose AS Purpose " & _
            "FROM tblFAFacilities F " & _
            "INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sTargetString & ") INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus" & _
            " LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" & _
            " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" & _
            " WHERE ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
            " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(dFetchTo, DBType.DBDate) & " UNION ALL " & _
            "SELECT CASE WHEN " & sAdminTargetString & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'S'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DateFrom, DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom) AS DateTo, 'S'+ApprovalStatus AS ApprovalStatus, Comments, Facility, " & _
            "F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),DateFrom ,108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, CAST(SetupTime AS INTEGER), DateFrom)),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) '" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
            "FB.Purpose AS Purpose FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sTargetString & ") INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" & _
            " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" & _
            " WHERE CASE WHEN ISNUMERIC(SetupTime) = 1 THEN SetupTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
            " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(dFetchTo, DBType.DBDate) & " UNION ALL " & _
            "SELECT CASE WHEN " & sAdminTargetString & " OR FB.RequestedBy = " & GetCurrentLoginID() & " THEN 1 ELSE 0 END AS CanEdit, 'T'+CAST(FacilityBookingID AS NVARCHAR) AS FacilityBookingID, " & _
            "DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo) AS DateFrom, DateTo, 'T'+ApprovalStatus AS ApprovalStatus, Comments, Facility, " & _
            "F.FacilityID, '' AS [Booking Title], 0 AS SU, 0 AS TD, RequestedBy, ISNULL(P.DisplayName,N'?') AS DisplayName," & _
            "(CAST(SUBSTRING (CONVERT(NVARCHAR(30),(DATEADD(mi, -CAST(TeardownTime AS INTEGER), DateTo)),108),0,6) AS NVARCHAR)+' - ' + CAST (SUBSTRING (CONVERT(NVARCHAR(30),(DateTo),108),0,6) AS NVARCHAR) +' '+ FB.BookingTitle) AS FacTime, " & _
            "ISNULL(P.DisplayName,N'?') + ' (' + ISNULL(R.Mobile,N'') + ') (' + CAST(FB.SeatingCapacity AS NVARCHAR(10))  + ' Pax) '" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food ' ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(RF:',RequestComments)=0 THEN CASE WHEN LEN(RequestComments)>0 THEN RequestComments ELSE '' END ELSE '' END" & _
            " + CASE WHEN CHARINDEX('(AUS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(MMS:',EquipmentRequest)>0 THEN EquipmentRequest WHEN CHARINDEX('(LNS:',EquipmentRequest)>0 THEN EquipmentRequest ELSE '' END AS FacDisplay, " & _
            "(CASE WHEN CHARINDEX('(RF:',RequestComments)>0 THEN 'Food' ELSE '' END) AS Refreshment, " & _
            "FB.Purpose AS Purpose " & _
            "FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID AND (" & sTargetString & ") INNER JOIN tblFALookup LKS ON LKS.LookupCat = 'FBStatus' AND LKS.LookupKey = ApprovalStatus LEFT OUTER JOIN tblCtcPersons P ON FB.RequestedBy=P.LoginID" & _
            " LEFT OUTER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND LEN(ISNULL(R.Organisation,''))=0" & _
            " WHERE CASE WHEN ISNUMERIC(TeardownTime) = 1 THEN TeardownTime ELSE 0 END > 0 AND ApprovalStatus IN ('A'" & IIf(cbxShowPending.Checked, ",'P'", "") & ") AND DateTo > " & SQLQuotes(txtDate.SelectedDate, DBType.DBDate) & _
            " AND F.FacilityStatus='A' AND DateFrom < " & SQLQuotes(dFetchTo, DBType.DBDate)
        ' Rebinding makes the scheduler query again with the SELECT commands just set, rather than
        ' keeping data bound earlier.
        rsBookings.Rebind()
    End Sub

    Private Sub rsBookings_AppointmentClick(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentClick

    End Sub

    ''' <summary>
    ''' Setup and teardown IDs are not numeric, so only a main block can be edited, and only when
    ''' CanEdit is 1. That means the user matched the admin clause or is the requester.
    ''' </summary>
    Private Sub rsBookings_AppointmentDataBound(sender As Object, e As Telerik.Web.UI.SchedulerEventArgs) Handles rsBookings.AppointmentDataBound
        Dim apt As Telerik.Web.UI.Appointment = e.Appointment
        apt.AllowEdit = IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1
        Dim drv As System.Data.DataRowView = e.Appointment.DataItem
        If IsNumeric(e.Appointment.ID) And NZInt(e.Appointment.DataItem("CanEdit"), 0) = 1 Then
            ' FacDisplay is the display name, mobile and seating capacity with " Pax". Then comes
            ' either "Food " when RequestComments contains "(RF:", or the comments themselves.
            ' Last is EquipmentRequest when it contains one of three markers.
            e.Appointment.ToolTip = drv("FacDisplay").ToString
        End If
        ' Status classes come out as S_A, S_P, S_SA, S_TP and so on, which lets the CSS style
        ' setup and teardown blocks differently. The purpose class keeps six characters after
        ' spaces are removed: "Team Meeting" gives P_TeamMe.
        e.Appointment.CssClass = "S_" & drv("ApprovalStatus").ToString & " P_" & Left(Replace(drv("Purpose").ToString, " ", ""), 6)
    End Sub

    Private Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) Handles rsBookings.AppointmentDelete
        Dim sStatus As String = ""
        ' Trimming S and T means deleting a setup or teardown block cancels the whole booking with
        ' status C. If no number remains, NZInt gives 0. A positive return is treated as failure,
        ' and sStatus is shown in an alert, encoded for a JavaScript string.
        If UserUpdateFacBookStatus(NZInt(CStr(e.Appointment.ID).TrimStart("S"c, "T"c), 0), "C", sStatus) > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "DelErr", "alert('" & EncodeJsString(sStatus) & "');", True)
        End If

    End Sub

    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.SelectedDateChanged
        ' A cleared picker falls back to the scheduler's date, so the conversion on the next line
        ' never meets an empty Nullable.
        If Not txtDate.SelectedDate.HasValue Then txtDate.SelectedDate = rsBookings.SelectedDate
        rsBookings.SelectedDate = CType(txtDate.SelectedDate, DateTime)
        LoadData()
    End Sub

    ''' <summary>
    ''' LoadData reads rblCalView itself, so a reload is all that is needed.
    ''' </summary>
    Private Sub rblCalView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblCalView.SelectedIndexChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' LoadData reads the checkbox when it builds the status list, so a reload applies the change.
    ''' </summary>
    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    Private Sub rsBookings_AppointmentUpdate(sender As Object, e As Telerik.Web.UI.AppointmentUpdateEventArgs) Handles rsBookings.AppointmentUpdate
        ' Cancelling keeps the scheduler from saving the inline change. Instead a startup script
        ' opens BookingRequestForm in an 800 by 630 popup for this appointment's ID, and the
        ' reload puts the block back at its stored times.
        e.Cancel = True
        ClientScript.RegisterStartupScript(Me.Page.GetType, "BRF", IGWebAppSecure.Main.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & e.Appointment.ID, "Edit" & e.Appointment.ID, 800, 630, True, True, False, True), True)
        LoadData()
    End Sub

    ''' <summary>
    ''' Steps back one day, keeping the scheduler and the picker in step before reloading.
    ''' </summary>
    Protected Sub lbnPrev_Click(sender As Object, e As EventArgs) Handles lbnPrev.Click
        Dim dNewDate As Date = txtDate.SelectedDate
        dNewDate = dNewDate.AddDays(-1)
        rsBookings.SelectedDate = dNewDate
        txtDate.SelectedDate = dNewDate
        LoadData()
    End Sub

    ''' <summary>
    ''' Steps forward one day, keeping the scheduler and the picker in step before reloading.
    ''' </summary>
    Protected Sub lbnNext_Click(sender As Object, e As EventArgs) Handles lbnNext.Click
        Dim dNewDate As Date = txtDate.SelectedDate
        dNewDate = dNewDate.AddDays(+1)
        rsBookings.SelectedDate = dNewDate
        txtDate.SelectedDate = dNewDate
        LoadData()
    End Sub

    ''' <summary>
    ''' Both controls are set to today so the title, the query window and the view all agree.
    ''' </summary>
    Protected Sub lbnToday_Click(sender As Object, e As EventArgs) Handles lbnToday.Click
        rsBookings.SelectedDate = Today
        txtDate.SelectedDate = Today
        LoadData()
    End Sub

End Class
