Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions

' The scheduling jobs through the running site: admins process bookings (BookingListing*, ExportFacStatus, AdminFacBookEdit),
' plan them (AdminFacBookMain2/3) and everyone views the schedules (FacBookCalendarView*, FacBookingWeekly*, FacBookingMonthly*).
Public Class JobsScheduleTests
    ' Nine days ahead: inside BookingListing_HOPE's default 30 days and a few scheduler steps from today.
    Private Shared ReadOnly Day As Date = Date.Today.AddDays(9)
    ''' <summary>
    ''' Every page URL in these tests is this prefix plus a page name, so the facility pages are
    ''' reached relative to the site root.
    ''' </summary>
    Private Const F = "/FacAssetMgmt/Facility/"

    ''' <summary>A booking of facility fac from Day + hour for the given hours; returns its ID.</summary>
    Private Shared Function Book(fac As Integer, hour As Double, hours As Double, status As String, title As String,
                                 Optional by As Integer = 2, Optional purpose As String = Nothing) As Integer
        ' The title goes into both BookingTitle and RequestComments, and the booker into both
        ' RequestedBy and CreatedBy. Purpose is DBNull unless given. SCOPE_IDENTITY yields the new
        ' ID, which CInt narrows. For example, Book(2, 20, 1, ...) books Day 20:00 to 21:00, and a
        ' negative hour starts before Day.
        Return CInt(Scalar("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, CreatedBy, ApprovalStatus, BookingTitle, BookingType, Purpose, RequestComments) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p3, @p4, @p5, 'M', @p6, @p5); SELECT SCOPE_IDENTITY();",
                        fac, Day.AddHours(hour), Day.AddHours(hour + hours), by, status, title, If(purpose, CObj(DBNull.Value))))
    End Function

    ''' <summary>
    ''' Rows in tblFAFacBookDontShowMonthly go first so that no hide marker outlives its booking. An
    ''' ID of 0 (a booking never made) matches nothing and deletes nothing.
    ''' </summary>
    Private Shared Sub Drop(ParamArray ids() As Integer)
        For Each id In ids : Exec("DELETE FROM tblFAFacBookDontShowMonthly WHERE FacilityBookingID = @p0; DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id) : Next
    End Sub

    ''' <summary>
    ''' "t9" plus eight hex digits of a new GUID gives each test a title prefix of its own. The
    ''' title filter then lists only that test's bookings, and a LIKE tag% cleanup removes only
    ''' them.
    ''' </summary>
    Private Shared ReadOnly Tag As Func(Of String) = Function() "t9" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Reads the booking's ApprovalStatus letter. The listing theory expects Nothing from it once
    ''' the row has been deleted.
    ''' </summary>
    Private Shared ReadOnly Status As Func(Of Integer, String) = Function(id) CStr(Scalar("SELECT ApprovalStatus FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id))
    ' The appointment IDs a scheduler shows (posted back on a click, or handed to the page's client handler); a listing's row of one booking.
    Private Shared ReadOnly Shown As Func(Of String, List(Of String)) = Function(html) Regex.Matches(html, "(?:click:|get_id:function\(\){return &#39;)(\w+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    ''' <summary>
    ''' Matches the table row whose cell after a previous cell is exactly the ID, so 12 does not
    ''' match a cell holding 123. The tempered (?!&lt;/tr&gt;) keeps the match inside one row. The
    ''' result is "" when the booking is not listed, which callers test with &lt;&gt; "" and
    ''' NotEmpty.
    ''' </summary>
    Private Shared ReadOnly Row As Func(Of String, Integer, String) = Function(html, id) Regex.Match(html, "<tr>(?:(?!</tr>).)*?</td><td>" & id & "</td>.*?</tr>", RegexOptions.Singleline).Value

    ''' <summary>Posts a listing page back with the row of booking id ticked; the requestor box is posted empty, as a browser sends it.</summary>
    Private Shared Sub Post(web As WebSession, target As String, id As Integer, Optional more As Dictionary(Of String, String) = Nothing)
        ' The caller's dictionary is filled in place, and a new one is made when none is given.
        Dim f = If(more, New Dictionary(Of String, String))
        f("txtRequestor") = ""
        ' The checkbox name ending in cbxSelect is taken from the booking's own row. An ID of 0
        ' ticks nothing, as generate, paging and sort posts need.
        If id > 0 Then f(Regex.Match(Row(web.Html, id), "name=""([^""]*cbxSelect)""").Groups(1).Value) = "on"
        web.PostBack(target, "", f)
    End Sub

    Private Shared Sub Filter(web As WebSession, title As String)
        ' An empty ddlStatus lists every status, so pending, approved and denied rows of the tag
        ' all show.
        Post(web, "btnGenerate", 0, WebSession.Fields("txtTitle", title, "ddlStatus", ""))
    End Sub

    ''' <summary>Moves a scheduler page on to the week or month (or, for a day view, the day) of Day.</summary>
    Private Shared Sub GoToDay(web As WebSession, page As String)
        ' wk steps a date back to its Monday: (DayOfWeek + 6) Mod 7 is the number of days since
        ' Monday, so a Sunday (0) goes back 6 and a Wednesday (3) goes back 2.
        Dim t = Date.Today, wk = Function(d As Date) d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
        ' The step count is whole weeks between the two Mondays, month indexes apart
        ' (year*12+month), or plain days for any other page name. For example, a Saturday today
        ' puts Day on the Monday after next: the Mondays are 14 days apart, so 2 week steps. For a
        ' day page it is 9 steps.
        Dim n = If(page.Contains("Weekly"), (wk(Day) - wk(t)).Days \ 7,
                   If(page.Contains("Monthly"), Day.Year * 12 + Day.Month - t.Year * 12 - t.Month, (Day - t).Days))
        ' Each "next" command on the scheduler moves one period, and n = 0 posts nothing.
        For i = 1 To n : web.PostBack("rsBookings", "next") : Next
    End Sub

    <Fact>
    Public Sub NewUser_ApprovesRejectsMailsViewsAndMoves()
        ' Two pending bookings on facility 2, from 20:00 to 21:00 and from 21:30 to 22:30, both
        ' tagged.
        Dim t = Tag(), a = Book(2, 20, 1, "P", t & "a"), b = Book(2, 21.5, 1, "P", t & "b")
        Try
            Dim web As New WebSession("admin")
            web.Get(F & "BookingListing.aspx")
            Filter(web, t)
            Post(web, "btnApproveChecked", a)
            ' hApprovalComments carries the rejection reason, which the mail and the listing later
            ' show.
            Post(web, "btnRejectChecked", b, WebSession.Fields("hApprovalComments", "Room taken"))
            Assert.Contains("<td>Approved</td>", Row(web.Html, a))
            Assert.Contains("<td>Denied</td>", Row(web.Html, b))
            ' Climbs from the test output folder until a folder holding src/web.config, then takes
            ' .run/mail beneath it.
            Dim mail = AppDomain.CurrentDomain.BaseDirectory   ' the site's pickup folder: .run/mail beside src (web.config)
            While Not File.Exists(Path.Combine(mail, "src", "web.config")) : mail = Path.GetDirectoryName(mail.TrimEnd("/"c, "\"c)) : End While
            mail = Path.Combine(mail, ".run", "mail")
            ' Files already present are remembered so that only mail produced by this send is
            ' read. The snapshot is empty when the folder does not yet exist.
            Dim before = If(Directory.Exists(mail), Directory.GetFiles(mail, "*.eml"), {})
            Post(web, "btnSendEmail", 0)
            ' Keeps the new files addressed to the requester. Each body is the text after the
            ' first blank line, base64-decoded as UTF-8.
            Dim mails = Directory.GetFiles(mail, "*.eml").Except(before).Select(Function(m) File.ReadAllText(m)).
                Where(Function(m) m.Contains("To: requester@example.org")).
                Select(Function(m) Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(1).Replace(vbCrLf, "").Trim()))).ToList()
            ' One mail to the requester must cover both bookings, the Denied outcome and the
            ' reason.
            Assert.Contains(mails, Function(m) m.Contains(t & "a") AndAlso m.Contains(t & "b") AndAlso m.Contains("Denied") AndAlso m.Contains("Room taken"))
            ' The day view for Day shows the approved booking but not the denied one, and the day
            ' before shows neither.
            Assert.Contains(a.ToString(), Shown(web.Get(F & "FacBookCalendarView.aspx?Date=" & Day.ToString("yyyy-MM-dd"))))
            Assert.DoesNotContain(b.ToString(), Shown(web.Html))
            Assert.DoesNotContain(a.ToString(), Shown(web.Get(F & "FacBookCalendarView.aspx?Date=" & Day.AddDays(-1).ToString("yyyy-MM-dd"))))
            ' The weekly and monthly schedules, stepped on to Day's week or month, both show the
            ' approved booking.
            For Each page In {"FacBookingWeekly.aspx", "FacBookingMonthly.aspx"}
                web.Get(F & page) : GoToDay(web, page)
                Assert.Contains(a.ToString(), Shown(web.Html))
            Next
            ' "Main3" names neither Weekly nor Monthly, so GoToDay steps this scheduler day by
            ' day.
            web.Get(F & "AdminFacBookMain3.aspx") : GoToDay(web, "Main3")
            Dim fmt = "yyyy-MM-dd HH:mm"
            ' The update command is "update:ID|from|to" with yyyy-MM-dd HH:mm times, and it moves
            ' the booking to 21:00 to 22:00.
            web.PostBack("rsBookings", "update:" & a & "|" & Day.AddHours(21).ToString(fmt) & "|" & Day.AddHours(22).ToString(fmt))
            Assert.Equal(Day.AddHours(21), CDate(Scalar("SELECT DateFrom FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", a)))
            Assert.Equal(Day.AddHours(22), CDate(Scalar("SELECT DateTo FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", a)))
            ' The redrawn scheduler shows the new time range as well as the database holding it.
            Assert.Contains("21:00-22:00", web.Html)
        Finally
            ' Runs even when an assertion fails, so tagged rows do not pile up between runs.
            Drop(a, b)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel leaves C, delete removes the row (Status gives Nothing), approve leaves A, reject
    ''' leaves D. Assign leaves the status P but moves the booking to the facility in ddlFac.
    ''' </summary>
    <Theory, InlineData("BookingListing.aspx", "btnCancelChecked", "C"), InlineData("BookingListing.aspx", "btnDeleteChecked", Nothing),
     InlineData("BookingListing_HOPE.aspx", "btnApproveChecked", "A"), InlineData("BookingListing_SOLNEZO.aspx", "btnRejectChecked", "D"),
     InlineData("BookingListing_SOLNEZO.aspx", "btnAssignChecked", "P")>
    Public Sub Listing_ActsOnTheTickedBookingOnly(page As String, button As String, expected As String)
        ' Two adjacent half-hour pending bookings on facility 3. The second also carries the tag
        ' in its title, so both are listed and only the tick tells them apart.
        Dim t = Tag(), id = Book(3, 6, 0.5, "P", t), other = Book(3, 6.5, 0.5, "P", t & "x")
        Try
            Dim web As New WebSession("admin")
            web.Get(F & page)
            Filter(web, t)
            ' ddlFac = 2 is posted with every button, but only the assign case expects the
            ' facility to change.
            Post(web, button, id, WebSession.Fields("ddlFac", "2"))
            Assert.Equal(expected, Status(id))
            ' After the delete case the facility read is Nothing, and If(..., 3) falls back to 3
            ' so that check still passes.
            Assert.Equal(If(button = "btnAssignChecked", 2, 3), CInt(If(Scalar("SELECT FacilityID FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id), 3)))
            ' The unticked booking must stay pending whatever the button did.
            Assert.Equal("P", Status(other))
        Finally
            Drop(id, other)
        End Try
    End Sub

    ' The counts beside the list keep to the filters but not to the status listed; an end date alone takes in its whole day.
    <Fact>
    Public Sub Listing_CountsEachStatusAndTakesInTheWholeEndDay()
        ' web is declared outside the loop so the last page visited, BookingListing.aspx, stays
        ' open for the end-date check.
        Dim t = Tag(), id = Book(3, 20, 1, "C", t), web As WebSession = Nothing
        Try
            For Each page In {"BookingListing_SOLNEZO.aspx", "BookingListing.aspx"}
                web = New WebSession("admin")
                web.Get(F & page)
                ' Filtering on P|A leaves out the cancelled booking, yet its counter must still
                ' read 1. The counts follow the title filter, not the status.
                Post(web, "btnGenerate", 0, WebSession.Fields("txtTitle", t, "ddlStatus", "P|A"))
                Assert.Matches("id=""lbnCancelledBK""[^>]*><div>1</div>", web.Html)
            Next
            ' The end date is Day with no time. The booking starts at 20:00 on Day and must still
            ' be listed.
            Post(web, "btnGenerate", 0, WebSession.Fields("txtTitle", t, "ddlStatus", "", "txtDateEnd", Day.ToString("d MMM yyyy")))
            Assert.NotEmpty(Row(web.Html, id))
        Finally
            Drop(id)
        End Try
    End Sub

    <Fact>
    Public Sub Listing_SortsPagesAndExports()
        ' 21 approved half-hour bookings from 07:00, titled tag00 to tag20. The last one runs from
        ' 17:00 to 17:30 (7 + 20 * 0.5).
        Dim t = Tag(), ids = Enumerable.Range(0, 21).Select(Function(i) Book(3, 7 + i * 0.5, 0.5, "A", t & i.ToString("00"))).ToList()
        Try
            Dim web As New WebSession("admin")
            web.Get(F & "BookingListing.aspx")
            Filter(web, t)
            ' 21 rows make two pages, and the second page holds a single row, so a page takes 20.
            Assert.Contains(">2</span>", Regex.Match(web.Html, "id=""lblTotalPages"">\d+</span>").Value)
            Post(web, "NextPage", 0)
            Assert.Single(Regex.Matches(web.Html, "cbxSelect""").Cast(Of Match)())
            ' Posting the same column header twice turns the title sort to descending, so the
            ' first ticked row is tag20.
            Post(web, "dgBookings$ctl00$ctl02", 0)                                               ' title, ascending
            Post(web, "dgBookings$ctl00$ctl02", 0)                                               ' title, descending
            Assert.Contains(">" & t & "20<", Regex.Match(web.Html, "cbxSelect"".*?</tr>", RegexOptions.Singleline).Value)
            ' The export handler is fetched with a plain WebClient, outside the session, with Day
            ' as both start and end, status A and the tag as title.
            Dim xlsx = New WebClient().DownloadData(WebSession.Base & F & "ExportFacStatus.ashx?DS=" & Uri.EscapeDataString(Day.ToString("d MMM yyyy")) &
                                                    "&DE=" & Uri.EscapeDataString(Day.ToString("d MMM yyyy")) & "&S=A&BT=" & t)
            ' Distinct makes a title count once even if it appears in more than one part of the
            ' workbook, and all 21 must be present.
            Assert.Equal(21, Regex.Matches(Inflate(xlsx), t & "\d\d<").Cast(Of Match)().Select(Function(m) m.Value).Distinct().Count())
        Finally
            Drop(ids.ToArray())
        End Try
    End Sub

    ''' <summary>A requester's booking made on the form is listed, rejected with a comment, found by its processed date and
    ''' exported through the listing's export link; a booking of a room that approves automatically is approved at once.</summary>
    <Fact>
    Public Sub RequestersBooking_IsListedRejectedWithACommentAndExported_AutoApprovingRoomApprovesAtOnce()
        Dim t = Tag(), requester As New WebSession("requester")
        Try
            ' JobsBookingTests.Book submits the request form as the requester. A booking of SR-101
            ' stays pending, unlike the MR-3 one below.
            Assert.Contains("Booking submitted.", JobsBookingTests.Book(requester, Day.AddHours(18), Day.AddHours(19), "Seminar Room SR-101", t))
            Dim id = CInt(Scalar("SELECT FacilityBookingID FROM tblFAFacilityBooking WHERE BookingTitle = @p0", t))
            Dim web As New WebSession("admin")
            web.Get(F & "BookingListing.aspx")
            Filter(web, t)
            Assert.Contains("<td>Pending</td>", Row(web.Html, id))
            ' The reject button's script asks for comments in the browser, so the test posts the
            ' field that prompt fills.
            Assert.Contains("AskComments(&#39;Reject", web.Html)
            Post(web, "btnRejectChecked", id, WebSession.Fields("hApprovalComments", "Room closed"))   ' as the button's prompt fills it
            Assert.Equal("D", Status(id))
            Dim today = Date.Today.ToString("d MMM yyyy")
            ' The processed-date range of today finds the booking rejected moments ago, and its
            ' row shows the reason.
            Post(web, "btnGenerate", 0, WebSession.Fields("txtTitle", t, "ddlStatus", "", "txtProcessedStart", today, "txtProcessedEnd", today))
            Assert.Contains("<td>Room closed</td>", Row(web.Html, id))
            ' The export link's script: each query value from its filter box.
            Dim boxes = {"DS", "txtDateStart", "DE", "txtDateEnd", "R", "txtRequestor", "F", "txtFacID", "FT", "ddlRoomType", "S", "ddlStatus",
                         "BT", "txtTitle", "PS", "txtProcessedStart", "PE", "txtProcessedEnd"}, form = WebSession.FormFields(web.Html), q = ""
            For i = 0 To boxes.Length - 1 Step 2
                ' Each key must be built in the export link's script from v() of its own box.
                Assert.Matches("ExportFacStatus\.ashx[^;]*[?&]" & boxes(i) & "=' \+ v\('" & boxes(i + 1) & "'\)", web.Html)
                ' Builds the same query the script would send. A box absent from the form
                ' contributes an empty value.
                q &= "&" & boxes(i) & "=" & Uri.EscapeDataString(If(form.ContainsKey(boxes(i + 1)), form(boxes(i + 1)), ""))
            Next
            ' Substring(1) drops the leading "&". The exported workbook must carry the rejection
            ' reason.
            Assert.Contains("Room closed", Inflate(New WebClient().DownloadData(WebSession.Base & F & "ExportFacStatus.ashx?" & q.Substring(1))))

            Assert.Contains("Booking submitted.", JobsBookingTests.Book(requester, Day.AddHours(18), Day.AddHours(19), "Meeting Room MR-3", t & "auto"))
            ' A booking of MR-3 is approved as soon as it is submitted.
            Assert.Equal("A", CStr(Scalar("SELECT ApprovalStatus FROM tblFAFacilityBooking WHERE BookingTitle = @p0", t & "auto")))
        Finally
            ' The LIKE on the tag removes both the rejected and the auto-approved booking.
            Exec("DELETE FROM tblFAFacilityBooking WHERE BookingTitle LIKE @p0", t & "%")
        End Try
    End Sub

    <Fact>
    Public Sub AdminFacBookEdit_ShowsTheBookingAndApprovesItWithComments()
        Dim id = Book(3, 8, 1, "P", Tag())
        Try
            Dim web As New WebSession("admin")
            web.Get(F & "BookingListing.aspx")
            web.Get(F & "AdminFacBookEdit.aspx?FBID=" & id)
            ' The edit page shows the start date in d MM yyyy form.
            Assert.Equal(Day.ToString("d MM yyyy"), WebSession.FormFields(web.Html)("dtFrom"))
            ' The submit button btnApprove is posted along with the comment boxes.
            web.PostBack("", "", WebSession.Fields("txtStaffComments", "See you there", "txtBookComments", ""), "btnApprove")
            ' After approving, the edit page returns to the listing.
            Assert.Contains("BookingListing.aspx", web.Url)
            Assert.Equal("A", Status(id))
            Assert.Equal("See you there", CStr(Scalar("SELECT Comments FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id)))
            ' Approving keeps the booked start time unchanged.
            Assert.Equal(Day.AddHours(8), CDate(Scalar("SELECT DateFrom FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id)))
        Finally
            Drop(id)
        End Try
    End Sub

    <Fact>
    Public Sub Planning_MainLinksToTheScheduler_WhichFiltersCreatesDeletesAndExports_AndTheMonthGridShowsBookings()
        ' made is an Object so Finally can test it for Nothing. whole starts at 0 so Drop ignores
        ' it if it was never booked.
        Dim t = Tag(), id = Book(3, 9, 1, "A", t), made As Object = Nothing, whole = 0
        Try
            Dim web As New WebSession("admin")
            web.Get("/FacAssetMgmt/Main.aspx")
            ' Takes the link from the main page to AdminFacBookMain with an optional digit, or ""
            ' when there is none.
            Dim link = Regex.Match(web.Html, "href='(Facility/AdminFacBookMain\d?\.aspx)'").Groups(1).Value
            Assert.NotEqual("", link)
            web.Get("/FacAssetMgmt/" & link) : GoToDay(web, "Main3")
            Assert.Contains(id.ToString(), Shown(web.Html))
            ' The category, location and level lists cascade. Each postback fills the next list,
            ' ending with only LT-A as a resource.
            web.PostBack("iddlCategory", "", WebSession.Fields("iddlCategory", "LT"))
            web.PostBack("iddlLocation", "", WebSession.Fields("iddlLocation", "South\A"))
            Assert.Contains("value=""Lecture Theatre LT-""", web.Html)
            web.PostBack("iddlLevel", "", WebSession.Fields("iddlLevel", "Lecture Theatre LT-"))
            Assert.Equal({"Lecture Theatre LT-A"}, Regex.Matches(web.Html, "class=""rsResource"">([^<]*)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
            ' The insert command is "insert:from|to|text|facility". The query below finds the text
            ' in RequestComments.
            web.PostBack("rsBookings", "insert:" & Day.AddHours(10).ToString("yyyy-MM-dd HH:mm") & "|" & Day.AddHours(11).ToString("yyyy-MM-dd HH:mm") & "|" & t & "new|3")
            made = Scalar("SELECT FacilityBookingID FROM tblFAFacilityBooking WHERE RequestComments = @p0 AND FacilityID = 3 AND DateFrom = @p1", t & "new", Day.AddHours(10))
            Assert.Contains(CStr(made), Shown(web.Html))
            ' Delete on this scheduler removes the row itself, while the day and week views below
            ' only cancel it (C).
            web.PostBack("rsBookings", "delete:" & CStr(made))
            Assert.Null(Scalar("SELECT FacilityBookingID FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", made))
            Assert.DoesNotContain(CStr(made), Shown(web.Html))
            ' The export button is posted by its field name, and the response lists the tagged
            ' booking.
            web.PostBack("", "", Nothing, web.FieldName("btnExportExl"))
            Assert.Contains("<td>" & t & "</td>", web.Html)
            web.Get(F & "AdminFacBookMain2.aspx?FT=LT&DF=" & Uri.EscapeDataString(Day.ToString("d MMM yyyy")))
            ' In the month grid from Day, the first cell after the LT-A name is green, so it is
            ' booked.
            Assert.Matches("width:170px;"">LT-A</td><td colspan=""\d+"" style=""background-color:Green;", web.Html)   ' the first day: Day
            ' Starts 40 days before Day (-24 * 40 hours) and lasts 80 days, so it ends 40 days
            ' after Day.
            whole = Book(3, -24 * 40, 24 * 80, "A", t & "whole")   ' from before the month shown to after it
            ' A grid from Day - 38 begins inside the long booking, so its first cell is green
            ' because of that booking alone.
            web.Get(F & "AdminFacBookMain2.aspx?FT=LT&DF=" & Uri.EscapeDataString(Day.AddDays(-38).ToString("d MMM yyyy")))
            Assert.Matches("width:170px;"">LT-A</td><td colspan=""\d+"" style=""background-color:Green;", web.Html)
        Finally
            Drop(id, whole)
            If made IsNot Nothing Then Drop(CInt(made))
        End Try
    End Sub

    <Theory, InlineData("FacBookCalendarView.aspx"), InlineData("FacBookCalendarView_HOPE.aspx"),
     InlineData("FacBookCalendarView_PRIBEVAN.aspx"), InlineData("FacBookCalendarView_SOLNEZO.aspx"),
     InlineData("FacBookCalendarView_WELDETOR_.aspx")>
    Public Sub DayView_ShowsPendingWhenAsked_NavigatesPrintsAndCancels(page As String)
        ' An approved booking from 06:00 and a pending one from 07:00 on facility 2, both on Day.
        Dim t = Tag(), a = Book(2, 6, 1, "A", t), p = Book(2, 7, 1, "P", t)
        Try
            Dim web As New WebSession("admin"), q = "?Date=" & Day.ToString("yyyy-MM-dd")
            ' The print form heads the page with the date and drops the navigation links.
            Assert.Contains("Schedule for: " & Day.ToString("d MMM yyyy"), web.Get(F & page & q & "&Print=1"))
            Assert.DoesNotContain("lbnNext", web.Html)
            ' Opening the day before and posting Next lands on Day.
            web.Get(F & page & "?Date=" & Day.AddDays(-1).ToString("yyyy-MM-dd"))
            web.PostBack("lbnNext")
            ' Only the approved booking shows until pending ones are asked for.
            Assert.Equal({a.ToString()}, Shown(web.Html).Where(Function(x) x = a.ToString() OrElse x = p.ToString()).ToArray())
            web.PostBack("cbxShowPending", "", WebSession.Fields("cbxShowPending", "on"))
            Assert.Contains(p.ToString(), Shown(web.Html))
            web.PostBack("txtDate", "", WebSession.Fields("txtDate", ""))   ' a cleared date box keeps the day
            Assert.Contains(p.ToString(), Shown(web.Html))
            ' Deleting from the day view cancels the booking (status C) and hides it, without an
            ' error page.
            web.PostBack("rsBookings", "delete:" & a)
            Assert.DoesNotContain("Exception", web.Html)
            Assert.Equal("C", Status(a))
            Assert.DoesNotContain(a.ToString(), Shown(web.Html))
        Finally
            Drop(a, p)
        End Try
    End Sub

    <Fact>
    Public Sub Weekly_KeepsTheFacilityFilterInItsCookie()
        ' Two approved bookings at the same hour, on facilities 2 and 3.
        Dim t = Tag(), a = Book(2, 6, 1, "A", t), b = Book(3, 6, 1, "A", t)
        Try
            Dim web As New WebSession("admin")
            web.Get(F & "FacBookingWeekly.aspx") : GoToDay(web, "Weekly")
            ' Choosing SR-102 leaves only the facility 2 booking.
            web.PostBack("rcbFacility", "", WebSession.Fields("rcbFacility", "Seminar Room SR-102"))
            Assert.Equal({a.ToString()}, Shown(web.Html).Intersect({a.ToString(), b.ToString()}).ToArray())
            ' The chosen facility is kept in the FilterFacilityID cookie, which the monthly page
            ' then honours in the same session.
            Assert.Contains("SR-102", web.Cookies.GetCookies(New Uri(WebSession.Base))("FilterFacilityID").Value)
            web.Get(F & "FacBookingMonthly.aspx") : GoToDay(web, "Monthly")
            Assert.Equal({a.ToString()}, Shown(web.Html).Intersect({a.ToString(), b.ToString()}).ToArray())
            ' Clearing the cookie brings back the facility 3 booking.
            web.PostBack("lbClearCookie")
            Assert.Contains(b.ToString(), Shown(web.Html))
        Finally
            Drop(a, b)
        End Try
    End Sub

    <Fact>
    Public Sub WeekView_OpensABookingInTheFormAndCancelsIt()
        Dim t = Tag(), web As New WebSession("admin")
        ' The admin books SR-102 through the request form, so the booking is pending, and pending
        ' ones must be shown before it appears.
        JobsBookingTests.Book(web, Day.AddHours(8), Day.AddHours(9), "Seminar Room SR-102", t)
        Dim id = CInt(Scalar("SELECT FacilityBookingID FROM tblFAFacilityBooking WHERE BookingTitle = @p0", t))
        Try
            web.Get(F & "FacBookingWeekly.aspx") : GoToDay(web, "Weekly")
            web.PostBack("cbxShowPending", "", WebSession.Fields("cbxShowPending", "on"))
            Assert.Contains(id.ToString(), Shown(web.Html))
            Assert.Contains("OpenBooking(this,", web.Html)
            ' The week view opens a booking by passing its ID to the request form in a new window.
            Assert.Contains("window.open('BookingRequestForm.aspx?BKID=' + id", web.Html)
            ' A fresh admin session opens the same form and sees the title.
            Assert.Contains(t, New WebSession("admin").Get(F & "BookingRequestForm.aspx?BKID=" & id))
            ' Deleting from the week view cancels the booking rather than removing it.
            web.PostBack("rsBookings", "delete:" & id)
            Assert.Equal("C", Status(id))
            Assert.DoesNotContain(id.ToString(), Shown(web.Html))
        Finally
            Drop(id)
        End Try
    End Sub

    <Theory, InlineData("admin", True), InlineData("requester", False)>
    Public Sub OnlyTheFacilitysAdminTargetListsAndApproves(login As String, admin As Boolean)
        Dim t = Tag(), id = Book(3, 11, 1, "P", t)
        Try
            Dim web As New WebSession(login)
            web.Get(F & "BookingListing.aspx")
            Filter(web, t)
            ' The admin's listing shows the row and the requester's listing does not.
            Assert.Equal(admin, Row(web.Html, id) <> "")
            Dim login_id = CInt(Scalar("SELECT LoginID FROM tblSecLogins WHERE LoginName = @p0", login))
            ' Calls the approval procedure directly as the login, with an empty comment. Its
            ' output values are selected but not checked.
            Exec("DECLARE @ReturnMsg nvarchar(800), @Success BIT;EXEC [dbo].[spFA_FacBooking_Approve] " & id & "," & login_id & ",N'',@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;")
            ' The same call approves for the admin and leaves the booking pending for the
            ' requester.
            Assert.Equal(If(admin, "A", "P"), Status(id))
        Finally
            Drop(id)
        End Try
    End Sub

    ''' <summary>
    ''' Offsets -1 to 3 around Day.
    ''' </summary>
    <Theory, InlineData(-1, False), InlineData(0, True), InlineData(1, True), InlineData(2, True), InlineData(3, False)>
    Public Sub ABookingShowsOnEveryDayItSpansAndNoOther(offset As Integer, shows As Boolean)
        ' Runs from 20:00 on Day for 36 hours, to 08:00 on Day + 2, so it must show on offsets 0,
        ' 1 and 2 only.
        Dim id = Book(3, 20, 36, "A", Tag())
        Try
            Dim html = New WebSession("admin").Get(F & "FacBookCalendarView.aspx?Date=" & Day.AddDays(offset).ToString("yyyy-MM-dd"))
            Assert.Equal(shows, Shown(html).Contains(id.ToString()))
        Finally
            Drop(id)
        End Try
    End Sub

    ''' <summary>
    ''' Two weekly pages as the requester; hide markers on two monthly pages; purpose MTG and EXT on
    ''' one monthly page with cbxShowExt ticked.
    ''' </summary>
    <Theory, InlineData("FacBookingWeekly.aspx", "requester", Nothing, Nothing, True), InlineData("FacBookingWeekly_SOLNEZO.aspx", "requester", Nothing, Nothing, False),
     InlineData("FacBookingMonthly.aspx", "admin", Nothing, "hide", True), InlineData("FacBookingMonthly_WELDETOR_.aspx", "admin", Nothing, "hide", False),
     InlineData("FacBookingMonthly_HOPE.aspx", "admin", "MTG", "cbxShowExt", False), InlineData("FacBookingMonthly_HOPE.aspx", "admin", "EXT", "cbxShowExt", True)>
    Public Sub VariantsApplyTheirOwnFilters(page As String, login As String, purpose As String, extra As String, shows As Boolean)
        ' The booking is the admin's, on a facility whose AdminTarget leaves the requester out.
        Dim id = Book(2, 12, 1, "A", Tag(), 1, purpose)
        Try
            ' "hide" adds the booking to tblFAFacBookDontShowMonthly, which the plain monthly page
            ' ignores and the _WELDETOR_ page obeys.
            If extra = "hide" Then Scalar("INSERT INTO tblFAFacBookDontShowMonthly (FacilityBookingID) VALUES (@p0)", id)
            Dim web As New WebSession(login)
            ' GoToDay reads Weekly or Monthly from the page name itself.
            web.Get(F & page) : GoToDay(web, page)
            ' With external bookings asked for, the HOPE page shows purpose EXT but not MTG.
            If extra = "cbxShowExt" Then web.PostBack(extra, "", WebSession.Fields(extra, "on"))
            Assert.Equal(shows, Shown(web.Html).Contains(id.ToString()))
        Finally
            Drop(id)
        End Try
    End Sub

    ''' <summary>The text of every part of a zip file (an .xlsx), each inflated.</summary>
    Private Shared Function Inflate(zip As Byte()) As String
        ' Reads zip local file headers one after another from the start.
        Dim text As New Text.StringBuilder(), p = 0
        ' &H4034B50 is the local-header signature. The loop ends at the first record that is not a
        ' local header.
        While p + 30 < zip.Length AndAlso BitConverter.ToInt32(zip, p) = &H4034B50
            ' The compressed size is at offset 18, and the name and extra-field lengths at 26 and
            ' 28. Data begins 30 bytes past the header plus those lengths, so an entry named with
            ' 20 characters and no extra field starts at p + 50.
            Dim size = BitConverter.ToInt32(zip, p + 18), start = p + 30 + BitConverter.ToInt16(zip, p + 26) + BitConverter.ToInt16(zip, p + 28)
            ' Each entry's data is raw deflate, decompressed and appended as text.
            Using z As New DeflateStream(New MemoryStream(zip, start, size), CompressionMode.Decompress), r As New StreamReader(z)
                text.Append(r.ReadToEnd())
            End Using
            ' The next header follows directly after this entry's compressed data.
            p = start + size
        End While
        Return text.ToString()
    End Function
End Class
