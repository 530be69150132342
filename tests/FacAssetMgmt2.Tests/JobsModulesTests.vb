Imports System.Text.RegularExpressions

''' <summary>
''' The home page, course-module timetabling (ModuleScheduling, ModuleAddSchedule,
''' ModuleAssignFacility) and the term reports, through the running site. Each test makes its own
''' module run on far-future Mondays and removes its bookings, module links and module afterwards.
''' Seed facilities: Seminar Room SR-101 (30 seats) and Seminar Room SR-102 (40 seats), both in
''' the North area.
''' </summary>
Public Class JobsModulesTests
    Implements IDisposable

    Private Shared ReadOnly Rnd As New Random()
    Private ReadOnly ModCode As String = "J12M" & Rnd.Next(100000, 999999)
    Private ReadOnly RunCode As String = "J12R" & Rnd.Next(100000, 999999)
    Private ReadOnly Monday As Date = New Date(2046, 1, 1).AddDays(7 * Rnd.Next(0, 2500) + (8 - New Date(2046, 1, 1).DayOfWeek) Mod 7)

    Public Sub New()
        Exec("INSERT INTO tblFAModulesLookup (ModuleCode, RunCode, ModuleTitle, Classes, StartDate, EndDate) VALUES (@p0, @p1, 'Test module', 'X1,X2', @p2, @p3)",
             ModCode, RunCode, Monday, Monday.AddDays(60))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID IN (SELECT FacilityBookingID FROM tblFAFacilityBookingModules WHERE ModuleCode = @p0) OR BookingTitle = @p1", ModCode, "Test " & ModCode)
        Exec("DELETE FROM tblFAFacilityBookingModules WHERE ModuleCode = @p0", ModCode)
        Exec("DELETE FROM tblFAModulesLookup WHERE ModuleCode = @p0", ModCode)
        Exec("DELETE FROM tblSecLookup WHERE LookupCat = 'FacBookTermPeriod' AND LookupKey = '1'")
    End Sub

    Private Shared Function D(value As Date) As String
        Return value.ToString("dd MM yyyy")
    End Function

    ''' <summary>A lesson of class X1 as ModuleAddSchedule leaves it, with the area the booking form gives.</summary>
    Private Function AddLesson(day As Date, fromHour As Integer, tillHour As Integer, seats As Integer, Optional facilityID As Integer = 0, Optional status As String = "L", Optional roomType As String = "SEM") As Integer
        Dim id = CInt(Query("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle, RoomType, SeatingCapacity, BookingType, UDF1, Area) " &
                            "VALUES (@p0, @p1, @p2, 1, @p3, @p4, @p6, @p5, 'L', 'LEC', 'North'); SELECT SCOPE_IDENTITY() AS ID",
                            facilityID, day.AddHours(fromHour), day.AddHours(tillHour), status, "Test " & ModCode, seats, roomType).Rows(0)(0))
        Exec("INSERT INTO tblFAFacilityBookingModules (FacilityBookingID, ModuleCode, RunCode, ClassCode) VALUES (@p0, @p1, @p2, 'X1')", id, ModCode, RunCode)
        Return id
    End Function

    ''' <summary>ModuleScheduling with the test's module, run and class X1 chosen.</summary>
    Private Sub OpenSchedule(web As WebSession)
        web.Get("/FacAssetMgmt/Facility/ModuleScheduling.aspx")
        web.PostBack("ddlModule", "", New Dictionary(Of String, String) From {{"ddlModule", ModCode}})
        web.PostBack("ddlRun", "", New Dictionary(Of String, String) From {{"ddlRun", RunCode}})
        web.PostBack("rblClass$0", "", New Dictionary(Of String, String) From {{"rblClass", "X1"}})
    End Sub

    Private Function Lessons() As DataTable
        Return Query("SELECT FB.FacilityBookingID, FB.FacilityID, FB.ApprovalStatus, FB.DateFrom FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilityBookingModules FBM " &
                     "ON FBM.FacilityBookingID = FB.FacilityBookingID WHERE FBM.ModuleCode = @p0 AND FBM.ClassCode = 'X1' ORDER BY FB.DateFrom", ModCode)
    End Function

    ' The start-up hook answers OK; the home page shows each login the tiles CheckMyAccess
    ' allows, and a login's count of live bookings follows a booking being made.
    <Fact>
    Public Sub HomePageShowsAllowedTilesAndLiveBookingCounts()
        Dim admin As New WebSession("admin"), requester As New WebSession("requester")
        Assert.Equal("OK", admin.Get("/FacAssetMgmt/Init.ashx"))
        Dim tiles = Function(html As String) Regex.Matches(html, "<a id='\w+b'").Count
        Assert.Equal(4, tiles(requester.Get("/FacAssetMgmt/Main.aspx")))
        Assert.True(tiles(admin.Get("/FacAssetMgmt/Main.aspx")) > 4)
        Assert.Contains("Manage Facility Bookings", admin.Html)
        Assert.DoesNotContain("Setup / Manage Facilities", requester.Html)

        Dim loginID = CInt(Query("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (@p0, @p0); SELECT SCOPE_IDENTITY() AS ID", ModCode).Rows(0)(0))
        Exec("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (2, @p0)", loginID)
        Try
            Dim user As New WebSession(ModCode)
            Assert.DoesNotContain("You currently have", user.Get("/FacAssetMgmt/Main.aspx"))
            Exec("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle) VALUES (1, @p0, @p1, @p2, 'P', @p3)",
                 Monday.AddHours(9), Monday.AddHours(10), loginID, "Test " & ModCode)
            Assert.Contains("You currently have 1 pending facility booking applications", user.Get("/FacAssetMgmt/Main.aspx"))
        Finally
            Exec("DELETE FROM tblSecGroupPersons WHERE LoginID = @p0; DELETE FROM tblSecLogins WHERE LoginID = @p0", loginID)
        End Try
    End Sub

    ' Add a weekly class over four weeks, see its four bookings, assign a facility to them,
    ' then delete (cancel) one from the list.
    <Fact>
    Public Sub ModuleTimetablingAddsListsAssignsAndCancels()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/ModuleAddSchedule.aspx?MC=" & ModCode & "&MR=" & RunCode)
        web.PostBack("rblRepeatType$1", "", New Dictionary(Of String, String) From {{"rblRepeatType", "Weekly"}})
        web.PostBack("", "", New Dictionary(Of String, String) From {
            {"cblClasses0$0", "X1"}, {"txtStartDate", D(Monday)}, {"txtEndDate", D(Monday.AddDays(27))}, {"cblDays$0", "1"},
            {"ddlFromHH", "09"}, {"ddlTillHH", "11"}, {"ddlLLessonType", "LEC"}, {"ddlLRoomType", "SEM"}, {"txtLCapacity", "25"}}, "btnSubmit")
        Assert.Contains("Schedule added.", web.Html)
        Dim rows = Lessons()
        Assert.Equal(4, rows.Rows.Count)
        Assert.Equal(Monday.AddDays(21).AddHours(9), CDate(rows.Rows(3)("DateFrom")))

        OpenSchedule(web)
        Assert.Equal(4, Regex.Matches(web.Html, "name=""([^""]*cbxSelect)""").Count)
        Assert.Contains("LEC: 8 Hours", web.Html)

        ' The lesson's area is given in the booking form (ModuleScheduling's Edit); the facility must match it.
        Exec("UPDATE tblFAFacilityBooking SET Area = 'North' WHERE FacilityBookingID IN (SELECT FacilityBookingID FROM tblFAFacilityBookingModules WHERE ModuleCode = @p0)", ModCode)
        Dim assign As New WebSession("admin")
        assign.Get("/FacAssetMgmt/Facility/ModuleAssignFacility.aspx?MC=" & ModCode & "&RC=" & RunCode & "&CC=X1")
        Assert.Contains("SR-101", assign.Html)
        assign.PostBack(Regex.Match(assign.Html, "__doPostBack\(&#39;([^&]*lbnAssign)&#39;").Groups(1).Value)
        Assert.Contains("Facility assignment successful", assign.Html)
        Assert.All(Lessons().Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal("P", CStr(r("ApprovalStatus"))))
        Assert.All(Lessons().Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(1, CInt(r("FacilityID"))))

        web.PostBack("rblClass$0", "", New Dictionary(Of String, String) From {{"rblClass", "X1"}})
        Dim first = Regex.Match(web.Html, "name=""([^""]*cbxSelect)""").Groups(1).Value
        web.PostBack("scbtnDel", "", New Dictionary(Of String, String) From {{first, "on"}})
        Assert.Equal("C", CStr(Lessons().Rows(0)("ApprovalStatus")))
        Assert.Contains("SR-101", web.Html)
    End Sub

    ' A module confirmed in an added row, with the first row left empty, bounds the schedule by its run.
    <Fact>
    Public Sub ModuleAddScheduleTakesTheRunOfAnAddedRow()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/ModuleAddSchedule.aspx")
        web.PostBack("rblRepeatType$1", "", New Dictionary(Of String, String) From {{"rblRepeatType", "Weekly"}})
        web.PostBack(button:="btnAddModuleClasses")
        web.PostBack("", "", New Dictionary(Of String, String) From {{"Mod1", ModCode}, {"Run1", RunCode}}, "btnChkMod1")
        web.PostBack("", "", New Dictionary(Of String, String) From {
            {"cblClasses1$0", "X1"}, {"txtStartDate", D(Monday)}, {"txtEndDate", D(Monday.AddDays(6))}, {"cblDays$0", "1"},
            {"ddlFromHH", "09"}, {"ddlTillHH", "11"}, {"ddlLLessonType", "LEC"}, {"ddlLRoomType", "SEM"}, {"txtLCapacity", "25"}}, "btnSubmit")
        Assert.Contains("Schedule added.", web.Html)
        Assert.Equal(1, Lessons().Rows.Count)
    End Sub

    ' The three reports over the dates entered, their CSV files, and the term summary's
    ' message for an end date before the start.
    <Fact>
    Public Sub ReportsShowTheLessonsAndExportCsv()
        For w = 0 To 3
            AddLesson(Monday.AddDays(7 * w), 9, 11, 25, 1, "P")
        Next
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/ModuleSchedulingOutput.aspx")
        web.PostBack("ddlRun", "", New Dictionary(Of String, String) From {{"ddlRun", RunCode}})
        Dim dates = New Dictionary(Of String, String) From {{"chkModules$0", ModCode}, {"txtStartDate", D(Monday)}, {"txtEndDate", D(Monday.AddDays(27))}}
        web.PostBack("", "", dates, "btnGenerate")
        Assert.Equal(4, Regex.Matches(web.Html, ModCode & " X1 09:00-11:00 Seminar Room SR-101 \(LEC\)").Count)
        web.PostBack("", "", dates, "btnExport")
        Assert.Equal(4, Regex.Matches(web.Html, "(?m)^Mon,[^,]*," & ModCode & " X1 09:00-11:00 Seminar Room SR-101 \(LEC\),,").Count)

        web.Get("/FacAssetMgmt/Facility/ResourceCapacityModules.aspx")
        web.PostBack("", "", dates, "btnGenerate")
        Assert.Contains(ModCode, web.Html)
        web.PostBack("", "", dates, "btnExport")
        Assert.Contains(RunCode & "," & ModCode & ",X1,LEC,SEM,25,4", web.Html)

        web.Get("/FacAssetMgmt/Facility/FacBookingTermSummary.aspx")
        web.PostBack("", "", dates, "btnExport")
        Assert.Equal(4, Regex.Matches(web.Html, "SR-101: Test " & ModCode & " \(Pending\)").Count)
        web.PostBack("", "", New Dictionary(Of String, String) From {{"txtStartDate", D(Monday.AddDays(7))}, {"txtEndDate", D(Monday)}}, "btnGenerate")
        Assert.Contains("Start date must be less than End date.", web.Html)
    End Sub

    ' The term table: one row a day from start to end; a booking fills each slot it overlaps, and a
    ' booking that only touches a slot's edge stays out of it.
    <Theory>
    <InlineData(11, 13, "09:00-12:00,12:30-15:30")>
    <InlineData(12, 12.5, "")>
    <InlineData(15.5, 16, "")>
    <InlineData(18, 20, "16:00-19:00,19:00-22:00")>
    Public Sub TermTableFillsTheSlotsABookingOverlaps(fromHour As Double, tillHour As Double, slots As String)
        Exec("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle) VALUES (2, @p0, @p1, 1, 'A', @p2)",
             Monday.AddDays(1).AddHours(fromHour), Monday.AddDays(1).AddHours(tillHour), "Test " & ModCode)
        Dim t = Query("EXEC dbo.spFA_GenTermTable 'J12Term', '" & Monday.ToString("d MMM yyyy") & "', '" & Monday.AddDays(2).ToString("d MMM yyyy") &
                      "', '09:00-12:00,12:30-15:30,16:00-19:00,19:00-22:00';" & vbCrLf & "SELECT * FROM ##J12Term ORDER BY CONVERT(datetime,[Date])")
        Assert.Equal(3, t.Rows.Count)
        Assert.Equal("Tue", CStr(t.Rows(1)("Day")))
        Dim filled = t.Columns.Cast(Of DataColumn)().Skip(2).Where(Function(c) CStr(If(TypeOf t.Rows(1)(c) Is DBNull, "", t.Rows(1)(c))).Contains("Test " & ModCode)).Select(Function(c) c.ColumnName)
        Assert.Equal(slots, String.Join(",", filled))
    End Sub

    ' The module timetable puts a lesson in the morning before noon, the afternoon before five, else the evening.
    <Theory>
    <InlineData(8, "Morning")>
    <InlineData(12, "Afternoon")>
    <InlineData(17, "Evening")>
    Public Sub ModuleTimetablePutsLessonsInTheirPartOfDay(fromHour As Integer, part As String)
        AddLesson(Monday, fromHour, fromHour + 1, 20)
        Dim t = Query("SELECT * FROM fnFA_GenTermTable('" & Monday.ToString("yyyy-MM-dd") & "', '" & Monday.ToString("yyyy-MM-dd") & "', @p0, @p1, 0)", RunCode, "{" & ModCode & "}")
        Assert.Equal(1, t.Rows.Count)
        Assert.Contains(ModCode & " X1 " & fromHour.ToString("00") & ":00", CStr(t.Rows(0)(part)))
    End Sub

    ' Capacity against demand: ModuleAssignFacility offers only rooms of the type asked for that seat
    ' the requested capacity, and counts as free only the lessons no booking of the room overlaps.
    <Theory>
    <InlineData(25, 0, "SR-101 4,SR-102 4")>
    <InlineData(35, 0, "SR-102 4")>
    <InlineData(25, 2, "SR-101 4,SR-102 3")>
    <InlineData(45, 0, "")>
    Public Sub AssignFacilityOffersRoomsThatSeatTheDemand(seats As Integer, clashWeek As Integer, offered As String)
        For w = 0 To 3
            AddLesson(Monday.AddDays(7 * w), 9, 11, seats)
        Next
        If clashWeek > 0 Then
            Exec("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle, RoomType, Area) VALUES (2, @p0, @p1, 1, 'A', @p2, 'SEM', 'North')",
                 Monday.AddDays(7 * clashWeek).AddHours(10), Monday.AddDays(7 * clashWeek).AddHours(12), "Test " & ModCode)
        End If
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/ModuleAssignFacility.aspx?MC=" & ModCode & "&RC=" & RunCode & "&CC=X1")
        Dim rows = Regex.Matches(web.Html, "<td>Seminar Room (SR-\d+)</td><td>\d*</td><td>\d+</td><td>(\d+)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value)
        Assert.Equal(offered, String.Join(",", rows))
        If offered = "" Then Assert.Contains("There are no matching facility of type Seminar Room", web.Html)
    End Sub

    ' Only available rooms are offered, by their seating capacity; a room type with no room in the
    ' area empties the list.
    <Fact>
    Public Sub AssignFacilityOffersAvailableRoomsBySeatsAndClearsForATypeWithNone()
        AddLesson(Monday, 9, 11, 35)
        AddLesson(Monday.AddDays(7), 9, 11, 35, roomType:="LT")
        Exec("INSERT INTO tblFAFacilities (Facility, FacilityStatus, FacilityType, Location, Capacity, SeatingCapacity, Target, AdminTarget, UDF1, CreatedBy) VALUES " &
             "(@p0, 'A', 'SEM', 'North\B1', 20, 40, '{Everyone}', '{Facility Admin}', 'North', 1), (@p1, 'X', 'SEM', 'North\B1', 50, 50, '{Everyone}', '{Facility Admin}', 'North', 1)",
             ModCode & "A", ModCode & "X")
        Try
            Dim web As New WebSession("admin")
            web.Get("/FacAssetMgmt/Facility/ModuleAssignFacility.aspx?MC=" & ModCode & "&RC=" & RunCode & "&CC=X1")
            Dim sem = web.PostBack("ddlRoomType", "", New Dictionary(Of String, String) From {{"ddlRoomType", "SEM"}})
            Assert.Contains(">" & ModCode & "A<", sem)
            Assert.DoesNotContain(ModCode & "X", sem)
            Dim lt = web.PostBack("ddlRoomType", "", New Dictionary(Of String, String) From {{"ddlRoomType", "LT"}})
            Assert.Contains("There are no matching facility of type Lecture Theatre", lt)
            Assert.DoesNotContain("SR-102", lt)
        Finally
            Exec("DELETE FROM tblFAFacilities WHERE Facility IN (@p0, @p1)", ModCode & "A", ModCode & "X")
        End Try
    End Sub

    ' Capacity against demand in ModuleScheduling: a lesson keeps its room while the room seats the new
    ' capacity and the type stays; otherwise the room is released and the lesson goes back to planning.
    <Theory>
    <InlineData(28, "", 1, "P", "SEM")>
    <InlineData(35, "", 0, "L", "SEM")>
    <InlineData(25, "LT", 0, "L", "LT")>
    Public Sub ChangingCapacityOrTypeKeepsOnlyARoomThatFits(seats As Integer, roomType As String, facilityID As Integer, status As String, newType As String)
        Dim id = AddLesson(Monday, 9, 11, 25, 1, "P")
        Dim web As New WebSession("admin")
        OpenSchedule(web)
        Dim box = Regex.Match(web.Html, "name=""([^""]*cbxSelect)""").Groups(1).Value
        web.PostBack("scbtnChgFTnCap", "", New Dictionary(Of String, String) From {{box, "on"}, {"txtCapacity", seats.ToString()}, {"ddlRoomType", roomType}})
        Dim r = Query("SELECT FacilityID, ApprovalStatus, SeatingCapacity, RoomType, UDF8 FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id).Rows(0)
        Assert.Equal(New Object() {facilityID, status, seats, newType, newType}, r.ItemArray.Select(Function(v) If(TypeOf v Is String, v, CObj(CInt(v)))).ToArray())
    End Sub
End Class
