' Lets a user pick a module, run and class, then lists, exports and bulk-edits the facility
' bookings linked to that combination. Page_Load fills the facility-type list and the module and
' run lists on the first request. RegenOptions narrows each of those lists by the other's
' selection and rebuilds the class radio list. LoadData then rebuilds the remarks labels and
' rebinds the grid from GenSQL. The sort column and direction are kept in ViewState and appended
' to GenSQL's ORDER BY, so every rebind keeps the user's sort. Each bulk action reads the checked
' grid rows, takes the booking ID from the row's second cell, writes to the database and calls
' LoadData to refresh.
Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iControls
Imports System.Data.SqlClient


Partial Public Class ModuleScheduling
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The error label is cleared before any handler runs, so a handler that fires after Load
    ''' leaves only its own message on the page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""

        ' On the first request the default sort is ascending by start date. RegenOptions is called
        ' with no arguments and nothing selected, so it takes its reset branch and fills both
        ' module and run lists in full.
        If IsPostBack = False Then
            ' Only active facility types are listed, limited to those whose Target or AdminTarget
            ' matches the current login through the two generated conditions, which are OR-ed
            ' together inside one pair of brackets.
            ddlRoomType.SQLString = "SELECT DISTINCT Description, LookupKey FROM tblFAFacilities INNER JOIN tblFALookup ON FacilityType = LookupKey AND LookupCat = 'FACTYPE' AND FacilityStatus = 'A' AND (" & _
                IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "Target") & " OR " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "AdminTarget") & ") ORDER BY Description"
            ddlRoomType.ConnectionString = ConnStr
            ' The prompt item is given an empty value, and ChangeFacTypenCapSelectedMods treats an
            ' empty value as no facility type chosen.
            ddlRoomType.Populate(True, "- Select Fac Type -", "")

            Me.ViewState("Sort") = "DateFrom"
            Me.ViewState("Order") = ""

            RegenOptions()
            LoadData()
        Else
            ' A non-empty hidden value on postback asks for a reload. It is reset first, so a
            ' later postback reloads only if the value is set again.
            If hRefresh.Value <> "" Then
                hRefresh.Value = ""
                LoadData()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Builds one of two query shapes over the same joins and filter. The export shape uses
    ''' spreadsheet-style column headings and has no ORDER BY. The grid shape returns more columns
    ''' and ends with the ViewState sort, for example Sort "DateFrom" plus Order " DESC" gives
    ''' "ORDER BY DateFrom DESC". Wrapping the query as ResTbl lets the sort name any result column
    ''' by its alias. DISTINCT collapses the repeated rows that the module join can give for one
    ''' booking.
    ''' </summary>
    Private Function GenSQL(Optional ByVal ForExport As Boolean = False) As String

        If ForExport Then
            ' The inner REPLACE of '||' must run before the one for '|', so 'M1|A||M2|B' becomes
            ' 'M1, A; M2, B'. In the other order it would give 'M1, A, , M2, B'. RIGHT(...,7)
            ' keeps the time tail, such as ' 9:00AM', of the datetime converted to text.
            Return "SELECT * FROM (SELECT DISTINCT FBB.FacilityBookingID, FBB.StartDateTime AS DateFrom, " & _
                                                       "LEFT(DATENAME(weekday, FBB.StartDateTime), 3) AS [Day], " & _
                                                       "CONVERT(nvarchar(25), RIGHT(FBB.StartDateTime, 7)) + ' - ' + CONVERT(nvarchar(25), RIGHT(FBB.EndDateTime, 7)) AS [Time], " & _
                                                       "FBB.BookingSubType AS [Lesson Type], REPLACE(REPLACE(FB.UDF0, '||', '; '), '|', ', ') AS [Module & Classes], " & _
                                                       "(SELECT DispName FROM tblSecLogins WHERE LoginID = FB.RequestedBy) AS Requestor, FB.RequestComments AS [Req. Remarks], " & _
                                                       "FB.EquipmentRequest AS Equipment, (SELECT Description FROM tblFALookup WHERE LookupCat = N'FACTYPE' AND LookupKey = FB.RoomType) AS FacilityType, " & _
                                                       "FBB.ReqCapacity AS [Req. Capacity], " & _
                                                       "FBB.FacilityCode AS [Facility Code], (SELECT Description FROM tblFALookup WHERE LookupCat = N'FBStatus' AND LookupKey = FBB.ApprovalStatus) AS [Status], " & _
                                                       "ISNULL(dbo.fnFA_GetFacBookClash_All(FBB.FacilityBookingID),'') AS Conflicts, FB.ModifiedBy, FBB.ModifiedDate " & _
                                                       "FROM vwFAFacBookBase FBB INNER JOIN tblFAFacilityBooking FB ON FBB.FacilityBookingID = FB.FacilityBookingID " & _
                                                       "INNER JOIN tblFAFacilityBookingModules FBM ON FBB.FacilityBookingID = FBM.FacilityBookingID WHERE FBM.ModuleCode = " & _
                                                       SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN) & " AND FBM.RunCode = " & _
                                                       SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN) & " AND FBM.ClassCode = " & _
                                                       SQLQuotes(rblClass.SelectedValue, DBType.DBStringN) & ") ResTbl"
        Else
            ' The grid's bound columns and DataKeys depend on these aliases, such as BookingDay,
            ' BookingTime, LessonType and Status. Renaming one here means changing the grid markup
            ' to match.
            Return "SELECT * FROM (SELECT DISTINCT FBB.FacilityBookingID, FBB.FacilityID, FBB.StartDateTime AS DateFrom, LEFT(DATENAME(weekday, FBB.StartDateTime), 3) AS BookingDay, " & _
                                                       "CONVERT(nvarchar(25), RIGHT(FBB.StartDateTime, 7)) + ' - ' + CONVERT(nvarchar(25), RIGHT(FBB.EndDateTime, 7)) AS BookingTime, FBB.EndDateTime AS DateTo, " & _
                                                       "(SELECT DispName FROM tblSecLogins WHERE LoginID = FB.RequestedBy) AS Requestor, FB.RequestComments, " & _
                                                       "(SELECT Description FROM tblFALookup WHERE LookupCat = N'FBStatus' AND LookupKey = FBB.ApprovalStatus) AS [Status], FB.Comments, FBB.BookingSubType AS LessonType, FB.UDF2, FB.UDF3, FB.UDF4, " & _
                                                       "FB.UDF5, FB.UDF6, FB.UDF7, (SELECT Description FROM tblFALookup WHERE LookupCat = N'FACTYPE' AND LookupKey = FB.RoomType) AS FacilityType, " & _
                                                       "FBB.ReqCapacity AS Capacity, FB.Purpose, FB.EquipmentRequest AS Equipment, " & _
                                                       "FB.SetupTime, FB.TeardownTime, FB.BookingType, FB.ModifiedBy, FBB.ModifiedDate, d.Facility, d.FacilityStatus, ISNULL(dbo.fnFA_GetFacBookClash_All(FBB.FacilityBookingID),'') AS Conflicts " & _
                                                       "FROM vwFAFacBookBase FBB INNER JOIN tblFAFacilityBooking FB ON FBB.FacilityBookingID = FB.FacilityBookingID " & _
                                                       "INNER JOIN tblFAFacilityBookingModules FBM ON FBB.FacilityBookingID = FBM.FacilityBookingID " & _
                                                       "INNER JOIN tblFAFacilities d ON FBB.FacilityID = d.FacilityID " & _
                                                       "WHERE FBM.ModuleCode = " & _
                                                       SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN) & " AND FBM.RunCode = " & _
                                                       SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN) & " AND FBM.ClassCode = " & _
                                                       SQLQuotes(rblClass.SelectedValue, DBType.DBStringN) & ") ResTbl ORDER BY " & Me.ViewState("Sort") & Me.ViewState("Order")
        End If

    End Function

    ''' <summary>
    ''' Shows or hides the action controls depending on whether a class is chosen, then builds the
    ''' module remarks, the scheduled-time summary and the grid. It is called after every selection
    ''' change, sort and bulk action.
    ''' </summary>
    Private Sub LoadData()

        lblModRemarks.Text = ""
        lblSchedRemarks.Text = ""

        ' A class can only be chosen once both module and run are set, so a class selection here
        ' means all three filters are set.
        If Len(NZStr(rblClass.SelectedValue, "")) > 0 Then
            btnAddSched.Visible = True
            btnAssign.Visible = True
            lbl1.Visible = True
            lbl2.Visible = True
            scbtnDel.Visible = True
            scbtnUnassign.Visible = True
            btnExport.Visible = True
            scbtnChgFTnCap.Visible = True
            ddlRoomType.Visible = True
            txtCapacity.Visible = True
        Else
            lblError.Text = "Please select a Module, Run & Class to begin."
            btnAddSched.Visible = False
            btnAssign.Visible = False
            lbl1.Visible = False
            lbl2.Visible = False
            scbtnDel.Visible = False
            scbtnUnassign.Visible = False
            btnExport.Visible = False
            scbtnChgFTnCap.Visible = False
            ddlRoomType.Visible = False
            txtCapacity.Visible = False

            ' Binding an empty string clears the grid's rows.
            dgBookings.DataSource = ""
            dgBookings.DataBind()
            lblInfo.Visible = True
            lblInfo.Text = "<br>No records found."
        End If

        Dim strRemarks As String = String.Empty
        ' The module remarks depend only on module and run, so they show even before a class is
        ' picked.
        Dim SQL As String = "SELECT BookingRemarks FROM tblFAModulesLookup WHERE ModuleCode = " & SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN) & " AND RunCode = " & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN)
        strRemarks = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        If Len(Trim(strRemarks)) > 0 Then
            lblModRemarks.Text = strRemarks
        End If

        Dim dt As DataTable = Nothing
        Dim prevStatus As String = ""
        ' The innermost query gives one row per booking with its length in seconds. The middle
        ' query sums those seconds per UDF1 and status. For example, 5400 + 3600 = 9000 s gives
        ' 9000/3600 = 2 hours and (9000 % 3600)/60 = 30 minutes, shown as "UDF1: 2 Hours and 30
        ' Minutes". A total under one hour falls to the ELSE branch and gives ''.
        Dim strSQL As String = "SELECT ApprovalStatus, UDF1 + ': ' + " & _
                                "CASE WHEN (y.Hours > 0 AND y.Minutes > 0) THEN CONVERT(nvarchar(25), y.Hours) + ' Hours and ' + CONVERT(nvarchar(25), y.Minutes) + ' Minutes' " & _
                                "WHEN (y.Hours > 0) THEN CONVERT(nvarchar(25), y.Hours) + ' Hours' " & _
                                "ELSE '' END ScheduledTime " & _
                            "FROM " & _
                                "(" & _
                                    "SELECT ApprovalStatus, UDF1, SUM(x.TimeDiff) / 3600 AS [Hours], (SUM(x.TimeDiff) % 3600) / 60 AS [Minutes] " & _
                                    "FROM " & _
                                    "(" & _
                                        "SELECT DISTINCT c.ApprovalStatus, c.UDF1, c.FacilityBookingID, " & _
                                            " FBB.StartDateTime AS DateFrom, " & _
                                            "FBB.EndDateTime AS DateTo, " & _
                                            "CONVERT(int, DATEDIFF(s, FBB.StartDateTime, FBB.EndDateTime)) AS TimeDiff " & _
                                        "FROM tblFAFacilityBookingModules a " & _
                                            "INNER JOIN tblFAFacilityBooking c ON a.FacilityBookingID = c.FacilityBookingID " & _
                                            "INNER JOIN vwFAFacBookBase FBB ON c.FacilityBookingID = FBB.FacilityBookingID " & _
                                        "WHERE " & _
                                            "a.ModuleCode = " & SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN) & " AND " & _
                                            "a.RunCode = " & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN) & " AND " & _
                                            "a.ClassCode = " & SQLQuotes(rblClass.SelectedValue, DBType.DBStringN) & _
                                    ") x " & _
                                    "GROUP BY UDF1, ApprovalStatus " & _
                                ") y ORDER BY ApprovalStatus, ScheduledTime"
        ' Rows come ordered by ApprovalStatus, so each status heading is written once, when the
        ' status first changes. Every heading after the first starts on a new line.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            For Each dr As DataRow In dt.Rows
                If prevStatus <> NZStr(dr("ApprovalStatus"), "") Then
                    prevStatus = NZStr(dr("ApprovalStatus"), "")

                    Select Case prevStatus
                        Case "A"
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "Approved"
                        Case "C"
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "Cancelled"
                        Case "D"
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "Rejected"
                        Case "L"
                            ' Planning and Pending are the two statuses shown in red, here and in
                            ' the grid's status cell.
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "<span style=""color:Red"">Planning</span>"
                        Case "P"
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "<span style=""color:Red"">Pending</span>"
                        Case Else
                            lblSchedRemarks.Text &= IIf(Len(lblSchedRemarks.Text) > 0, vbCrLf, "") & "Other"
                    End Select
                End If

                ' Each row's time text is added after its status heading. It is red under Planning
                ' or Pending.
                Select Case prevStatus
                    Case "L", "P"
                        lblSchedRemarks.Text &= " <span style=""color:Red"">" & NZStr(dr("ScheduledTime"), "") & "</span>"
                    Case Else
                        lblSchedRemarks.Text &= " " & NZStr(dr("ScheduledTime"), "")
                End Select
            Next
        End If

        Dim dtBookings As New DataTable

        strSQL = GenSQL()

        ' The grid is bound only when the query returns rows. Otherwise it is cleared and the
        ' no-records message is shown.
        If NZInt(ExecSQLDR(strSQL, dtBookings, 240, False, ""), 0) > 0 Then
            dgBookings.DataSource = dtBookings
            dgBookings.DataBind()

        Else
            dgBookings.DataSource = ""
            dgBookings.DataBind()
            lblInfo.Visible = True
            lblInfo.Text = "<br>No records found."
        End If
    End Sub

    ''' <summary>
    ''' The header checkbox calls the client-side SelectAll with its own ClientID. In data rows, the
    ''' status text is read from the fifteenth cell. Reordering the grid's columns in the markup
    ''' changes which cell is tested and coloured.
    ''' </summary>
    Private Sub dgBookings_ItemDataBound(sender As System.Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBookings.ItemDataBound

        Select Case e.Item.ItemType
            'Control only selects from the check box in the header of the grid (after the control has populated)
            Case ListItemType.Header
                Dim cbxSelectAll As CheckBox = CType(e.Item.FindControl("cbxSelectAll"), CheckBox)
                cbxSelectAll.Attributes.Add("onclick", "javascript:SelectAll('" + cbxSelectAll.ClientID + "')")

            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim btnViewConflicts As RedirectLinkButton = CType(e.Item.FindControl("rlbConflicts"), RedirectLinkButton)

                '' Modify Booking Status Display text AFTER coumns been populated
                If InStr(e.Item.Cells(14).Text, "Pending") > 0 Or InStr(e.Item.Cells(14).Text, "Planning") > 0 Then
                    e.Item.Cells(14).ForeColor = System.Drawing.Color.Red
                End If

        End Select
    End Sub

    ''' <summary>
    ''' EditCommand opens the booking form in a popup for the row's DataKey, passing the command
    ''' argument as BKType. The script key includes the booking ID, so each booking's popup
    ''' registers as a separate block.
    ''' </summary>
    Private Sub dgBookings_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgBookings.ItemCommand
        Select Case e.CommandName
            Case "EditCommand"
                ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "EditBooking" & dgBookings.DataKeys(e.Item.ItemIndex), sqlFAMgmtFunctions.JSPopupWindowCall("BookingRequestForm.aspx?BKID=" & dgBookings.DataKeys(e.Item.ItemIndex) & "&BKType=" & e.CommandArgument, "EditBooking" & dgBookings.DataKeys(e.Item.ItemIndex), 800, 630, True, True), True)

            Case Else
                ' Do nothing

        End Select
    End Sub

    ''' <summary>
    ''' The script is written straight into the response. Only the module and run go to the
    ''' add-schedule page, not the class.
    ''' </summary>
    Protected Sub btnAddSched_Click(sender As System.Object, e As System.EventArgs) Handles btnAddSched.Click
        HttpContext.Current.Response.Write("<script>" & IGWebAppSecure.Main.JSPopupWindowCall("../Facility/ModuleAddSchedule.aspx?MC=" & NZStr(ddlModule.SelectedValue, "") & "&MR=" & NZStr(ddlRun.SelectedValue, ""), "AddScheduleMC=" & NZStr(ddlModule.SelectedValue, "") & "MR=" & NZStr(ddlRun.SelectedValue, ""), 790, 500, True, True, True, True) & "</script>")
    End Sub

    Protected Sub scbtnDel_Click(sender As System.Object, e As System.EventArgs) Handles scbtnDel.Click
        DelSelectedMods()
    End Sub

    Protected Sub btnAssign_Click(sender As System.Object, e As System.EventArgs) Handles btnAssign.Click
        ' The assign page gets module, run and class as MC, RC and CC, and the window name is
        ' built from the same three values.
        HttpContext.Current.Response.Write("<script>" & IGWebAppSecure.Main.JSPopupWindowCall("../Facility/ModuleAssignFacility.aspx?MC=" & NZStr(ddlModule.SelectedValue, "") & "&RC=" & NZStr(ddlRun.SelectedValue, "") & "&CC=" & NZStr(rblClass.SelectedValue, ""), "AssignFacilitiesMC=" & NZStr(ddlModule.SelectedValue, "") & "RC=" & NZStr(ddlRun.SelectedValue, "") & "CC=" & NZStr(rblClass.SelectedValue, ""), 900, 600, False, True, True, True) & "</script>")
    End Sub

    Protected Sub scbtnUnassign_Click(sender As System.Object, e As System.EventArgs) Handles scbtnUnassign.Click
        UnassignSelectedMods()
    End Sub

    Protected Sub scbtnChgFTnCap_Click(sender As System.Object, e As System.EventArgs) Handles scbtnChgFTnCap.Click
        ChangeFacTypenCapSelectedMods()
    End Sub

    ''' <summary>
    ''' For each checked row, the facility is cleared to 0 and the status set to 'L', which is shown
    ''' as Planning, so the booking must be placed again. The grid is reloaded once, after all rows
    ''' are written.
    ''' </summary>
    Private Sub UnassignSelectedMods()
        Dim chk As CheckBox
        Dim FBID As Integer
        Dim SQL As String
        For Each rowItem As DataGridItem In dgBookings.Items

            chk = CType(rowItem.FindControl("cbxSelect"), CheckBox)
            FBID = NZInt(rowItem.Cells(1).Text, 0)
            If chk.Checked = True Then
                SQL = "UPDATE tblFAFacilityBooking SET FacilityID = 0, ApprovalStatus = N'L' WHERE FacilityBookingID =" & NZInt(FBID, 0)

                ExecSQLNonQuery(SQL, 240, False, "")
            End If
        Next
        LoadData()
    End Sub

    ''' <summary>
    ''' The status is read again from the database, not from the grid text. A booking still in 'L'
    ''' is deleted outright. Any other booking is sent to UserUpdateFacBookStatus with 'C', the code
    ''' shown as Cancelled, so its record stays.
    ''' </summary>
    Private Sub DelSelectedMods()
        Dim chk As CheckBox
        Dim FBID As Integer
        Dim SQL As String
        For Each rowItem As DataGridItem In dgBookings.Items
            chk = CType(rowItem.FindControl("cbxSelect"), CheckBox)
            FBID = NZInt(rowItem.Cells(1).Text, 0)

            If chk.Checked = True Then
                Dim BookingStatus As String = UCase(NZStr(ExecSQLScalar("SELECT ApprovalStatus FROM tblFAFacilityBooking WHERE FacilityBookingID =" & FBID, 240, False, ""), ""))
                If BookingStatus = "L" Then
                    SQL = "DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID=" & FBID

                    ExecSQLNonQuery(SQL, 240, False, "")
                Else
                    Call UserUpdateFacBookStatus(FBID, "C", lblError.Text)
                End If
            End If
        Next

        LoadData()

    End Sub

    ''' <summary>
    ''' Changes the facility type and/or the required capacity of each checked booking. If the
    ''' booking's current facility still fits, the booking keeps it. If not, it goes back to
    ''' unassigned Planning.
    ''' </summary>
    Private Sub ChangeFacTypenCapSelectedMods()

        Dim chk As CheckBox
        Dim FBID As Integer
        Dim UpdFldFull As String
        Dim UpdFldRes As String
        Dim UpdSQL As String
        Dim WhereClause As String

        ' At least one of a chosen type or a numeric capacity is required. This also guarantees
        ' UpdFldFull gets at least one field, so the SET list built below is never empty.
        If Len(ddlRoomType.SelectedValue) > 0 Or (IsNumeric(txtCapacity.Text) And Len(txtCapacity.Text) > 0) Then

            For Each rowItem As DataGridItem In dgBookings.Items
                chk = CType(rowItem.FindControl("cbxSelect"), CheckBox)
                FBID = NZInt(rowItem.Cells(1).Text, 0)

                If chk.Checked = True Then
                    WhereClause = ""
                    UpdFldFull = ""
                    UpdFldRes = ""
                    ' The update that keeps the room runs only when the booking already has this
                    ' room type, so writing it there changes nothing but keeps its SET list from
                    ' being empty when no capacity is given.
                    If Len(ddlRoomType.SelectedValue) > 0 Then
                        ' The EXISTS test passes only when the current facility already has the
                        ' chosen room type.
                        WhereClause &= " AND FB.RoomType = " & SQLQuotes(ddlRoomType.SelectedValue, DBType.DBStringN)
                        AddUpdField(UpdFldFull, ddlRoomType.SelectedValue, "RoomType", DBType.DBStringN, False)
                        AddUpdField(UpdFldRes, ddlRoomType.SelectedValue, "RoomType", DBType.DBStringN, False)

                    End If


                    If IsNumeric(txtCapacity.Text) And Len(txtCapacity.Text) > 0 Then
                        ' The test also needs the current facility's Capacity to be at least the
                        ' requested seats. For example, asking for 30 in a room of 25 fails the
                        ' test, so the booking is reset.
                        WhereClause &= " AND F.Capacity >= " & SQLQuotes(txtCapacity.Text, DBType.DBNumeric)
                        AddUpdField(UpdFldFull, txtCapacity.Text, "SeatingCapacity", DBType.DBNumeric, False)
                        AddUpdField(UpdFldRes, txtCapacity.Text, "SeatingCapacity", DBType.DBNumeric, False)
                    End If

                    ' The fallback update adds FacilityID 0 and status 'L', the same unassigned
                    ' state that UnassignSelectedMods writes.
                    AddUpdField(UpdFldRes, 0, "FacilityID", DBType.DBNumeric, False)
                    AddUpdField(UpdFldRes, "L", "ApprovalStatus", DBType.DBStringN, False)

                    ' The INNER JOIN to the facilities table means a booking with FacilityID 0 or
                    ' with no matching facility never passes EXISTS, so it always takes the
                    ' fallback update.
                    UpdSQL = "IF EXISTS (SELECT NULL " & _
                                        "FROM tblFAFacilityBooking FB " & _
                                        "INNER JOIN tblFAFAcilities F ON FB.FacilityID = F.FacilityID " & _
                                        "WHERE FB.FacilityBookingID = " & NZInt(FBID, 0) & WhereClause & _
                                        ") " & _
                             "UPDATE tblFAFacilityBooking SET " & _
                                        UpdFldFull & _
                                        " WHERE FacilityBookingID =" & NZInt(FBID, 0) & " " & _
                             "ELSE " & _
                             "UPDATE tblFAFacilityBooking SET " & _
                                        UpdFldRes & _
                                        " WHERE FacilityBookingID =" & NZInt(FBID, 0)

                    ExecSQLNonQuery(UpdSQL, 240, False, "")

                End If
            Next

            LoadData()
        Else
            lblError.Text = "Please select a Facility Type or enter in a Capacity to change for the selected bookings."
            ' On this path the grid is not reloaded, so the rows and their checkboxes stay as the
            ' user left them.
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' The class list is always emptied first. The branch taken depends on which of module and run
    ''' are set. Reset or neither set fills both lists in full. Only one set narrows the other list
    ''' to matching codes. When both are set, only the list flagged by RegenModule or RegenRun is
    ''' rebuilt, and its previous choice is selected again. The class list is rebuilt only in that
    ''' last branch.
    ''' </summary>
    Private Sub RegenOptions(Optional ByVal Reset As Boolean = False, Optional ByVal RegenModule As Boolean = False, Optional ByVal RegenRun As Boolean = False)

        rblClass.ClearSelection()
        rblClass.Items.Clear()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' If both Module and Run not been selected
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''    
        If Reset Or (Len(ddlModule.SelectedValue) = 0 And Len(ddlRun.SelectedValue) = 0) Then

            ddlRun.ConnectionString = ConnStr
            ddlRun.ClearSelection()
            ddlRun.SQLString = "SELECT DISTINCT RunCode FROM tblFAModulesLookup"
            ddlRun.Populate(True, "- Select Run -", "")

            ddlModule.ConnectionString = ConnStr
            ddlModule.ClearSelection()
            ddlModule.SQLString = "SELECT DISTINCT ModuleCode FROM tblFAModulesLookup"
            ddlModule.Populate(True, "- Select Module -", "")


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '' If only Module has been selected
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ElseIf Len(ddlModule.SelectedValue) > 0 And Len(ddlRun.SelectedValue) = 0 Then

            ddlRun.ConnectionString = ConnStr
            ddlRun.ClearSelection()
            ddlRun.SQLString = "SELECT DISTINCT RunCode FROM tblFAModulesLookup WHERE ModuleCode=" & SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN)
            ddlRun.Populate(True, "- Select Run -", "")


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '' If only Run has been selected
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ElseIf Len(ddlModule.SelectedValue) = 0 And Len(ddlRun.SelectedValue) > 0 Then

            ddlModule.ConnectionString = ConnStr
            ddlModule.ClearSelection()
            ddlModule.SQLString = "SELECT DISTINCT ModuleCode FROM tblFAModulesLookup WHERE RunCode=" & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN)
            ddlModule.Populate(True, "- Select Module -", "")

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Else
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '' If BOTH Module and Run has been selected
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(ddlModule.SelectedValue) > 0 And Len(ddlRun.SelectedValue) > 0 Then
                Dim selCD As String

                ' Both flags are tested in turn, so at most one list is rebuilt per call, with
                ' RegenModule taking priority.
                If RegenModule Then
                    selCD = ddlModule.SelectedValue

                    ddlModule.ConnectionString = ConnStr
                    ddlModule.ClearSelection()
                    ddlModule.SQLString = "SELECT DISTINCT ModuleCode FROM tblFAModulesLookup WHERE RunCode=" & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN)
                    ddlModule.Populate(True, "- Select Module -", "")
                    ' This selects again the code the user had, which ClearSelection and Populate
                    ' removed.
                    AssignDDL(selCD, ddlModule, False, "", 0, True)

                ElseIf RegenRun Then
                    selCD = ddlRun.SelectedValue
                    ddlRun.ConnectionString = ConnStr
                    ddlRun.ClearSelection()
                    ddlRun.SQLString = "SELECT DISTINCT RunCode FROM tblFAModulesLookup WHERE ModuleCode=" & SQLQuotes(ddlModule.SelectedValue, DBType.DBStringN)
                    ddlRun.Populate(True, "- Select Run -", "")
                    AssignDDL(selCD, ddlRun, False, "", 0, True)

                End If


                ' After a rebuild, the classes are loaded only if both selections are still
                ' non-empty. If the earlier value is missing from the rebuilt list and the
                ' selection ends up empty, the class list stays empty.
                If (Not RegenModule And Not RegenRun) Or (Len(ddlModule.SelectedValue) > 0 And Len(ddlRun.SelectedValue) > 0) Then
                    rblClass.DataSource = GetClassTbl(ddlModule.SelectedValue, ddlRun.SelectedValue)
                    rblClass.DataBind()
                    ' AutoPostBack makes picking a class post back at once, which runs
                    ' rblClass_SelectedIndexChanged and LoadData.
                    rblClass.AutoPostBack = True
                End If

            End If

        End If

    End Sub

    Protected Sub ddlModule_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlModule.SelectedIndexChanged

        ' A module change rebuilds the run list for the new module, and keeps the run choice when
        ' it is still listed.
        RegenOptions(False, False, True)
        LoadData()

    End Sub

    Protected Sub ddlRun_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlRun.SelectedIndexChanged

        ' A run change rebuilds the module list for the new run, and keeps the module choice when
        ' it is still listed.
        RegenOptions(False, True, False)
        LoadData()

    End Sub

    Protected Sub rblClass_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rblClass.SelectedIndexChanged
        LoadData()
    End Sub


    ''' <summary>
    ''' Splits the comma-separated Classes text of the module and run into a one-column table.
    ''' Entries are trimmed and blank ones skipped, so "A, B,,C " gives A, B, C. When there is no
    ''' class text, it returns Nothing and the class list stays empty.
    ''' </summary>
    Private Function GetClassTbl(ByVal MC As String, ByVal MR As String) As DataTable
        GetClassTbl = Nothing

        Dim lstClass As String = NZStr(ExecSQLScalar("SELECT Classes FROM tblFAModulesLookup WHERE ModuleCode=" & SQLQuotes(MC, DBType.DBStringN) & " AND RunCode=" & SQLQuotes(MR, DBType.DBStringN), 240, False, ""), "")
        If Len(lstClass) > 0 Then
            Dim tblClass As New DataTable
            tblClass.Columns.Add("ClassID")
            Dim tblClassRow As DataRow = Nothing
            Dim arrClass() As String = Split(lstClass, ",")
            For i As Integer = LBound(arrClass) To UBound(arrClass)
                If Len(Trim(arrClass(i))) > 0 Then
                    tblClassRow = tblClass.NewRow
                    tblClassRow("ClassID") = Trim(arrClass(i))
                    tblClass.Rows.Add(tblClassRow)
                End If
            Next
            Return tblClass
        End If
    End Function


    ''' <summary>
    ''' Uses the export form of GenSQL, which has no ORDER BY. The file name is built from the
    ''' module, run and class codes.
    ''' </summary>
    Protected Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        Dim dt As DataTable = Nothing

        Dim strSQL As String = GenSQL(True)
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            ' Export the scheduled module to Excel.
            SendHTML(dt, ddlModule.SelectedValue & " " & ddlRun.SelectedValue & " " & rblClass.SelectedValue & ".xls")
        Else
            lblError.Text = "Nothing to export!"
        End If
    End Sub

    ''' <summary>
    ''' Clicking the column already sorted switches between ascending ("") and " DESC". Clicking a
    ''' new column starts ascending. The leading space in " DESC" is needed because Order is joined
    ''' straight after the column name in GenSQL.
    ''' </summary>
    Private Sub dgBookings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgBookings.SortCommand
        If Me.ViewState("Sort") = e.SortExpression Then
            Me.ViewState("Order") = IIf(Me.ViewState("Order") = "", " DESC", "")
        Else
            Me.ViewState("Sort") = e.SortExpression
            Me.ViewState("Order") = ""
        End If

        LoadData()
    End Sub

    Protected Sub lbReset_Click(sender As Object, e As EventArgs) Handles lbReset.Click
        ' Reset fills both lists in full and empties the class list. LoadData then hides the
        ' actions and asks the user to choose a module, run and class.
        RegenOptions(True)
        LoadData()
    End Sub
End Class
