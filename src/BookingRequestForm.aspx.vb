Imports FacAssetKeyGen
Imports iContact.iContact
Imports iControls.iControlsFunctions
Imports IGWebAppSecure.Main

''' <summary>
''' Code-behind for the facility booking request page: it reads the booking from the query string,
''' fills the form, and on postback validates and saves one booking or a repeating series. It can
''' also approve or reject a booking.
''' </summary>
Public Class BookingRequestForm
    Inherits System.Web.UI.Page
#Region "Variables"
    ''' <summary>
    ''' Read from BKType on every request, with "M" as the default. "E" sends the user to
    ''' ExamBooking.aspx, "M" shows the user contact rows, and the value is passed to
    ''' GetUserPermissionLevel and CheckBooking.
    ''' </summary>
    Private BookingType As String
    ''' <summary>
    ''' Zero means a new request. SaveData replaces it with the id returned by AddNewFacBookReq3.
    ''' RepeatSaveData sets it back to 0 before each occurrence so that every occurrence is inserted
    ''' as a separate booking.
    ''' </summary>
    Private BookingID As Integer
    ''' <summary>
    ''' Used only by LoadData to prefill the form from another booking. BookingID stays 0 in that
    ''' case, so saving inserts a new record rather than updating the source.
    ''' </summary>
    Private DupBookingID As Integer
#End Region

#Region "Page Event"
    ''' <summary>
    ''' Plain fields do not survive postbacks, so the booking type and ids are read from the query
    ''' string on every request. Controls are populated and loaded only on the first request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Validation and save routines append to lblError with &=, so it must start empty on each
        ' request.
        lblError.Text = ""
        txtDate.xDateTimeFormatInfo = DTFI
        txtDateTo.xDateTimeFormatInfo = DTFI
        If Len(Request.QueryString("BKType")) > 0 Then
            BookingType = Request.QueryString("BKType")
        Else
            BookingType = "M"
        End If

        If Len(Request.QueryString("BKID")) > 0 Then
            BookingID = NZInt(Request.QueryString("BKID"))
        End If
        If Len(Request.QueryString("DBKID")) > 0 Then
            DupBookingID = NZInt(Request.QueryString("DBKID"))
        End If

        ' Exam bookings are handled by another page. BKID is passed when editing; otherwise DBKID
        ' is passed, which may be 0.
        If BookingType = "E" Then
            Response.Redirect("ExamBooking.aspx?" & IIf(BookingID > 0, "BKID=" & BookingID, "DBKID=" & DupBookingID))
            Exit Sub
        Else
            ' On postback the lists and text boxes keep their values from view state. Repopulating
            ' them here would wipe out what the user entered.
            If Not IsPostBack Then
                hBookingID.Value = BookingID

                ddlArea.ConnectionString = ConnStr
                ddlArea.Populate(False)

                ddlPurpose.ConnectionString = ConnStr
                ' "_" is the value of the placeholder item. DataOk treats "_" or an empty value as
                ' no purpose chosen, unless free text is entered in txtPurpose.
                ddlPurpose.Populate(True, "-- Please Select --", "_")

                rblBKType.ConnectionString = ConnStr
                rblBKType.Populate(False)
                AssignDDL(BookingType, rblBKType, False, , , True)

                ' Each date, time, area, room type and capacity control calls the same client
                ' function ResetFacilityID when it changes. The purpose list calls
                ' PurposeTBShowHide instead.
                txtDate.xOnChangeFunctionName = "ResetFacilityID"

                ddlFromHH.Attributes.Add("onChange", "ResetFacilityID();")
                ddlFromMM.Attributes.Add("onChange", "ResetFacilityID();")
                ddlTillHH.Attributes.Add("onChange", "ResetFacilityID();")
                ddlTillMM.Attributes.Add("onChange", "ResetFacilityID();")
                ddlArea.Attributes.Add("onChange", "ResetFacilityID();")
                ddlArea.Attributes.Add("onChange", "ResetFacilityID();")
                ddlRoomType.Attributes.Add("onChange", "ResetFacilityID();")
                txtCapacity.Attributes.Add("onChange", "ResetFacilityID();")
                ddlPurpose.Attributes.Add("onChange", "PurposeTBShowHide();")

                ' Runs after the lists are populated, because LoadData selects items in them
                ' through AssignDDL.
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' LoadData passes BookingID &gt; 0, so the reject button appears only when an existing booking
    ''' is opened.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)
        btnReject.Visible = bEnable
    End Sub

    ''' <summary>
    ''' Sets row visibility from the caller's permission level and the selected booking type. Level
    ''' 1 shows the admin rows and hides the terms row. Type "M" shows the user detail rows. Block
    ''' type "B", or a new booking at level 1, shows the end date. DataOk reads this visibility, so
    ''' this must run before validation.
    ''' </summary>
    Private Sub ToggleBKType()
        Dim bUserLevel As Boolean = (GetUserPermissionLevel(GetFacilityID(txtFacID.Text), BookingType) = 1)
        Dim bUser As Boolean = (rblBKType.SelectedValue = "M")
        Dim bBlock As Boolean = (rblBKType.SelectedValue = "B")
        ' Repeat options are offered only for new bookings by a level 1 user. An existing booking
        ' is always edited as a single record.
        Dim bRepeatTime As Boolean = ((BookingID <= 0) And bUserLevel)

        trTNC.Visible = Not bUserLevel

        trSUTD.Visible = bUserLevel
        trUserDetails.Visible = bUser
        trUserTitle.Visible = trUserDetails.Visible
        ' The admin section's number moves up from 3 to 2 when the user section is hidden.
        If trUserTitle.Visible Then
            lblAdTitleNo.Text = 3
        Else
            lblAdTitleNo.Text = 2
        End If
        trADTitle.Visible = bUserLevel
        trADAction.Visible = bUserLevel
        trUserOption.Visible = Not trADAction.Visible
        trNSAction.Visible = (Not trUserOption.Visible) And (Not trADAction.Visible)

        trBDay.Visible = bRepeatTime
        trBRepeat.Visible = bRepeatTime
        If bBlock Or bRepeatTime Then
            lblDateFrom.Text = " From"
        Else
            lblDateFrom.Text = ""
        End If

        lblDateTo.Visible = bBlock Or bRepeatTime

        txtDateTo.Visible = bBlock Or bRepeatTime
        ' When the end date box is shown but empty, it gets the start date, so the range defaults
        ' to one day.
        If txtDateTo.Visible And txtDateTo.xIsEmpty Then
            txtDateTo.xDate = txtDate.xDate
        Else
            If Not txtDate.Visible Then
                txtDateTo.xDate = Nothing
            End If
        End If

        ' On the first load, if the admin remarks box is hidden, any stored remarks are added to
        ' lblMsg so that they are still displayed.
        If Not txtAdminRemarks.Visible And Not IsPostBack Then
            lblMsg.Text &= IIf(Len(txtAdminRemarks.Text) > 0, "<br>" & txtAdminRemarks.Text, "")
        End If
    End Sub

    ''' <summary>
    ''' Fills the form from an existing or duplicated booking, or from the Fac and DateFrom query
    ''' values for a new one. It then sets default times, the button caption and the requestor, and
    ''' enables the reject button.
    ''' </summary>
    Private Sub LoadData()
        ' BookingID wins over DupBookingID. When both are 0, the new-request branch runs.
        Dim BkID As Integer = IIf(BookingID > 0, BookingID, DupBookingID)
        Dim sql As String
        Dim Requestor As Integer
        If BkID > 0 Then
            Dim dt As New DataTable, r As DataRow
            ' BkID is an Integer, so the concatenation produces a numeric literal in the WHERE
            ' clause.
            sql = "SELECT FacilityID, RequestedBy, DateFrom, DateTo, RequestComments, ApprovalStatus, Comments, BookingTitle, RoomType , SeatingCapacity , Purpose, EquipmentRequest, SetupTime , TeardownTime ,BookingType, Area " & _
                        "   FROM tblFAFacilityBooking WHERE FacilityBookingID = " & BkID
            If ExecSQLDR(sql, dt) > 0 Then
                r = dt.Rows(0)
                ' The stored type is checked again, so an exam booking opened with a different
                ' BKType still goes to the exam page.
                If NZStr(r("BookingType"), "") = "E" Then
                    Response.Redirect("ExamBooking.aspx?" & IIf(BookingID > 0, "BKID=" & BookingID, "DBKID=" & DupBookingID))
                    Exit Sub
                Else
                    ViewState("Status") = NZStr(r("ApprovalStatus"), "")
                    Requestor = NZInt(r("RequestedBy"), 0)
                    Dim DateFrom As DateTime = NZDate(r("DateFrom"), Nothing)
                    Dim DateTo As DateTime = NZDate(r("DateTo"), Nothing)
                    Dim SetupTime As Integer = NZInt(r("SetupTime"), 0)
                    Dim TeardownTime As Integer = NZInt(r("TeardownTime"), 0)
                    ' The stored range includes setup and teardown minutes, so it is shifted
                    ' inward to show the event times. For example, a stored 09:00–12:00 with setup
                    ' 30 and teardown 15 shows as 09:30–11:45. The submit and approve handlers
                    ' reverse this shift.
                    DateFrom = DateAdd(DateInterval.Minute, SetupTime, DateFrom)
                    DateTo = DateAdd(DateInterval.Minute, -TeardownTime, DateTo)
                    txtDate.xDate = DateFrom
                    txtDateTo.xDate = DateTo

                    SetTimeDDL(DateFrom, DateTo)

                    AssignDDL(SetupTime, ddlSetupTime)
                    AssignDDL(TeardownTime, ddlTeardownTime)

                    AssignDDL(NZStr(r("Area"), ""), ddlArea, True)

                    txtTitle.Text = NZStr(r("BookingTitle"), "")
                    AssignDDL(NZStr(r("RoomType"), ""), ddlRoomType, True)
                    txtCapacity.Text = NZInt(r("SeatingCapacity"), 0)
                    txtRemarks.Text = NZStr(r("RequestComments"), "")
                    Dim Purpose As String = NZStr(r("Purpose"), "")
                    AssignDDL(Purpose, ddlPurpose)
                    ' If the stored purpose matches no list item, it was typed as free text. The
                    ' list is cleared and the text goes into txtPurpose.
                    If ddlPurpose.SelectedValue <> Purpose Then
                        ddlPurpose.SelectedValue = ""
                        txtPurpose.Text = NZStr(r("Purpose"), "")
                    End If
                    txtEqRequest.Text = NZStr(r("EquipmentRequest"), "")
                    ' The box holds the facility name, not its id. SaveData, DataOk and the slot
                    ' checks turn it back into an id with GetFacilityID.
                    txtFacID.Text = GetFacilityName(NZInt(r("FacilityID"), 0))
                    txtAdminRemarks.Text = NZStr(r("Comments"), "")
                    AssignDDL(NZStr(r("BookingType"), "M"), rblBKType)
                End If
                r = Nothing
            Else
                lblError.Text = "Error loading request.<br>"
            End If
        Else
            ' For a new request, the room type list is built for the area currently selected
            ' before any facility from the query string preselects an item.
            RefreshRoomType()
            Requestor = GetCurrentLoginID
            If Len(Request.QueryString("Fac")) > 0 Then
                ' Fac carries a facility name. The matching row supplies its area, type and
                ' capacity, and the name is put into txtFacID.
                sql = "SELECT FacilityType, Capacity, " & GetSelectFacilityFieldSQL("Area", , True) & " FROM tblFAFacilities WHERE Facility = " & SQLQuotes(Request.QueryString("Fac"), DBType.DBStringN)
                Dim dt As New DataTable
                If ExecSQLDR(sql, dt) > 0 Then
                    Dim r As DataRow = dt.Rows(0)
                    txtFacID.Text = Request.QueryString("Fac")
                    AssignDDL(NZStr(r("Area"), ""), ddlArea, True)
                    AssignDDL(NZStr(r("FacilityType"), ""), ddlRoomType, True)
                    txtCapacity.Text = NZStr(r("Capacity"), "")
                    r = Nothing
                End If
            End If
        End If
        ' Runs after the booking type and facility are set, because both decide which rows are
        ' visible.
        ToggleBKType()
        ' If no start date came from the booking, DateFrom from the query is used when it parses,
        ' or else one hour from now. The end is one hour after the start.
        If txtDate.xIsEmpty Then
            Dim myDate As Date
            If IsDate(Request.QueryString("DateFrom")) Then
                myDate = NZDate(Request.QueryString("DateFrom"), myDate)
            Else
                myDate = Now.AddHours(1)
            End If
            txtDate.xDate = myDate
            txtDateTo.xDate = Nothing
            ' For example, at 14:20 the start is 15:20 and the end is 16:20. SetTimeDDL rounds
            ' these up to 15:30 and 16:30.
            SetTimeDDL(myDate, myDate.AddHours(1))
        End If
        If BookingID > 0 Then
            btnSubmit.Text = "Update"
        Else
            btnSubmit.Text = "Submit"
        End If

        ' The requestor is the booking's RequestedBy for existing or duplicated bookings, and the
        ' current login for new ones. If no role is found, a default role contact is ensured.
        txtRequestor.RoleID = GetRoleID(Requestor)
        If txtRequestor.RoleID <= 0 Then
            txtRequestor.RoleID = EnsureCurrentPersonRoleContact("Default")
        End If
        ' Contact details are prefilled only for user bookings ("M" from the query string).
        If BookingType = "M" Then
            LoadRequestorDetails()
        End If
        EnableControls(BookingID > 0)
    End Sub

    ''' <summary>
    ''' Rounds both times up to the next quarter hour. It relies on each minute list holding four
    ''' quarter entries in order. Minutes 1–15 give index 1, 16–30 give 2, 31–45 give 3, and 46–59
    ''' give ceiling 4 mod 4 = 0, which moves the hour forward. For example, 23:50 becomes hour 0,
    ''' index 0, and the date moves to the next day.
    ''' </summary>
    Private Sub SetTimeDDL(ByVal dateFrom As DateTime, ByVal dateTill As DateTime)
        ddlFromHH.SelectedValue = Hour(dateFrom) Mod 24
        ddlFromMM.SelectedIndex = Math.Ceiling(Minute(dateFrom) / 15) Mod 4
        If Minute(dateFrom) > 45 Then
            ddlFromHH.SelectedValue = (ddlFromHH.SelectedValue + 1) Mod 24
            If ddlFromHH.SelectedValue = 0 Then
                txtDate.xDate = txtDate.xDate.AddDays(1)
            End If
        End If

        ddlTillHH.SelectedValue = Hour(dateTill) Mod 24
        ddlTillMM.SelectedIndex = Math.Ceiling(Minute(dateTill) / 15) Mod 4

        If Minute(dateTill) > 45 Then
            ddlTillHH.SelectedValue = (ddlTillHH.SelectedValue + 1) Mod 24
            If ddlTillHH.SelectedValue = 0 Then
                txtDateTo.xDate = txtDateTo.xDate.AddDays(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the three submit buttons. Both times are rebuilt from the date boxes and hour/minute
    ''' lists and widened by setup and teardown. For example, 1 March 09:30 with setup 30 gives
    ''' 09:00. For repeats the end time is taken on the start date, because the date range is
    ''' handled by InitRepeatData.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click, btnNSSubmit.Click, btnASubmit.Click
        ' Check for validity of Date and Select Date from the Calendar control
        sqlFAMgmtFunctions.ModuleLog("Submit Clicked")
        ' Resyncs row visibility with the current radio selection before DataOk checks fields that
        ' depend on it.
        ToggleBKType()
        Dim DateFrom As DateTime = txtDate.xDate.AddHours(NZInt(ddlFromHH.SelectedValue)).AddMinutes(NZInt(ddlFromMM.SelectedValue) - NZInt(ddlSetupTime.SelectedValue))
        Dim dateTill As DateTime = If((txtDateTo.Visible = True) And (txtDateTo.xIsEmpty = False) And (CDbl(Len(rblRepeatType.SelectedValue)) = 0), txtDateTo.xDate, txtDate.xDate).AddHours(NZInt(ddlTillHH.SelectedValue)).AddMinutes(NZInt(ddlTillMM.SelectedValue) + NZInt(ddlTeardownTime.SelectedValue))
        If Not Page.IsValid Then
            Exit Sub
        End If
        If DataOk(DateFrom, dateTill) Then
            ' An empty repeat type means one booking. Any other value saves a series.
            If CDbl(Len(rblRepeatType.SelectedValue)) = 0 Then
                SaveData(DateFrom, dateTill)
            Else
                RepeatSaveData(DateFrom, dateTill)
            End If
        End If
        sqlFAMgmtFunctions.ModuleLog("Submit Exit")
    End Sub

    ''' <summary>
    ''' Prepares the loop state shared by RepeatSaveData and RepeatCheckBookSlot. endDate is one day
    ''' past the last date, so loops comparing with &lt; include the whole last day. The repeat
    ''' value starts with d, w or m. The rest of the value, read through NZInt with 1 as its
    ''' default, is the multiplier; for example, "w2" steps 14 days.
    ''' </summary>
    Private Sub InitRepeatData(ByVal dateFrom As DateTime, ByVal DateTill As DateTime, ByRef startDate As DateTime, ByRef endDate As DateTime, ByRef curDateFrom As DateTime, ByRef curDateTill As DateTime, ByRef curDay As Integer, ByRef di As DateInterval, ByRef inc As Integer)
        startDate = txtDate.xDate
        curDateFrom = dateFrom
        curDateTill = DateTill
        If txtDateTo.Visible And Not txtDateTo.xIsEmpty Then
            endDate = txtDateTo.xDate
        Else
            endDate = txtDate.xDate
        End If
        endDate = DateAdd(DateInterval.Day, 1, endDate)
        Select Case Left(rblRepeatType.SelectedValue, 1)
            Case "d"
                di = DateInterval.Day
                inc = NZInt(Mid(rblRepeatType.SelectedValue, 2), 1)
            Case "w"
                di = DateInterval.Day
                inc = 7 * NZInt(Mid(rblRepeatType.SelectedValue, 2), 1)
                ' Monday is 1 and Sunday is 7. This matches the day numbers compared against
                ' cblDays values.
                curDay = Weekday(curDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
            Case "m"
                di = DateInterval.Month
                inc = NZInt(Mid(rblRepeatType.SelectedValue, 2), 1)
        End Select
    End Sub

    ''' <summary>
    ''' Saves each occurrence with CloseAfterSaving off. sAll counts attempts and sID counts
    ''' successes. When approving, the id that SaveData leaves in BookingID is used to set status
    ''' "A". The window closes only if every attempt succeeded; otherwise lblError shows what
    ''' failed.
    ''' </summary>
    Private Sub RepeatSaveData(ByVal dateFrom As DateTime, ByVal dateTill As DateTime, Optional ByVal ApproveBooking As Boolean = False)
        Dim curDateFrom As DateTime, curDateTill As DateTime, curDay As Integer
        Dim di As DateInterval, inc As Integer, startDate As DateTime, endDate As DateTime
        InitRepeatData(dateFrom, dateTill, startDate, endDate, curDateFrom, curDateTill, curDay, di, inc)
        Dim sID As Integer = 0, sAll As Integer = 0
        Dim newDateFrom As DateTime, newDateTill As DateTime
        While curDateTill < endDate
            ' For non-weekly repeats, or weekly with no days ticked, one occurrence is saved per
            ' step. Weekly with ticked days saves one occurrence per day, offset from the start
            ' weekday within the week.
            If Left(rblRepeatType.SelectedValue, 1) <> "w" Or cblDays.SelectedCount() = 0 Then
                BookingID = 0
                sAll += 1
                If SaveData(curDateFrom, curDateTill, False) Then
                    If ApproveBooking Then
                        If AdminUpdateFacBookStatus(BookingID, "A", txtAdminRemarks.Text, lblError.Text) Then
                            sID += 1
                        End If
                    Else
                        sID += 1
                    End If
                End If
            Else
                For Each li As ListItem In cblDays.SelectedItems
                    BookingID = 0
                    Dim chkDay As Integer = NZInt(li.Value, 0)
                    ' The offset moves forward to the next ticked day. For example, a Wednesday
                    ' start (3) with Monday (1) ticked gives (1 - 3 + 7) Mod 7 = 5 days. Ticking
                    ' the start day gives 0.
                    newDateFrom = DateAdd(DateInterval.Day, (chkDay - curDay + 7) Mod 7, curDateFrom)
                    newDateTill = DateAdd(DateInterval.Day, (chkDay - curDay + 7) Mod 7, curDateTill)
                    ' Days after the end of the range in the last week are skipped and not
                    ' counted.
                    If newDateTill < endDate Then
                        sAll += 1
                        If SaveData(newDateFrom, newDateTill, False) Then
                            If ApproveBooking Then
                                If AdminUpdateFacBookStatus(BookingID, "A", txtAdminRemarks.Text, lblError.Text) Then
                                    sID += 1
                                End If
                            Else
                                sID += 1
                            End If
                        End If
                    End If
                Next
            End If
            ' A monthly step uses DateAdd with a month interval. From the 31st, that lands on the
            ' last day of shorter months.
            curDateFrom = DateAdd(di, inc, curDateFrom)
            curDateTill = DateAdd(di, inc, curDateTill)
        End While
        If sID = sAll Then
            CloseWindow(Page, sAll & " bookings " & IIf(ApproveBooking, "approved", "submitted") & ".", True)
        End If
    End Sub

    ''' <summary>
    ''' Walks the same occurrences as RepeatSaveData but only checks slot availability. Each
    ''' conflict's message is added to lblError. It returns True only when every checked occurrence
    ''' is free, so approval saves nothing if any occurrence conflicts.
    ''' </summary>
    Private Function RepeatCheckBookSlot(ByVal dateFrom As DateTime, ByVal dateTill As DateTime) As Boolean
        Dim curDateFrom As DateTime, curDateTill As DateTime, curDay As Integer
        Dim di As DateInterval, inc As Integer, startDate As DateTime, endDate As DateTime
        Dim FacilityID As Integer = GetFacilityID(txtFacID.Text), sAll As Integer = 0, sID As Integer = 0
        Dim newDateFrom As DateTime, newDateTill As DateTime, ErrStr As String = ""
        InitRepeatData(dateFrom, dateTill, startDate, endDate, curDateFrom, curDateTill, curDay, di, inc)

        While curDateTill < endDate
            If Left(rblRepeatType.SelectedValue, 1) <> "w" Or cblDays.SelectedCount() = 0 Then
                sAll += 1
                If CheckFacBookSlot(FacilityID, curDateFrom, curDateTill, BookingID, ErrStr) Then
                    sID += 1
                Else
                    lblError.Text &= ErrStr & "<br>"
                End If
            Else
                For Each li As ListItem In cblDays.SelectedItems
                    Dim chkDay As Integer = NZInt(li.Value, 0)
                    newDateFrom = DateAdd(DateInterval.Day, (chkDay - curDay + 7) Mod 7, curDateFrom)
                    newDateTill = DateAdd(DateInterval.Day, (chkDay - curDay + 7) Mod 7, curDateTill)
                    If newDateTill < endDate Then
                        sAll += 1
                        If CheckFacBookSlot(FacilityID, newDateFrom, newDateTill, BookingID, ErrStr) Then
                            sID += 1
                        Else
                            lblError.Text &= ErrStr & "<br>"
                        End If
                    End If
                Next
            End If
            curDateFrom = DateAdd(di, inc, curDateFrom)
            curDateTill = DateAdd(di, inc, curDateTill)
        End While

        Return (sAll = sID)
    End Function

    ''' <summary>
    ''' Runs every check and gathers all messages in lblError instead of stopping at the first one.
    ''' Title and purpose are required only for type "M". Status "L" allows an empty facility. The
    ''' contact, email and terms checks depend on the row visibility set by ToggleBKType.
    ''' </summary>
    Private Function DataOk(ByVal DateFrom As DateTime, ByVal DateTill As DateTime) As Boolean
        sqlFAMgmtFunctions.ModuleLog("Checking Data")
        Dim bOk As Boolean = True
        If Len(txtTitle.Text) = 0 And (rblBKType.SelectedValue = "M") Then
            bOk = False
            lblError.Text &= "Booking Title is required.<br>"
        End If

        If ((Len(ddlPurpose.SelectedValue) = 0) Or (ddlPurpose.SelectedValue = "_")) And (Len(txtPurpose.Text) = 0) And (rblBKType.SelectedValue = "M") Then
            bOk = False
            lblError.Text &= "Please specify the purpose for this booking.<br>"
        End If

        If DateFrom > DateTill Then
            bOk = False
            lblError.Text &= "Date from cannot be later then date till.<br>"
        End If

        If Len(ddlRoomType.SelectedValue) = 0 Then
            bOk = False
            lblError.Text &= "You need to select a facility type."
        End If

        If (Len(txtFacID.Text) = 0 And ViewState("Status") <> "L") Then
            bOk = False
            lblError.Text &= "Please use ""Show matching location"" to select a preferred facility.<br>"
        End If

        ' And does not short-circuit, so CheckBooking runs and adds its messages even after
        ' earlier checks fail.
        bOk = bOk And CheckBooking(DateFrom, DateTill, GetFacilityID(txtFacID.Text), BookingID, BookingType, lblError.Text)

        If Len(txtContact.Text) = 0 And trUserDetails.Visible Then
            bOk = False
            lblError.Text &= "Contact number is required.<br>"
        End If

        If Len(txtEmail.Text) = 0 And trUserDetails.Visible Then
            bOk = False
            lblError.Text &= "Email is required.<br>"
        End If

        If Not cbxTNC.Checked And trTNC.Visible Then
            bOk = False
            lblError.Text &= "You need to read and accept the Terms & Conditions.<br>"
        End If
        ' The log turns each <br> into a new line and tab so that each message appears on its own
        ' line.
        ModuleLog("Checking Data - " & IIf(bOk, "Passed", "Failed: " & vbCrLf & vbTab & Replace(lblError.Text, "<br>", vbCrLf & vbTab)), SeverityLvl.DebugInfo)
        Return bOk
    End Function

    ''' <summary>
    ''' Splits minutes into days, hours and minutes and leaves out zero parts. For example, 1530
    ''' gives 30 min, then 25 h gives 1 hr and 1 day, producing "1 day(s) 1 hr(s) 30 min(s) ". An
    ''' input of 0 returns an empty string.
    ''' </summary>
    Friend Function ConvertMinsToString(ByVal Mins As Integer) As String
        Dim RetStr As String = ""
        Dim i As Integer = Mins Mod 60
        If i > 0 Then RetStr = i & " min(s) "
        Mins = Math.Floor(Mins / 60)
        If Mins > 0 Then
            i = Mins Mod 24
            If i > 0 Then RetStr = i & " hr(s) " & RetStr
            Mins = Math.Floor(Mins / 24)
            If Mins > 0 Then
                RetStr = Mins & " day(s) " & RetStr
            End If
        End If
        Return RetStr
    End Function

    ''' <summary>
    ''' Inserts or updates one booking with status "N" and returns whether it was stored. A new
    ''' booking's id is left in BookingID for the approval step. Callers that close the window
    ''' themselves pass CloseAfterSaving = False.
    ''' </summary>
    Private Function SaveData(ByVal DateFrom As DateTime, ByVal DateTill As DateTime, Optional ByVal CloseAfterSaving As Boolean = True) As Boolean
        sqlFAMgmtFunctions.ModuleLog("Saving Data")
        Dim FacilityID As Integer = GetFacilityID(txtFacID.Text), Requestor As Integer = 0, ErrStr As String = "", Saved As Boolean
        ' With no role chosen, the current role is used and Requestor stays 0. Otherwise the
        ' role's LoginID is looked up. Requestor is used only by the update calls; inserts take
        ' txtRequestor.LoginID.
        If txtRequestor.RoleID <= 0 Then
            txtRequestor.RoleID = GetCurrentRoleID()
            If txtRequestor.RoleID <= 0 Then txtRequestor.RoleID = EnsureCurrentPersonRoleContact("Default", "")
        Else
            Requestor = NZInt(ExecSQLScalar("SELECT LoginID FROM vwCtcPRoles WHERE Roleid= " & NZInt(txtRequestor.RoleID) & " ", 240, False, ErrStr), 0)
        End If
        ModuleLog("Saving Data - Requestor: " & txtRequestor.RoleID & " " & txtRequestor.Text & " " & Requestor, SeverityLvl.DebugInfo)

        ' The entered contact number and email are written back to the requestor's role contact
        ' only when those fields were shown.
        If trUserDetails.Visible Then
            UpdateRoleContact3(txtRequestor.RoleID, , , , , , , , , , , , , , , , txtContact.Text, txtEmail.Text)
        End If
        If BookingID > 0 Then
            ' Status "L" allows no facility, so the id is clamped to 0 for the update. If there is
            ' still no facility, the status is set back to "L" after the update.
            If ViewState("Status") = "L" Then
                If UpdateFacBookReq2(BookingID, Math.Max(FacilityID, 0), DateFrom, DateTill, Now, Requestor, txtRemarks.Text, "N", txtTitle.Text, ddlRoomType.SelectedValue, txtCapacity.Text, IIf(Len(ddlPurpose.SelectedValue) > 0, ddlPurpose.SelectedValue, txtPurpose.Text), txtEqRequest.Text, CInt(ddlSetupTime.SelectedValue), CInt(ddlTeardownTime.SelectedValue), rblBKType.SelectedValue, ddlArea.SelectedValue, lblError.Text) Then
                    If FacilityID <= 0 Then
                        If UserUpdateFacBookStatus(BookingID, "L", lblError.Text) Then
                            Saved = True
                            If CloseAfterSaving Then
                                CloseWindow(Page, "Booking updated.", True, BookingID)
                            End If
                        Else
                            sqlFAMgmtFunctions.ModuleLog("Saving Data Error - Update Error: " & lblError.Text, SeverityLvl.ErrorNotifyUrgent)
                        End If
                    Else
                        Saved = True
                        If CloseAfterSaving Then
                            CloseWindow(Page, "Booking updated.", True, BookingID)
                        End If
                    End If
                Else
                    sqlFAMgmtFunctions.ModuleLog("Saving Data Error - Update Error: " & lblError.Text, SeverityLvl.ErrorNotifyUrgent)
                End If
            Else
                If UpdateFacBookReq2(BookingID, GetFacilityID(txtFacID.Text), DateFrom, DateTill, Now, Requestor, txtRemarks.Text, "N", txtTitle.Text, ddlRoomType.SelectedValue, txtCapacity.Text, IIf(Len(ddlPurpose.SelectedValue) > 0, ddlPurpose.SelectedValue, txtPurpose.Text), txtEqRequest.Text, CInt(ddlSetupTime.SelectedValue), CInt(ddlTeardownTime.SelectedValue), rblBKType.SelectedValue, ddlArea.SelectedValue, lblError.Text) Then
                    Saved = True
                    If CloseAfterSaving Then
                        CloseWindow(Page, "Booking updated. Please wait for confirmation via email.", True, BookingID)
                    End If
                Else
                    sqlFAMgmtFunctions.ModuleLog("Saving Data Error - Update Error: " & lblError.Text, SeverityLvl.ErrorNotifyUrgent)
                End If
            End If
        Else
            ModuleLog("Saving new Data - Requestor: " & txtRequestor.RoleID & " " & txtRequestor.Text & " " & Requestor, SeverityLvl.DebugInfo)
            ' A non-positive result means the insert failed. Its message is in lblError.
            BookingID = AddNewFacBookReq3(GetFacilityID(txtFacID.Text), DateFrom, DateTill, Now, txtRequestor.LoginID, txtRemarks.Text, "N", txtTitle.Text, ddlRoomType.SelectedValue, txtCapacity.Text, IIf(Len(ddlPurpose.SelectedValue) > 0, ddlPurpose.SelectedValue, txtPurpose.Text), txtEqRequest.Text, CInt(ddlSetupTime.SelectedValue), CInt(ddlTeardownTime.SelectedValue), rblBKType.SelectedValue, ddlArea.SelectedValue, lblError.Text)
            If BookingID > 0 Then
                Saved = True
                If CloseAfterSaving Then
                    CloseWindow(Page, "Booking submitted. Please wait for confirmation via email.", True, BookingID)
                End If
            Else
                sqlFAMgmtFunctions.ModuleLog("Saving Data Error - Save Error: " & lblError.Text, SeverityLvl.ErrorNotifyUrgent)
            End If
        End If
        Return Saved
    End Function

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click, btnNSClose.Click, btnAClose.Click
        CloseWindow(Page)
    End Sub

    ''' <summary>
    ''' Approval uses the same time calculation as submit. For a single booking, it checks the slot,
    ''' saves without closing, and then sets status "A". AndAlso ensures the status is set only
    ''' after SaveData has stored the booking and its id.
    ''' </summary>
    Private Sub btnApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApprove.Click
        sqlFAMgmtFunctions.ModuleLog("Approved Clicked")
        ToggleBKType()
        Dim DateFrom As DateTime = txtDate.xDate.AddHours(NZInt(ddlFromHH.SelectedValue)).AddMinutes(NZInt(ddlFromMM.SelectedValue) - NZInt(ddlSetupTime.SelectedValue))
        Dim dateTill As DateTime = If((txtDateTo.Visible = True) And (txtDateTo.xIsEmpty = False) And (CDbl(Len(rblRepeatType.SelectedValue)) = 0), txtDateTo.xDate, txtDate.xDate).AddHours(NZInt(ddlTillHH.SelectedValue)).AddMinutes(NZInt(ddlTillMM.SelectedValue) + NZInt(ddlTeardownTime.SelectedValue))

        If DataOk(DateFrom, dateTill) Then
            If CDbl(Len(rblRepeatType.SelectedValue)) = 0 Then
                If CheckFacBookSlot(GetFacilityID(txtFacID.Text), DateFrom, dateTill, BookingID, lblError.Text) Then
                    If SaveData(DateFrom, dateTill, False) AndAlso AdminUpdateFacBookStatus(BookingID, "A", txtAdminRemarks.Text, lblError.Text) Then
                        CloseWindow(Page, "Booking approved.", True, BookingID)
                    End If
                End If
            Else
                ' Every occurrence is checked before any is saved, so a series with one conflict
                ' is not approved in part.
                If RepeatCheckBookSlot(DateFrom, dateTill) Then
                    RepeatSaveData(DateFrom, dateTill, True)
                End If
            End If
        End If
        sqlFAMgmtFunctions.ModuleLog("Approved Exit")
    End Sub

    ''' <summary>
    ''' Only pending ("P") or approved ("A") bookings can be changed to "D"; any other status gives
    ''' an error message.
    ''' </summary>
    Private Sub btnReject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReject.Click
        Dim Status As String = GetFacBookStatus(BookingID)
        If Status = "P" Or Status = "A" Then
            If AdminUpdateFacBookStatus(BookingID, "D", txtAdminRemarks.Text, lblError.Text) Then
                CloseWindow(Page, "Booking rejected.", True, BookingID)
            End If
        Else
            lblError.Text &= "Error rejecting this request as it is not in pending status.<br>"
        End If
    End Sub

    Private Sub rblBKType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblBKType.SelectedIndexChanged
        ToggleBKType()
    End Sub

    ''' <summary>
    ''' If the room type is still "All", the chosen facility's own type is selected. Focus then
    ''' moves to the remarks box.
    ''' </summary>
    Private Sub txtFacID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFacID.TextChanged
        ToggleBKType()
        If ddlRoomType.SelectedValue = "All" Then
            Dim RoomType As String = NZStr(ExecSQLScalar("SELECT FacilityType FROM tblFAFacilities WHERE Facility=" & SQLQuotes(txtFacID.Text, DBType.DBStringN)))
            Dim liType As ListItem = ddlRoomType.Items.FindByValue(RoomType)
            If liType IsNot Nothing Then
                ddlRoomType.Items.FindByValue("All").Selected = False
                liType.Selected = True
            End If
        End If
        ClientScript.RegisterStartupScript(Page.GetType, "focusCtrl", "FocusControl('txtRemarks');", True)
    End Sub

    ''' <summary>
    ''' Registers a startup script under the key focusCtrl that focuses the title box, guarded by a
    ''' check on that key.
    ''' </summary>
    Private Sub BookingRequestForm_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If Not ClientScript.IsClientScriptBlockRegistered("focusCtrl") Then
            ClientScript.RegisterStartupScript(Page.GetType, "focusCtrl", "FocusControl('txtTitle');", True)
        End If
    End Sub

    Private Sub txtRequestor_OnChange(sender As Object, e As EventArgs) Handles txtRequestor.OnChange
        LoadRequestorDetails()
    End Sub

    Private Sub lblMsg_Init(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Contact uses TelMobile, then Title, then Dept, whichever is first non-empty. Email uses
    ''' EmailAddr, then Desig. Without a role, both are cleared.
    ''' </summary>
    Private Sub LoadRequestorDetails()
        If txtRequestor.RoleID > 0 Then
            Dim Title As String = "", Dept As String = "", TelMobile As String = ""
            Dim Desig As String = "", EmailAddr As String = ""
            GetRoleDetails2(txtRequestor.RoleID, , , , , , , , , , , , , , , , , , , , , , , , , Title, Dept, , TelMobile, EmailAddr, Desig, , , , , , , , lblError.Text)
            If Len(TelMobile) > 0 Then
                txtContact.Text = TelMobile
            ElseIf Len(Title) > 0 Then
                txtContact.Text = Title
            Else
                txtContact.Text = Dept
            End If
            If Len(EmailAddr) > 0 Then
                txtEmail.Text = EmailAddr
            Else
                txtEmail.Text = Desig
            End If
        Else
            txtContact.Text = ""
            txtEmail.Text = ""
        End If
    End Sub

#End Region

    Private Sub ddlArea_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlArea.SelectedIndexChanged
        RefreshRoomType()
    End Sub

    ''' <summary>
    ''' Rebuilds the room type list from active facilities in the selected area (matched on UDF1)
    ''' whose Target or AdminTarget covers the current login. Each type appears once, sorted by
    ''' description. Visibility is then recalculated.
    ''' </summary>
    Private Sub RefreshRoomType()
        ddlRoomType.SQLString = "SELECT DISTINCT Description, LookupKey" & _
            " FROM tblFAFacilities INNER JOIN tblFALookup ON FacilityType = LookupKey AND LookupCat = 'FACTYPE' AND FacilityStatus = 'A'" &
            " AND (" & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target") & " OR " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget") & ")" &
            " WHERE UDF1 = " & SQLQuotes(ddlArea.SelectedValue, DBType.DBStringN) & " ORDER BY Description"
        ddlRoomType.ConnectionString = ConnStr
        ddlRoomType.Populate(False)

        ToggleBKType()
    End Sub
End Class
