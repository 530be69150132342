' Lets an administrator browse facility bookings in a Telerik scheduler. Three cascading drop-down
' lists narrow the facilities shown: first by type, then by location, then by a level prefix. Each
' list handler rewrites the SQL of the two scheduler data sources and records its choice in
' ViewState under Category, Location and Level. Page_Load rebuilds the same SQL from those keys at
' the start of every request, and because change handlers run after Load, a new selection then
' overrides it. Scheduler insert, update and delete events write booking rows, and the export
' button runs a report query chosen from the same ViewState keys.
Imports IGWebAppSecure.Main
Imports Telerik.Web.UI

Public Class AdminFacBookMain3
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The three ViewState keys are written only by the drop-down handlers. Reading them here
        ' keeps the scheduler filtered on postbacks that don't touch the lists, such as
        ' appointment edits.
        Dim strFAC = NZstr(ViewState("Category"), "")
        Dim strLOCTEXT = NZstr(ViewState("Location"), "")
        Dim strLEV = NZstr(ViewState("Level"), "")


        ' Only three combinations filter: type alone, type plus location, or all three. Any other
        ' combination, including nothing stored on the first request, falls to the unfiltered
        ' Else. For example, Category set with Location and Level empty takes this first branch.
        If Len(strFAC) > 0 And Len(strLOCTEXT) = 0 And Len(strLEV) = 0 Then

            ' RIGHT OUTER JOIN keeps every facility of the type even when it has no bookings, so
            ' such a facility still yields a row with null booking columns.
            FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                        "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                        "b.FacilityType = " & SQLQuotes(strFAC, DBType.DBStringN)

            ' The resource list gets the same WHERE as the bookings, so the scheduler shows only
            ' facilities of the stored type.
            RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                                "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                                "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(strFAC, DBType.DBStringN)

        ElseIf Len(strFAC) > 0 And Len(strLOCTEXT) > 0 And Len(strLEV) = 0 Then
            FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                        "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                        "b.FacilityType = " & SQLQuotes(strFAC, DBType.DBStringN) & " AND " &
                                        "b.Location = " & SQLQuotes(strLOCTEXT, DBType.DBStringN)

            RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                                "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                                "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(strFAC, DBType.DBStringN) & " AND Location = " & SQLQuotes(strLOCTEXT, DBType.DBStringN)

        ElseIf Len(strFAC) > 0 And Len(strLOCTEXT) > 0 And Len(strLEV) > 0 Then
            ' Level is matched as a prefix of the facility name, so a stored level of L2 keeps
            ' facilities named like L2-01. Single quotes in the level are doubled so the value
            ' stays inside the LIKE literal; for example, Annex's becomes Annex''s.
            FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                        "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                        "b.FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                        "b.Location = " & SQLQuotes(strLOCTEXT, DBType.DBStringN) & " AND " &
                                        "b.Facility LIKE '" & Replace(NZstr(strLEV, ""), "'", "''") & "%'"

            RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                                "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                                "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                                    "Location = " & SQLQuotes(strLOCTEXT, DBType.DBStringN) & " AND " &
                                                    "Facility LIKE '" & Replace(NZstr(strLEV, ""), "'", "''") & "%'"
        Else
            ' Also reached when a location or level is stored without a type, though the handlers
            ' clear both whenever the type changes.
            SelectAllFacilities()
        End If

        Session("RequestedBy") = 1
        Session("RequestDate") = Date.Now

        If Not Page.IsPostBack Then
            ' Stylesheet links are emitted only on the first request, each path built from the
            ' SkinPath session value.
            LitCss.Text = "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
            vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
                    vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/tables.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
                    vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/Paging.css"" type=""text/css"" rel=""stylesheet"">" & vbNewLine &
                    vbTab & vbTab & "<LINK href=""" & System.Web.HttpContext.Current.Session("SkinPath") & "/css/FA/FAMgmt.css"" type=""text/css"" rel=""stylesheet"">"

            ' Order matters: BindLocation filters by the selected type and BindLevel checks the
            ' selected location, so each list must be bound after the one it reads.
            BindCategory()
            BindLocation()
            BindLevel()
        End If
    End Sub

    ''' <summary>The scheduler's sources without a filter: every facility and every booking.</summary>
    Private Sub SelectAllFacilities()
        FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                                "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID"

        RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                            "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                            "FROM tblFAFacilities"
    End Sub

    Private Sub BindCategory()
        'Facility type
        iddlCategory.ConnectionString = ConnStr
        ' Offers only lookup keys that at least one facility uses as its type. DISTINCT removes
        ' repeats when several facilities share a type.
        iddlCategory.SQLString = "SELECT DISTINCT a.LookupKey, a.Description " &
                                            "FROM tblFALookup a " &
                                            "INNER JOIN tblFAFacilities b ON a.LookupKey = b.FacilityType"
        iddlCategory.Populate(True, "- Facility type -", "")
    End Sub

    Protected Sub iddlCategory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles iddlCategory.SelectedIndexChanged
        ' Filtered commands are built first, then replaced by SelectAllFacilities when the chosen
        ' entry has an empty value, so clearing the type shows every facility again.
        FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                                    "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                                    "b.FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN)

        RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                            "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                            "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN)
        If Len(iddlCategory.SelectedValue) = 0 Then SelectAllFacilities()
        ' Changing type makes any location or level picked for the old type meaningless, so both
        ' keys are cleared and the next request's Page_Load filters by type alone.
        ViewState("Category") = iddlCategory.SelectedValue
        ViewState("Location") = ""
        ViewState("Level") = ""

        BindLocation()
    End Sub

    Private Sub BindLocation()
        'Location
        iddlLocation.ConnectionString = ConnStr
        ' Locations come only from facilities whose type equals the currently selected type value.
        iddlLocation.SQLString = "SELECT DISTINCT Location " &
                                    "FROM tblFAFacilities WHERE" &
                                        " FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN)
        iddlLocation.Populate(True, "- Location -", "")
    End Sub

    Protected Sub iddlLocation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles iddlLocation.SelectedIndexChanged
        ' The placeholder location filters by type alone, as picking the type does.
        If Len(iddlLocation.SelectedValue) = 0 Then
            ' Delegating resets the commands and ViewState to type-only (or to everything if no
            ' type is chosen) and rebinds the location list. Exit Sub then stops the
            ' location-filtered commands below from replacing them.
            iddlCategory_SelectedIndexChanged(sender, e)
            ' BindLevel then sees no location selected and rebuilds the level list without
            ' location-based rows.
            BindLevel()
            Exit Sub
        End If
        FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                                    "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                                    "b.FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                                    "b.Location = " & SQLQuotes(iddlLocation.SelectedValue, DBType.DBStringN)

        RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                            "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                            "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                                "Location = " & SQLQuotes(iddlLocation.SelectedValue, DBType.DBStringN)

        ' Level is cleared because the level list is rebound for the new location below, so any
        ' earlier level no longer applies.
        ViewState("Category") = iddlCategory.SelectedValue
        ViewState("Location") = iddlLocation.SelectedValue
        ViewState("Level") = ""

        BindLevel()
    End Sub

    Private Sub BindLevel()
        iddlLevel.ConnectionString = ConnStr
        ' Index 0 is taken as no location chosen. Levels are lookup rows whose Description starts
        ' with the location text; for example, location North lists descriptions such as North L1
        ' and North L2.
        If iddlLocation.SelectedIndex > 0 Then
            iddlLevel.SQLString = "SELECT LookupKey, Description " &
                                "FROM tblFALookup " &
                                "WHERE LookupCat = 'FACSelectLocation' AND " &
                                        "Description LIKE '" & Replace(NZstr(iddlLocation.SelectedValue, ""), "'", "''") & "%'"
            iddlLevel.Populate(True, "- Level -", "")
        Else
            ' LIKE with an empty pattern and no wildcard matches only empty descriptions, so with
            ' no location the list gets no ordinary lookup rows.
            iddlLevel.SQLString = "SELECT LookupKey, Description " &
                                "FROM tblFALookup " &
                                "WHERE LookupCat = 'FACSelectLocation' AND " &
                                        "Description LIKE ''"
            iddlLevel.Populate(True, "- Level -", "")
        End If

    End Sub

    Protected Sub iddlLevel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles iddlLevel.SelectedIndexChanged
        ' Unlike the location handler, an empty level is not special-cased. LIKE '%' then matches
        ' every facility with a non-null name at that type and location.
        FABookingsDataSource.SelectCommand = "SELECT a.FacilityBookingID, a.FacilityID, a.DateFrom, a.DateTo, a.RequestDate, a.RequestedBy, a.RequestComments, a.ApprovalStatus, a.ProcessedDate, a.ProcessedBy, a.Comments, a.CaseID, b.Facility, b.FacilityStatus, b.FacilityType, b.CanAssign, b.AutoApprove, b.Location, b.LastCheck, b.Details, b.Target, b.AdminTarget, b.BarcodePrintQty FROM  " &
                                                    "tblFAFacilityBooking a RIGHT OUTER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID WHERE " &
                                                    "b.FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                                    "b.Location = " & SQLQuotes(iddlLocation.SelectedValue, DBType.DBStringN) & " AND " &
                                                    "b.Facility LIKE '" & Replace(NZstr(iddlLevel.SelectedValue, ""), "'", "''") & "%'"

        RoomsDataSource.SelectCommand = "SELECT FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, " &
                                            "Location, LastCheck, Details, Target, AdminTarget, BarcodePrintQty " &
                                            "FROM tblFAFacilities WHERE FacilityType = " & SQLQuotes(iddlCategory.SelectedValue, DBType.DBStringN) & " AND " &
                                                "Location = " & SQLQuotes(iddlLocation.SelectedValue, DBType.DBStringN) & " AND " &
                                                "Facility LIKE '" & Replace(NZstr(iddlLevel.SelectedValue, ""), "'", "''") & "%'"
        ' All three keys are stored so Page_Load rebuilds this same three-part filter on later
        ' postbacks.
        ViewState("Category") = iddlCategory.SelectedValue
        ViewState("Location") = iddlLocation.SelectedValue
        ViewState("Level") = iddlLevel.SelectedValue
    End Sub

    Protected Sub rsBookings_AppointmentInsert(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) _
                                                                            Handles rsBookings.AppointmentInsert
        ' Labels are cleared so a message from an earlier action doesn't stay on screen.
        lblError.Text = ""
        lblInfo.Text = ""
        ' The facility comes from the appointment's Facility resource key, read through NZint with
        ' 0 as its default. The subject text is saved as the request comments and the current
        ' login as requester.
        Dim oResFac As Resource = e.Appointment.Resources.GetResourceByType("Facility")
        Dim intFACBID As Integer = NZint(oResFac.Key, 0)
        Dim dtmStart As Date = e.Appointment.Start
        Dim dtmEnd As Date = e.Appointment.End
        Dim dtmRequested As Date = Date.Now
        Dim intRequestedBy As Integer = GetCurrentLoginID()
        Dim strRequestedComments = e.Appointment.Subject


        ' lblError.Text is handed to AddNewFacBookReq along with the booking details. The
        ' scheduler event is not cancelled here.
        AddNewFacBookReq(intFACBID, dtmStart, dtmEnd, dtmRequested, intRequestedBy, strRequestedComments, lblError.Text)
    End Sub

    Protected Sub rsBookings_AppointmentDelete(sender As Object, e As Telerik.Web.UI.SchedulerCancelEventArgs) _
                                                                            Handles rsBookings.AppointmentDelete
        lblError.Text = ""
        lblInfo.Text = ""
        ' Deletes by the appointment's ID, so each scheduler appointment maps to one booking row;
        ' for example, ID 42 gives WHERE FacilityBookingID = 42.
        Dim strQuery As String = "DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID = " & NZint(e.Appointment.ID, 0)
        ' A return of zero or less from ExecSQLNonQuery, read through NZint, is reported as a
        ' failed delete. The message goes straight into the response rather than to lblError.
        If NZint(ExecSQLNonQuery(strQuery, 240, False, ""), 0) <= 0 Then
            Response.Write("Cant delete")
        End If
    End Sub

    Protected Sub rsBookings_AppointmentUpdate(sender As Object, e As Telerik.Web.UI.AppointmentUpdateEventArgs) _
                                                                            Handles rsBookings.AppointmentUpdate
        lblError.Text = ""
        lblInfo.Text = ""
        Dim oResFac As Resource = e.ModifiedAppointment.Resources.GetResourceByType("Facility")
        ' The booking ID comes from the original appointment, while facility, times and subject
        ' come from the modified one. Dragging an appointment to another facility row therefore
        ' moves the booking to that facility.
        Dim intFACBID As Integer = e.Appointment.ID
        ' The resource key is converted to Integer implicitly.
        Dim intFACID As Integer = oResFac.Key
        Dim dtmStart As Date = e.ModifiedAppointment.Start
        Dim dtmEnd As Date = e.ModifiedAppointment.End
        Dim dtmRequested As Date = Date.Now
        Dim intRequestedBy As Integer = GetCurrentLoginID()
        Dim strRequestedComments = e.ModifiedAppointment.Subject

        ' The request time and requester are refreshed to now and the current login on every
        ' update, not kept from the original request.
        UpdateFacBookReq(intFACBID, intFACID, dtmStart, dtmEnd, dtmRequested, intRequestedBy, strRequestedComments, lblError.Text)
    End Sub

    ''' <summary>
    ''' Picks the report query from the same ViewState keys, in the same branch order as Page_Load,
    ''' so the export follows the last filter chosen in the lists.
    ''' </summary>
    Private Sub ExportToExcel()
        Dim dtTemp As New DataTable
        Dim strQuery As String = String.Empty

        If Len(NZstr(ViewState("Category"), "")) > 0 And Len(NZstr(ViewState("Location"), "")) = 0 And Len(NZstr(ViewState("Level"), "")) = 0 Then

            ' This INNER JOIN, unlike the scheduler's outer join, leaves out facilities without
            ' bookings. The subquery adds the requester's display name from vwCtcPRoles, taking
            ' one row where Organisation is null; with no such row, RequestedBy is null.
            strQuery = "SELECT b.Facility, a.DateFrom, a.DateTo, " &
                  "(SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE Organisation IS NULL AND LoginID = a.RequestedBy)RequestedBy, " &
                  "a.RequestDate, a.RequestComments, " &
                  "b.Location, b.FacilityType, b.FacilityStatus, a.ApprovalStatus, a.ProcessedBy, a.ProcessedDate, " &
                  "a.Comments, b.CanAssign, b.AutoApprove, b.LastCheck, " &
                  "b.Details, a.CaseID, a.FacilityID, a.FacilityBookingID, b.Target, b.AdminTarget, b.BarcodePrintQty " &
                  "FROM tblFAFacilityBooking a " &
                  "INNER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID " &
                  "WHERE b.FacilityType = " & SQLQuotes(NZstr(ViewState("Category"), ""), DBType.DBStringN)

        ElseIf Len(NZstr(ViewState("Category"), "")) > 0 And Len(NZstr(ViewState("Location"), "")) > 0 And Len(NZstr(ViewState("Level"), "")) = 0 Then
            strQuery = "SELECT b.Facility, a.DateFrom, a.DateTo, " &
                  "(SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE Organisation IS NULL AND LoginID = a.RequestedBy)RequestedBy, " &
                  "a.RequestDate, a.RequestComments, " &
                  "b.Location, b.FacilityType, b.FacilityStatus, a.ApprovalStatus, a.ProcessedBy, a.ProcessedDate, " &
                  "a.Comments, b.CanAssign, b.AutoApprove, b.LastCheck, " &
                  "b.Details, a.CaseID, a.FacilityID, a.FacilityBookingID, b.Target, b.AdminTarget, b.BarcodePrintQty " &
                  "FROM tblFAFacilityBooking a " &
                  "INNER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID " &
                  "WHERE b.FacilityType = " & SQLQuotes(NZstr(ViewState("Category"), ""), DBType.DBStringN) &
                  " AND b.Location = " & SQLQuotes(NZstr(ViewState("Location"), ""), DBType.DBStringN)
        ElseIf Len(NZstr(ViewState("Category"), "")) > 0 And Len(NZstr(ViewState("Location"), "")) > 0 And Len(NZstr(ViewState("Level"), "")) > 0 Then
            ' The level again acts as a prefix of the facility name, with single quotes doubled to
            ' stay inside the LIKE literal.
            strQuery = "SELECT b.Facility, a.DateFrom, a.DateTo, " &
               "(SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE Organisation IS NULL AND LoginID = a.RequestedBy)RequestedBy, " &
                  "a.RequestDate, a.RequestComments, " &
                  "b.Location, b.FacilityType, b.FacilityStatus, a.ApprovalStatus, a.ProcessedBy, a.ProcessedDate, " &
                  "a.Comments, b.CanAssign, b.AutoApprove, b.LastCheck, " &
                  "b.Details, a.CaseID, a.FacilityID, a.FacilityBookingID, b.Target, b.AdminTarget, b.BarcodePrintQty " &
                  "FROM tblFAFacilityBooking a " &
                  "INNER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID " &
                  "WHERE b.FacilityType = " & SQLQuotes(NZstr(ViewState("Category"), ""), DBType.DBStringN) &
                  " AND b.Location = " & SQLQuotes(NZstr(ViewState("Location"), ""), DBType.DBStringN) &
                  " AND b.Facility LIKE '" & Replace(NZstr(NZstr(ViewState("Level"), ""), ""), "'", "''") & "%'"
        Else
            ' With no filter stored, the export covers bookings that start on the scheduler's
            ' selected day. Time-of-day text is appended in SQL so the range runs from midnight to
            ' 11:59:59 PM of that date.
            strQuery = "SELECT b.Facility, a.DateFrom, a.DateTo, " &
                       "(SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE Organisation IS NULL AND LoginID = a.RequestedBy)RequestedBy, " &
                               "a.RequestDate, a.RequestComments, " &
                               "b.Location, b.FacilityType, b.FacilityStatus, a.ApprovalStatus, a.ProcessedBy, a.ProcessedDate, " &
                               "a.Comments, b.CanAssign, b.AutoApprove, b.LastCheck, " &
                               "b.Details, a.CaseID, a.FacilityID, a.FacilityBookingID, b.Target, b.AdminTarget, b.BarcodePrintQty " &
                               "FROM tblFAFacilityBooking a " &
                               "INNER JOIN tblFAFacilities b ON b.FacilityID = a.FacilityID " &
                  "WHERE DateFrom BETWEEN " & SQLQuotes(rsBookings.SelectedDate, DBType.DBDate) & " + ' 12:00:00 AM' AND " & SQLQuotes(rsBookings.SelectedDate, DBType.DBDate) & " + ' 11:59:59 PM'"
        End If
        ' The table is passed on only when ExecSQLDR's result, read through NZint, is above zero;
        ' otherwise the click produces no file.
        If NZint(ExecSQLDR(strQuery, dtTemp, 240, False, ""), 0) > 0 Then
            SendHTML(dtTemp, "ListOfBookings.xls")
        End If
    End Sub

    ''' <summary>
    ''' The export uses the filter stored in ViewState by the list handlers, not whatever the lists
    ''' show at the moment of the click.
    ''' </summary>
    Protected Sub btnExportExl_Click(sender As Object, e As EventArgs) Handles btnExportExl.Click
        ExportToExcel()
    End Sub
End Class
