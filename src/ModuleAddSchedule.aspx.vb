' Books lesson slots for up to ten module and run rows. Checking a row looks up its module and run
' in the module lookup table, fills that row's checkbox list with the run's classes, and disables
' the module and run boxes. On submit, the rows that are visible, locked and have ticked classes
' are joined into one string. The dates are checked against the first such row's run dates, and
' the times, lesson type, room type and capacity are checked next. Then one booking, or one
' booking per selected weekday inside each repeat window, is inserted, and AddBookingModules links
' each new booking to every ticked module, run and class. Row visibility and the disabled state of
' the module and run boxes are the state that the submit helpers read, so a row has to be checked
' before it can be submitted.
Option Explicit On

Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main
Imports System.Data
Imports System.Web.UI
Imports IGWebAppSecure

Public Class ModuleAddSchedule
    Inherits System.Web.UI.Page

#Region "Declarations"

    Dim BaseDt As Date = "1 Jan 2000"

#End Region

#Region "Page Events"

    ''' <summary>
    ''' Runs on every request. The lists are filled only on the first load. A module and run passed
    ''' in the query string prefill and lock row 0 in the same way btnChkMod0_Click does.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        txtStartDate.xDateTimeFormatInfo = DTFI
        txtEndDate.xDateTimeFormatInfo = DTFI

        ' Called before the postback test so that the end date box and the days list follow the
        ' current repeat type on first loads and on postbacks alike.
        UpdateUI()

        If Not Page.IsPostBack Then
            ddlLLessonType.ConnectionString = ConnStr
            ddlLLessonType.Populate(True, "- Select Lesson Type -", "")

            ddlLRoomType.ConnectionString = ConnStr
            ddlLRoomType.Populate(True, "- Select Room Type -", "")

            ddlRole.ConnectionString = ConnStr
            ddlRole.Populate(True, "- Select Role -", "n/a")

            Dim Classes As String
            Dim MC As String = NZStr(Request.QueryString("MC"), "")
            Dim MR As String = NZStr(Request.QueryString("MR"), "")

            ' An empty result means the run was not found or lists no classes, so row 0 stays
            ' editable and its check button stays visible.
            Classes = GetModuleRunClasses(MC, MR)
            If Len(Classes) > 0 Then
                Mod0.Text = MC
                Run0.Text = MR
                cblClasses0.DataSource = GetClassTbl(Classes)
                cblClasses0.DataBind()
                btnChkMod0.Visible = False
                ' Disabling both boxes is what GetModuleStr and GetModuleTitleStr read as a
                ' checked row, so dropping these lines would leave the row out of the submission.
                Mod0.Enabled = False
                Mod0.ReadOnly = True
                Run0.Enabled = False
                Run0.ReadOnly = True

                ' The xDate properties are passed ByRef, so Visual Basic copies them in and writes
                ' them back after the call. If no run row is found, the values written back are
                ' the ones that were read.
                GetModuleRunDates(MC, MR, txtStartDate.xDate, txtEndDate.xDate)
            End If

        End If

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the Classes column of the matching lookup row as a single comma-separated string.
    ''' Every caller treats an empty string as "no such run".
    ''' </summary>
    Private Function GetModuleRunClasses(ByVal MC As String, ByVal MR As String) As String
        Dim Classes As String

        Classes = NZStr(ExecSQLScalar("SELECT Classes FROM tblFAModulesLookup WHERE ModuleCode=" & SQLQuotes(MC, DBType.DBStringN) & " AND RunCode=" & SQLQuotes(MR, DBType.DBStringN), 240, False, ""), "")
        Return Classes
    End Function

    ''' <summary>
    ''' Writes into StartDate and EndDate only when the query returns at least one row, and then
    ''' only from the first row. Otherwise the caller's values are left as they were.
    ''' </summary>
    Private Sub GetModuleRunDates(ByVal MC As String, ByVal MR As String, ByRef StartDate As Date, ByRef EndDate As Date)
        Dim ModRunDatesdt As DataTable = Nothing

        If ExecSQLDR("SELECT StartDate, EndDate FROM tblFAModulesLookup WHERE ModuleCode=" & SQLQuotes(MC, DBType.DBStringN) & " AND RunCode=" & SQLQuotes(MR, DBType.DBStringN), ModRunDatesdt, 240, False, "") > 0 Then
            StartDate = NZDate(ModRunDatesdt.Rows(0)("StartDate"), Date.MinValue)
            EndDate = NZDate(ModRunDatesdt.Rows(0)("EndDate"), Date.MinValue)
        End If
    End Sub

#End Region

#Region "Control Events"

    ''' <summary>
    ''' Each click reveals the first hidden row, trying Div1 through Div9 in that order. Div0 is
    ''' never toggled here.
    ''' </summary>
    Protected Sub btnAddModuleClasses_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddModuleClasses.Click

        If Not Div1.Visible Then
            Div1.Visible = True
        ElseIf Not Div2.Visible Then
            Div2.Visible = True
        ElseIf Not Div3.Visible Then
            Div3.Visible = True
        ElseIf Not Div4.Visible Then
            Div4.Visible = True
        ElseIf Not Div5.Visible Then
            Div5.Visible = True
        ElseIf Not Div6.Visible Then
            Div6.Visible = True
        ElseIf Not Div7.Visible Then
            Div7.Visible = True
        ElseIf Not Div8.Visible Then
            Div8.Visible = True
        ElseIf Not Div9.Visible Then
            Div9.Visible = True
            ' Once the last row is shown there is nothing left to reveal, so the button is hidden.
            btnAddModuleClasses.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Turns "A, B,,C" into a one-column table with rows A, B and C, which the class checkbox lists
    ''' bind to. If the input is empty, no table is built and Nothing is returned.
    ''' </summary>
    Private Function GetClassTbl(ByVal Classes As String) As DataTable
        Dim ClassTbl As DataTable = Nothing

        If Len(Classes) > 0 Then
            Dim ClassesArr() As String
            Dim ClassR As DataRow

            ClassTbl = New DataTable
            ClassTbl.Columns.Add("ClassID")

            ClassR = Nothing
            ' Split keeps empty pieces and spaces, so each piece is trimmed and blank ones are
            ' skipped. A trailing comma therefore adds no row.
            ClassesArr = Split(Classes, ",")
            For i As Integer = LBound(ClassesArr) To UBound(ClassesArr)
                If Len(Trim(ClassesArr(i))) > 0 Then
                    ClassR = ClassTbl.NewRow
                    ClassR("ClassID") = Trim(ClassesArr(i))
                    ClassTbl.Rows.Add(ClassR)
                End If
            Next

            Return ClassTbl
        End If
        Return ClassTbl
    End Function

    ''' <summary>
    ''' Checks row 0 against the lookup table. On success it binds the row's classes and locks the
    ''' row, and the later submit relies on that lock. On failure nothing on the page changes.
    ''' </summary>
    Protected Sub btnChkMod0_Click(sender As Object, e As EventArgs) Handles btnChkMod0.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod0.Text, Run0.Text)
        If Len(Classes) > 0 Then
            cblClasses0.DataSource = GetClassTbl(Classes)
            cblClasses0.DataBind()
            btnChkMod0.Visible = False
            Mod0.Enabled = False
            Mod0.ReadOnly = True
            Run0.Enabled = False
            Run0.ReadOnly = True

            ' Only row 0's check fills the start and end date boxes. The check buttons for rows 1
            ' to 9 leave the dates as they are.
            GetModuleRunDates(Mod0.Text, Run0.Text, txtStartDate.xDate, txtEndDate.xDate)
        End If
    End Sub

    ''' <summary>
    ''' Same check as row 0 for row 1, except that the date boxes are not filled. Rows 2 to 9 below
    ''' repeat this pattern with their own controls.
    ''' </summary>
    Protected Sub btnChkMod1_Click(sender As Object, e As EventArgs) Handles btnChkMod1.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod1.Text, Run1.Text)
        If Len(Classes) > 0 Then
            cblClasses1.DataSource = GetClassTbl(Classes)
            cblClasses1.DataBind()
            btnChkMod1.Visible = False
            Mod1.Enabled = False
            Mod1.ReadOnly = True
            Run1.Enabled = False
            Run1.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod2_Click(sender As Object, e As EventArgs) Handles btnChkMod2.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod2.Text, Run2.Text)
        If Len(Classes) > 0 Then
            cblClasses2.DataSource = GetClassTbl(Classes)
            cblClasses2.DataBind()
            btnChkMod2.Visible = False
            Mod2.Enabled = False
            Mod2.ReadOnly = True
            Run2.Enabled = False
            Run2.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod3_Click(sender As Object, e As EventArgs) Handles btnChkMod3.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod3.Text, Run3.Text)
        If Len(Classes) > 0 Then
            cblClasses3.DataSource = GetClassTbl(Classes)
            cblClasses3.DataBind()
            btnChkMod3.Visible = False
            Mod3.Enabled = False
            Mod3.ReadOnly = True
            Run3.Enabled = False
            Run3.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod4_Click(sender As Object, e As EventArgs) Handles btnChkMod4.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod4.Text, Run4.Text)
        If Len(Classes) > 0 Then
            cblClasses4.DataSource = GetClassTbl(Classes)
            cblClasses4.DataBind()
            btnChkMod4.Visible = False
            Mod4.Enabled = False
            Mod4.ReadOnly = True
            Run4.Enabled = False
            Run4.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod5_Click(sender As Object, e As EventArgs) Handles btnChkMod5.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod5.Text, Run5.Text)
        If Len(Classes) > 0 Then
            cblClasses5.DataSource = GetClassTbl(Classes)
            cblClasses5.DataBind()
            btnChkMod5.Visible = False
            Mod5.Enabled = False
            Mod5.ReadOnly = True
            Run5.Enabled = False
            Run5.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod6_Click(sender As Object, e As EventArgs) Handles btnChkMod6.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod6.Text, Run6.Text)
        If Len(Classes) > 0 Then
            cblClasses6.DataSource = GetClassTbl(Classes)
            cblClasses6.DataBind()
            btnChkMod6.Visible = False
            Mod6.Enabled = False
            Mod6.ReadOnly = True
            Run6.Enabled = False
            Run6.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod7_Click(sender As Object, e As EventArgs) Handles btnChkMod7.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod7.Text, Run7.Text)
        If Len(Classes) > 0 Then
            cblClasses7.DataSource = GetClassTbl(Classes)
            cblClasses7.DataBind()
            btnChkMod7.Visible = False
            Mod7.Enabled = False
            Mod7.ReadOnly = True
            Run7.Enabled = False
            Run7.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod8_Click(sender As Object, e As EventArgs) Handles btnChkMod8.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod8.Text, Run8.Text)
        If Len(Classes) > 0 Then
            cblClasses8.DataSource = GetClassTbl(Classes)
            cblClasses8.DataBind()
            btnChkMod8.Visible = False
            Mod8.Enabled = False
            Mod8.ReadOnly = True
            Run8.Enabled = False
            Run8.ReadOnly = True
        End If
    End Sub

    Protected Sub btnChkMod9_Click(sender As Object, e As EventArgs) Handles btnChkMod9.Click
        Dim Classes As String
        Classes = GetModuleRunClasses(Mod9.Text, Run9.Text)
        If Len(Classes) > 0 Then
            cblClasses9.DataSource = GetClassTbl(Classes)
            cblClasses9.DataBind()
            btnChkMod9.Visible = False
            Mod9.Enabled = False
            Mod9.ReadOnly = True
            Run9.Enabled = False
            Run9.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Each validation failure sets lblError and returns before anything is written. The database
    ''' is touched only after every check has passed.
    ''' </summary>
    Protected Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        'Call a function to obtain the module string in the format of "Module|Run|Class 1,Class 2,..."
        'If this code has been entered then proceed to add the record. 

        'Get week start date AND LOOP FOR EACH DATE, 1 insert into database
        'Date from and to tie in with corresponding time from and to dropdown lists

        If Len(GetModuleStr()) <= 0 Then
            lblError.Text = "You have to select at least 1 module / module run AND class to submit!"
            Exit Sub
        End If

        ' TimeFrom and TimeTo carry only a time of day, placed on the base day in the strings
        ' below. StartDate walks forward day by day in repeat mode.
        Dim StartDate As Date
        Dim TimeFrom As Date
        Dim TimeTo As Date
        Dim ModStartDate As Date
        Dim ModEndDate As Date

        ' Only the run dates of the first row that GetModuleStr takes bound the schedule, even
        ' when more rows are filled in. If that run is not found, both dates keep their zero value.
        Dim FirstModule() As String = Split(GetModuleStr(), "|")
        Call GetModuleRunDates(FirstModule(0), FirstModule(1), ModStartDate, ModEndDate)

        ' Both date checks compare against the first row's run. With no run found both bounds keep
        ' Date's zero value, so the start check passes and any real end date fails the end check.
        If txtStartDate.xDate < ModStartDate Then
            lblError.Text = "Your start date has to be on or after the module start date (" & Format(ModStartDate, "dd MMM yyyy") & ")"
            Exit Sub
        End If
        ' This check also runs when the repeat type is "None" and the end date box is hidden, so
        ' that box still has to hold a date within the run.
        If txtEndDate.xDate > ModEndDate Then
            lblError.Text = "Your end date has to be on or before the module end date (" & Format(ModEndDate, "dd MMM yyyy") & ")"
            Exit Sub
        End If


        ' A repeat booking inserts only on ticked weekdays, so with none ticked it would add
        ' nothing.
        If IsRepeat() And cblDays.SelectedIndex < 0 Then
            lblError.Text = "You have to select at least 1 day"
            Exit Sub
        End If

        ' For example, hour "09" and minute "30" give 09:30 on the base day. Later, DateDiff
        ' against midnight of that day turns this into 570 minutes.
        TimeFrom = NZDate("1 Jan 2000 " & ddlFromHH.SelectedValue & ":" & ddlFromMM.SelectedValue, Date.MinValue)
        TimeTo = NZDate("1 Jan 2000 " & ddlTillHH.SelectedValue & ":" & ddlTillMM.SelectedValue, Date.MinValue)

        ' Equal times are rejected as well. A slot from 10:00 to 10:00 fails this check.
        If TimeFrom >= TimeTo Then
            lblError.Text = "Time From has to be before Time To"
            Exit Sub
        End If

        If Len(ddlLLessonType.SelectedValue) <= 0 Then
            lblError.Text = "Please select a lesson type"
            Exit Sub
        End If

        If Len(ddlLRoomType.SelectedValue) <= 0 Then
            lblError.Text = "Please select a room type"
            Exit Sub
        End If

        ' A blank or non-numeric entry is read as 0, so it fails the same way as a zero entry.
        If NZInt(txtLCapacity.Text, 0) <= 0 Then
            lblError.Text = "Please enter a desired capacity"
            Exit Sub
        End If

        Dim RoleIDStr As String = NZStr(Me.ViewState("RoleIDStr"), "")

        StartDate = txtStartDate.xDate

        If IsRepeat() Then
#Region "Repeat Booking"
            Dim DayNo As Integer
            Dim FacilityBookingID As Integer
            Dim sSQL As String
            Dim RepeatFromDate As Date
            Dim RepeatEndDate As Date
            Dim RepeatEndDate2 As Date
            Dim RepeatFrom As Date
            Dim RepeatTo As Date

            ' Each repeat window starts at RepeatFromDate and ends just before RepeatEndDate.
            ' RepeatEndDate2 is the day after the chosen end date, so that end date is still
            ' included.
            RepeatFromDate = txtStartDate.xDate
            RepeatEndDate = Nothing
            RepeatEndDate2 = Nothing
            ' For a start day S and end day E, a weekly or bi-weekly repeat gives a first window
            ' of S to S+6, and a monthly repeat gives S up to one month later. Both are capped at
            ' E+1. A value not listed here leaves both bounds at Date's zero value, so the loops
            ' below insert nothing.
            Select Case rblRepeatType.SelectedValue
                Case "Weekly"
                    RepeatEndDate2 = DateAdd(DateInterval.Day, 1, txtEndDate.xDate)
                    RepeatEndDate = DateAdd(DateInterval.Day, 7, RepeatFromDate)
                Case "Bi-weekly"
                    RepeatEndDate2 = DateAdd(DateInterval.Day, 1, txtEndDate.xDate)
                    RepeatEndDate = DateAdd(DateInterval.Day, 7, RepeatFromDate)
                Case "Monthly"
                    RepeatEndDate2 = DateAdd(DateInterval.Day, 1, txtEndDate.xDate)
                    RepeatEndDate = DateAdd(DateInterval.Month, 1, RepeatFromDate)
            End Select
            ' The cap keeps a short range, for example E = S+3, from booking days past the end
            ' date.
            If RepeatEndDate > RepeatEndDate2 Then
                RepeatEndDate = RepeatEndDate2
            End If

            ' The outer loop moves from window to window. The inner loop visits every day of the
            ' current window and inserts only on ticked weekdays.
            While StartDate < RepeatEndDate2
                While StartDate < RepeatEndDate

                    'Monday = 0
                    DayNo = IIf(StartDate.DayOfWeek = DayOfWeek.Sunday, 6, StartDate.DayOfWeek - 1)
                    ' cblDays has to list seven items in Monday-to-Sunday order for this index to
                    ' pick the right day.
                    If cblDays.Items(DayNo).Selected Then
                        ' Adds the time of day, as minutes since midnight of the base day, to the
                        ' current day. For example, 570 minutes on day S+2 gives 09:30 on S+2.
                        RepeatFrom = DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #1/1/2000#, TimeFrom), StartDate)
                        RepeatTo = DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #1/1/2000#, TimeTo), StartDate)

                        ' Each matching day becomes its own booking row. The title is "Module "
                        ' followed by the module codes of the submitted rows.
                        sSQL = "INSERT INTO tblFAFacilityBooking (FacilityID, CreatedBy, CreatedDate, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus, BookingTitle, RoomType, SeatingCapacity, EquipmentRequest, BookingType) VALUES (0, " & GetCurrentLoginID() & ", GETDATE(), " & SQLQuotes(RepeatFrom, DBType.DBDateTime) & ", " & SQLQuotes(RepeatTo, DBType.DBDateTime) & ", GETDATE(), " & GetCurrentLoginID() & ", " & SQLQuotes(txtRemarks.Text, DBType.DBStringN) & ", 'L', " & SQLQuotes("Module " & GetModuleTitleStr(), DBType.DBStringN) & ", " & SQLQuotes(ddlLRoomType.SelectedValue, DBType.DBStringN) & ", " & NZInt(txtLCapacity.Text, 0) & ", " & SQLQuotes(txtEqRequest.Text, DBType.DBStringN) & ", 'L'); SELECT SCOPE_IDENTITY() AS BookingID"
                        Dim excS As String = ""
                        FacilityBookingID = NZInt(ExecSQLScalar(sSQL, 240, False, excS), 0)
                        ' SCOPE_IDENTITY returns the new booking's key. If that comes back as 0 or
                        ' not at all, the loop stops. Bookings already inserted for earlier days
                        ' are kept, and the window stays open.
                        If FacilityBookingID <= 0 Then
                            lblError.Text = "Add Schedule failed - please check with your administrator!"
                            Exit Sub
                        End If
                        AddBookingModules(FacilityBookingID)
                    End If

                    ' After this step StartDate equals RepeatEndDate, and the next window starts
                    ' from there.
                    StartDate = DateAdd(DateInterval.Day, 1, StartDate)
                End While

                ' Weekly windows sit back to back: S+7 to S+13, then S+14 to S+20. Bi-weekly
                ' windows move 14 days but last 7, so one week is booked and the next is skipped.
                Select Case rblRepeatType.SelectedValue
                    Case "Weekly"
                        RepeatFromDate = DateAdd(DateInterval.Day, 7, RepeatFromDate)
                        RepeatEndDate = DateAdd(DateInterval.Day, 7, RepeatFromDate)
                    Case "Bi-weekly"
                        RepeatFromDate = DateAdd(DateInterval.Day, 14, RepeatFromDate)
                        RepeatEndDate = DateAdd(DateInterval.Day, 7, RepeatFromDate)
                    Case "Monthly"
                        ' Monthly windows also sit back to back, one whole month each, so every
                        ' ticked weekday in the range is booked.
                        RepeatFromDate = DateAdd(DateInterval.Month, 1, RepeatFromDate)
                        RepeatEndDate = DateAdd(DateInterval.Month, 1, RepeatFromDate)
                    Case Else
                        Exit While
                End Select

                ' The window end is capped at E+1 again, and the loop stops once a window would
                ' start after that bound.
                If RepeatEndDate > RepeatEndDate2 Then
                    RepeatEndDate = RepeatEndDate2
                End If
                If RepeatFromDate > RepeatEndDate2 Then
                    Exit While
                End If
                ' This jump matters only for bi-weekly repeats. It moves StartDate over the
                ' skipped week to the start of the next window.
                StartDate = RepeatFromDate
            End While
#End Region
        Else
#Region "Single Day Booking"
            Dim DateFrom As Date
            Dim DateTo As Date
            Dim FacilityBookingID As Integer
            Dim sSQL As String

            'Calculate Date From and Date To
            DateFrom = DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #1/1/2000#, TimeFrom), StartDate)
            ' With no repeat, exactly one booking is made, on the start date, using the same
            ' minutes-since-midnight arithmetic as the repeat branch.
            DateTo = DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #1/1/2000#, TimeTo), StartDate)

            ' Same insert as in the repeat branch, done once. The end date box plays no part in
            ' it.
            sSQL = "INSERT INTO tblFAFacilityBooking (FacilityID, CreatedBy, CreatedDate, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus, BookingTitle, RoomType, SeatingCapacity, EquipmentRequest, BookingType) VALUES (0, " & GetCurrentLoginID() & ", GETDATE(), " & SQLQuotes(DateFrom, DBType.DBDateTime) & ", " & SQLQuotes(DateTo, DBType.DBDateTime) & ", GETDATE(), " & GetCurrentLoginID() & ", " & SQLQuotes(txtRemarks.Text, DBType.DBStringN) & ", 'L', " & SQLQuotes("Module " & GetModuleTitleStr(), DBType.DBStringN) & ", " & SQLQuotes(ddlLRoomType.SelectedValue, DBType.DBStringN) & ", " & NZInt(txtLCapacity.Text, 0) & ", " & SQLQuotes(txtEqRequest.Text, DBType.DBStringN) & ", 'L'); SELECT SCOPE_IDENTITY() AS BookingID"
            Dim excS As String = ""
            FacilityBookingID = NZInt(ExecSQLScalar(sSQL, 240, False, excS), 0)
            ' A failed insert stops here with no booking rows written, so nothing needs to be
            ' undone.
            If FacilityBookingID <= 0 Then
                lblError.Text = "Add Schedule failed - please check with your administrator!"
                Exit Sub
            End If
            AddBookingModules(FacilityBookingID)
#End Region
        End If

        'If we reach this far then the insertion / repeat insertions of schedules have been processed
        'successfully therefore show the success message and close the window
        CloseWindow(Page, "Schedule added.", True, "1")

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Any value other than "None", including no selection at all, counts as a repeat. UpdateUI
    ''' uses the same rule to decide what it shows.
    ''' </summary>
    Private Function IsRepeat() As Boolean
        Select Case rblRepeatType.SelectedValue
            Case "None"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' A row counts only when its Div is visible, its module and run boxes are disabled (set by a
    ''' successful check), and at least one class is ticked. The result has the form
    ''' "Mod|Run|C1,C2||Mod|Run|C3". It must hold at least one row, and AddBookingModules writes it.
    ''' </summary>
    Private Function GetModuleStr() As String
        GetModuleStr = ""

        ' The rows are read in order from 0 to 9. Row order sets the order of the parts in the
        ' result, and the first part supplies the dates checked in btnSubmit_Click.
        If Div0.Visible And Not Mod0.Enabled And Not Run0.Enabled Then
            If Len(GetClassesStr(cblClasses0)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod0.Text & "|" & Run0.Text & "|" & GetClassesStr(cblClasses0)
            End If
        End If
        If Div1.Visible And Not Mod1.Enabled And Not Run1.Enabled Then
            If Len(GetClassesStr(cblClasses1)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod1.Text & "|" & Run1.Text & "|" & GetClassesStr(cblClasses1)
            End If
        End If
        If Div2.Visible And Not Mod2.Enabled And Not Run2.Enabled Then
            If Len(GetClassesStr(cblClasses2)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod2.Text & "|" & Run2.Text & "|" & GetClassesStr(cblClasses2)
            End If
        End If
        If Div3.Visible And Not Mod3.Enabled And Not Run3.Enabled Then
            If Len(GetClassesStr(cblClasses3)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod3.Text & "|" & Run3.Text & "|" & GetClassesStr(cblClasses3)
            End If
        End If
        If Div4.Visible And Not Mod4.Enabled And Not Run4.Enabled Then
            If Len(GetClassesStr(cblClasses4)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod4.Text & "|" & Run4.Text & "|" & GetClassesStr(cblClasses4)
            End If
        End If
        If Div5.Visible And Not Mod5.Enabled And Not Run5.Enabled Then
            If Len(GetClassesStr(cblClasses5)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod5.Text & "|" & Run5.Text & "|" & GetClassesStr(cblClasses5)
            End If
        End If
        If Div6.Visible And Not Mod6.Enabled And Not Run6.Enabled Then
            If Len(GetClassesStr(cblClasses6)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod6.Text & "|" & Run6.Text & "|" & GetClassesStr(cblClasses6)
            End If
        End If
        If Div7.Visible And Not Mod7.Enabled And Not Run7.Enabled Then
            If Len(GetClassesStr(cblClasses7)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod7.Text & "|" & Run7.Text & "|" & GetClassesStr(cblClasses7)
            End If
        End If
        If Div8.Visible And Not Mod8.Enabled And Not Run8.Enabled Then
            If Len(GetClassesStr(cblClasses8)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod8.Text & "|" & Run8.Text & "|" & GetClassesStr(cblClasses8)
            End If
        End If
        If Div9.Visible And Not Mod9.Enabled And Not Run9.Enabled Then
            If Len(GetClassesStr(cblClasses9)) > 0 Then
                'Append
                GetModuleStr = IIf(Len(GetModuleStr) > 0, GetModuleStr & "||", "") & Mod9.Text & "|" & Run9.Text & "|" & GetClassesStr(cblClasses9)
            End If
        End If
        Return GetModuleStr
    End Function

    ''' <summary>
    ''' Uses the same row filter as GetModuleStr but keeps only the module codes, joined with ", ".
    ''' Two rows with the same module give the code twice, as in "M1, M1".
    ''' </summary>
    Private Function GetModuleTitleStr() As String
        GetModuleTitleStr = ""

        If Div0.Visible And Not Mod0.Enabled And Not Run0.Enabled Then
            If Len(GetClassesStr(cblClasses0)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod0.Text
            End If
        End If
        If Div1.Visible And Not Mod1.Enabled And Not Run1.Enabled Then
            If Len(GetClassesStr(cblClasses1)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod1.Text
            End If
        End If
        If Div2.Visible And Not Mod2.Enabled And Not Run2.Enabled Then
            If Len(GetClassesStr(cblClasses2)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod2.Text
            End If
        End If
        If Div3.Visible And Not Mod3.Enabled And Not Run3.Enabled Then
            If Len(GetClassesStr(cblClasses3)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod3.Text
            End If
        End If
        If Div4.Visible And Not Mod4.Enabled And Not Run4.Enabled Then
            If Len(GetClassesStr(cblClasses4)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod4.Text
            End If
        End If
        If Div5.Visible And Not Mod5.Enabled And Not Run5.Enabled Then
            If Len(GetClassesStr(cblClasses5)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod5.Text
            End If
        End If
        If Div6.Visible And Not Mod6.Enabled And Not Run6.Enabled Then
            If Len(GetClassesStr(cblClasses6)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod6.Text
            End If
        End If
        If Div7.Visible And Not Mod7.Enabled And Not Run7.Enabled Then
            If Len(GetClassesStr(cblClasses7)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod7.Text
            End If
        End If
        If Div8.Visible And Not Mod8.Enabled And Not Run8.Enabled Then
            If Len(GetClassesStr(cblClasses8)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod8.Text
            End If
        End If
        If Div9.Visible And Not Mod9.Enabled And Not Run9.Enabled Then
            If Len(GetClassesStr(cblClasses9)) > 0 Then
                'Append
                GetModuleTitleStr = IIf(Len(GetModuleTitleStr) > 0, GetModuleTitleStr & ", ", "") & Mod9.Text
            End If
        End If
        Return GetModuleTitleStr
    End Function

    ''' <summary>
    ''' Links a new booking to each module, run and class of GetModuleStr (the FBM rows that
    ''' ModuleScheduling, ModuleAssignFacility and the reports select by), and keeps the module
    ''' string and the lesson type in UDF0 and UDF1.
    ''' </summary>
    Private Sub AddBookingModules(ByVal FacilityBookingID As Integer)
        ' Opens one connection per booking, so a repeat submission opens one connection for each
        ' day it inserts.
        Using conn As New System.Data.SqlClient.SqlConnection(ConnStr)
            conn.Open()
            ' UDF0 gets the full module string, for example "M1|R1|A,B||M2|R2|C", and UDF1 gets
            ' the selected lesson type.
            Dim cmd As New System.Data.SqlClient.SqlCommand("UPDATE tblFAFacilityBooking SET UDF0 = @Mods, UDF1 = @Type WHERE FacilityBookingID = @ID", conn)
            cmd.Parameters.AddWithValue("@Mods", GetModuleStr())
            cmd.Parameters.AddWithValue("@Type", ddlLLessonType.SelectedValue)
            cmd.Parameters.AddWithValue("@ID", FacilityBookingID)
            cmd.ExecuteNonQuery()
            ' Splitting on "||" gives one part per row, and splitting on "|" gives its module, run
            ' and class list. The example string above produces three link rows: A, B and C.
            For Each ModRun As String In Split(GetModuleStr(), "||")
                Dim Parts() As String = Split(ModRun, "|")
                ' GetModuleStr includes a row only when at least one class is ticked, so Parts(2)
                ' is never empty here.
                For Each ClassCode As String In Split(Parts(2), ",")
                    cmd = New System.Data.SqlClient.SqlCommand("INSERT INTO tblFAFacilityBookingModules (FacilityBookingID, ModuleCode, RunCode, ClassCode) VALUES (@ID, @Mod, @Run, @Class)", conn)
                    cmd.Parameters.AddWithValue("@ID", FacilityBookingID)
                    cmd.Parameters.AddWithValue("@Mod", Parts(0))
                    cmd.Parameters.AddWithValue("@Run", Parts(1))
                    cmd.Parameters.AddWithValue("@Class", ClassCode)
                    cmd.ExecuteNonQuery()
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Joins the text of the ticked items in list order, as in "A,C" when the first and third are
    ''' ticked. An empty string means nothing is ticked.
    ''' </summary>
    Private Function GetClassesStr(ByVal CBL As CheckBoxList) As String
        GetClassesStr = ""

        For Each li As ListItem In CBL.Items
            If li.Selected Then
                GetClassesStr = IIf(Len(GetClassesStr) > 0, GetClassesStr & ",", "") & li.Text
            End If
        Next
        Return GetClassesStr
    End Function

#End Region

#Region "Control Events"

    ''' <summary>
    ''' Closes the window without adding anything. The call differs from the success path only in
    ''' its empty message and False flag.
    ''' </summary>
    Protected Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        CloseWindow(Page, "", False, "1")
    End Sub

    ''' <summary>
    ''' Reapplies the end date and days visibility when the repeat type changes.
    ''' </summary>
    Protected Sub rblRepeatType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles rblRepeatType.SelectedIndexChanged
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Hides the end date and the weekday list only for "None". Any other value, including no
    ''' selection, shows them.
    ''' </summary>
    Private Sub UpdateUI()
        Select Case rblRepeatType.SelectedValue
            Case "None"
                lblEndDate.Visible = False
                txtEndDate.Visible = False
                lblDays.Visible = False
                cblDays.Visible = False
            Case Else
                lblEndDate.Visible = True
                txtEndDate.Visible = True
                lblDays.Visible = True
                cblDays.Visible = True
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Adds the chosen person and role to the list kept in ViewState across postbacks. Nothing
    ''' happens unless a person with a positive RoleID is selected.
    ''' </summary>
    Protected Sub btnAddPerson_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddPerson.Click
        If RoleID.RoleID > 0 Then
            ' The IDs are stored as brace-wrapped tokens, such as "{12}{7}". The braces keep a
            ' search for "{1}" from matching inside "{12}", so each person is added only once.
            If InStr(NZStr(Me.ViewState("RoleIDs"), ""), "{" & RoleID.RoleID & "}") <= 0 Then
                Me.ViewState("RoleIDs") = NZStr(Me.ViewState("RoleIDs"), "") & "{" & RoleID.RoleID & "}"

                Dim RoleIDStr As String = NZStr(Me.ViewState("RoleIDStr"), "")
                ' Each entry has the form id|role|0, and entries are joined with "||", as in
                ' "12|RoleA|0||7|RoleB|0".
                Me.ViewState("RoleIDStr") = IIf(Len(RoleIDStr) > 0, RoleIDStr & "||", "") & RoleID.RoleID & "|" & ddlRole.SelectedValue & "|0"

                lblPersons.Text = IIf(Len(lblPersons.Text) > 0, lblPersons.Text & ", ", "") & RoleID.Text & " (" & ddlRole.SelectedValue & ")"

                ' Resets the selector so that the next click needs a new choice. Clicking again
                ' without one does nothing.
                RoleID.RoleID = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears both ViewState lists and the label together, so the duplicate check and the shown
    ''' names stay in step.
    ''' </summary>
    Protected Sub btnClearPersons_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearPersons.Click
        Me.ViewState("RoleIDs") = ""
        Me.ViewState("RoleIDStr") = ""
        lblPersons.Text = ""
    End Sub


End Class
