Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The booking jobs through the running site: a requester books a facility on BookingRequestForm (facility found
''' through LocationCheck), follows and cancels own bookings on the desktops, uses the older timeline, and the
''' booking form's AJAX calls (JSON.ashx). Seed: login 1 = admin, 2 = requester; Seminar Room SR-101 (1, North, mails the admins),
''' Seminar Room SR-102 (2), Lecture Theatre LT-A (3, South). Each test works in its own 70-day window far ahead and deletes its bookings.
''' </summary>
Public Class JobsBookingTests
    Implements IDisposable

    ''' <summary>
    ''' Adding whole weeks keeps Base on a Monday. It is drawn once per run and shared by every
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly Base As Date = New Date(2060, 1, 5).AddDays(7 * New Random().Next(0, 1500))   ' a Monday
    Private Shared Counter As Integer
    ''' <summary>
    ''' Each instance takes the next 70-day window after Base: the first starts at Base+70, the
    ''' second at Base+140. Interlocked keeps the count right when tests run in parallel. Seventy
    ''' days being ten weeks keeps Day a Monday, which the repeat tests' day offsets need.
    ''' </summary>
    Private ReadOnly Day As Date = Base.AddDays(70 * Threading.Interlocked.Increment(Counter))

    Private Function Bookings(Optional where As String = "1=1") As DataTable
        Return Query("SELECT FacilityBookingID, FacilityID, DateFrom, DateTo, ApprovalStatus, BookingTitle FROM tblFAFacilityBooking " &
                   "WHERE DateFrom >= @p0 AND DateFrom < @p1 AND " & where & " ORDER BY DateFrom", Day, Day.AddDays(70))
    End Function

    ''' <summary>
    ''' Writes a row straight to the table, bypassing the site's clash checks, and returns the new
    ''' ID. SCOPE_IDENTITY comes back as a decimal, hence CInt.
    ''' </summary>
    Private Function Insert(facility As Integer, login As Integer, dFrom As Date, dTill As Date, status As String, title As String) As Integer
        Return CInt(Query("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle, BookingType) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'M'); SELECT SCOPE_IDENTITY() AS ID;", facility, dFrom, dTill, login, status, title).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Deletes by window rather than by ID, so bookings made through the site, whose IDs the test
    ''' never learns, go too. A booking starting before Day escapes this and must be deleted by its
    ''' own test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DELETE FROM tblFAFacilityBooking WHERE DateFrom >= @p0 AND DateFrom < @p1", Day, Day.AddDays(70))
    End Sub

    ''' <summary>Fills BookingRequestForm as a browser does: the slot, then the facility (its change posts back), then the rest.</summary>
    Friend Shared Function Book(web As WebSession, dFrom As Date, dTill As Date, facility As String, title As String,
                          Optional more As Dictionary(Of String, String) = Nothing, Optional button As String = "btnSubmit") As String
        ' The form is fetched first so the postbacks below start from its rendered state.
        web.Get("/FacAssetMgmt/Facility/BookingRequestForm.aspx")
        ' Dates use the form's "d MM yyyy" shape and minutes are fixed at 0, so only whole-hour
        ' slots are booked through here.
        Dim slot As New Dictionary(Of String, String) From {
            {"txtDate", dFrom.ToString("d MM yyyy")}, {"txtDateTo", dTill.ToString("d MM yyyy")},
            {"ddlFromHH", dFrom.Hour.ToString()}, {"ddlFromMM", "0"}, {"ddlTillHH", dTill.Hour.ToString()}, {"ddlTillMM", "0"},
            {"txtCapacity", "10"}, {"txtFacID", facility}}
        ' LT-A is set to its own area and room type; the other rooms keep whatever the form
        ' already shows.
        If facility = "Lecture Theatre LT-A" Then slot("ddlArea") = "South" : slot("ddlRoomType") = "LT"
        ' Switching to block booking posts back first, with the extra fields, so the form has
        ' changed mode before the slot is entered.
        If more IsNot Nothing AndAlso more.ContainsKey("rblBKType") Then web.PostBack("rblBKType_1", "", more)
        ' Posting the facility box as event target sends the slot with it, as the browser's change
        ' event would.
        web.PostBack("txtFacID", "", slot)
        Dim rest As New Dictionary(Of String, String) From {{"txtTitle", title}, {"ddlPurpose", "MTG"}, {"txtRemarks", ""}, {"txtEqRequest", ""}}
        ' Only the requester's form has the terms box, and only its submit needs it ticked.
        If button = "btnSubmit" Then rest("cbxTNC") = "on"
        ' Merges the extra fields in, keeping rest's own values where keys clash. A more with
        ' rblBKType adds that field, while a txtTitle in more would be dropped.
        If more IsNot Nothing Then rest = rest.Concat(more.Where(Function(kv) Not rest.ContainsKey(kv.Key))).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
        ' An empty event target with a button name submits through that button; the tests inspect
        ' the returned page text.
        Return web.PostBack("", "", rest, button)
    End Function

    ''' <summary>
    ''' Walks up from the test's base folder to the one holding src/web.config. It reads the mail
    ''' pickup folder from that file and resolves it against src, so the tests see the files the
    ''' site's mail writes.
    ''' </summary>
    Private Shared Function MailFolder() As String
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(root, "src", "web.config")) : root = Path.GetDirectoryName(root.TrimEnd("/"c, "\"c)) : End While
        Dim cfg = File.ReadAllText(Path.Combine(root, "src", "web.config"))
        Dim rel = Regex.Match(cfg, "pickupDirectoryLocation=""([^""]*)""").Groups(1).Value.Replace("\", "/")
        Return Path.GetFullPath(Path.Combine(root, "src", rel))
    End Function

    <Fact>
    Public Sub Requester_BooksFreeRoom_SeesItPending_IsRefusedTheSameSlot_CancelsIt()
        Dim web As New WebSession("requester"), dFrom = Day.AddHours(10), dTill = Day.AddHours(11)
        web.Get("/FacAssetMgmt/Facility/StudentDesktop.aspx")
        ' Mail files already present are noted first, so only the mail this booking sends is
        ' counted; before any mail the folder may not exist.
        Dim mails = If(Directory.Exists(MailFolder()), Directory.GetFiles(MailFolder(), "*.eml"), {})
        ' "Show matching location" lists the free seminar rooms of the campus for the slot.
        Dim checkUrl = "/FacAssetMgmt/Facility/LocationCheck.aspx?RT=SEM&C=North&SC=10&BKType=M&From=" & Uri.EscapeDataString(dFrom.ToString("d MM yyyy HH:mm")) &
                       "&Till=" & Uri.EscapeDataString(dTill.ToString("d MM yyyy HH:mm")) & "&BKID=0"
        ' The query string carries the slot in the "d MM yyyy HH:mm" form, escaped for the URL.
        Dim check = web.Get(checkUrl)
        Assert.Contains("PickFacility('Seminar Room SR-101')", check)

        Dim page = Book(web, dFrom, dTill, "Seminar Room SR-101", "t-job8 meeting")
        Assert.Contains("Booking submitted.", page)
        ' Single fails unless exactly one booking was made in the window.
        Dim row = Bookings().Rows.Cast(Of DataRow).Single()
        Assert.Equal({"1", "P", "t-job8 meeting"}, {row("FacilityID").ToString(), row("ApprovalStatus").ToString(), row("BookingTitle").ToString()})
        ' Only new mail files are read, matched on recipient and subject; exactly one must go to
        ' the admins.
        Dim adminMail = Directory.GetFiles(MailFolder(), "*.eml").Except(mails).Select(Function(f) File.ReadAllText(f)).
            Where(Function(m) m.Contains("To: admin@example.org") AndAlso m.Contains("Subject: Facility Booking Notification"))
        Assert.Single(adminMail)
        Assert.DoesNotContain("PickFacility('Seminar Room SR-101')", web.Get(checkUrl))   ' a pending booking holds the room
        Assert.Contains("<td>Seminar Room SR-101</td><td>North\B1</td><td>30</td><td>Pending</td>", web.PostBack("cbxShowPending", "", WebSession.Fields("cbxShowPending", "on")))

        ' The taken slot and a missing title are both refused with a message in lblError, and
        ' neither adds a row.
        Assert.Contains("The facility is not available for this period", WebSession.Label(Book(web, dFrom, dTill, "Seminar Room SR-101", "t-job8 again"), "lblError"))
        Assert.Contains("Booking Title is required.", WebSession.Label(Book(web, dFrom.AddHours(2), dTill.AddHours(2), "Seminar Room SR-101", ""), "lblError"))
        Assert.Equal(1, Bookings().Rows.Count)

        web.Get("/FacAssetMgmt/Facility/StudentDesktop.aspx")
        ' This desktop reads dates as "d MMM yyyy"; the filter covers Day and the next day.
        page = web.PostBack("", "", New Dictionary(Of String, String) From {{"txtDateStart", Day.ToString("d MMM yyyy")}, {"txtDateEnd", Day.AddDays(1).ToString("d MMM yyyy")}}, "btnGenerate")
        Assert.Contains("t-job8 meeting", page)
        Assert.Contains("<span id=""lblPendingBookings"">1</span>", page)
        ' The cancel link's target is taken from the rendered __doPostBack call, whose quotes are
        ' HTML-encoded as &#39;, and posted as the event target.
        page = web.PostBack(Regex.Match(page, "__doPostBack\(&#39;(dgBookings\$ctl\d+\$lbnCancel)&#39;").Groups(1).Value)
        Assert.Contains("Booking cancelled successfully.", page)
        Assert.Contains("<span id=""lblPendingBookings"">0</span>", page)
        Assert.Equal("C", Bookings().Rows(0)("ApprovalStatus").ToString())
    End Sub

    ''' <summary>21 own bookings, a third approved: the date filter with its counts, paging by 20, sorting by title, cancelling a row.</summary>
    <Theory>
    <InlineData("StudentDesktop.aspx", "d MMM yyyy", True)>
    <InlineData("StudentDesktop_WELDETOR_.aspx", "d MMM yyyy", True)>
    <InlineData("UserDesktop.aspx", "d MM yyyy", False)>
    Public Sub Desktop_FiltersCountsPagesSortsAndCancelsOwnBookings(page As String, dateFormat As String, countsFollowDates As Boolean)
        ' i runs 0-20, giving one booking a day at 9-10. i divisible by 3 (0, 3 … 18) gives 7
        ' approved and 14 pending, and titles run from t-desk 50 down to t-desk 30.
        For i = 0 To 20
            Insert(2, 2, Day.AddDays(i).AddHours(9), Day.AddDays(i).AddHours(10), If(i Mod 3 = 0, "A", "P"), "t-desk " & (50 - i))
        Next
        ' The admin's booking in the same window must never show on the requester's desktop.
        Insert(2, 1, Day.AddHours(11), Day.AddHours(12), "P", "t-desk other's")
        Dim web As New WebSession("requester")
        web.Get("/FacAssetMgmt/Facility/" & page)
        Dim html = web.PostBack("", "", New Dictionary(Of String, String) From {
            {"txtDateStart", Day.ToString(dateFormat)}, {"txtDateEnd", Day.AddDays(25).ToString(dateFormat)}, {"ddlStatus", ""}}, "btnGenerate")
        ' UserDesktop's counts don't follow the date filter, so they are checked only on the other
        ' two pages.
        If countsFollowDates Then
            Assert.Contains("<span id=""lblApprovedBookings"">7</span>", html)
            Assert.Contains("<span id=""lblPendingBookings"">14</span>", html)
        End If
        ' Rows come in date order, 20 to a page: t-desk 50 (day 0) is on page one, and t-desk 30
        ' (day 20) is alone on page two.
        Assert.Contains("t-desk 50", html) : Assert.DoesNotContain("t-desk 30", html) : Assert.DoesNotContain("other's", html)
        html = web.PostBack("NextPage")
        Assert.Contains("t-desk 30", html) : Assert.DoesNotContain("t-desk 50", html)
        ' Clicking the Title header link sorts by title ascending, so t-desk 30 now comes before
        ' t-desk 31.
        html = web.PostBack(Regex.Match(html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">Title<").Groups(1).Value)
        Assert.True(html.IndexOf("t-desk 30") < html.IndexOf("t-desk 31"), "sorted by title")

        ' The first cancel link now belongs to t-desk 30, the first title, as the two asserts
        ' confirm.
        html = web.PostBack(Regex.Match(html, "__doPostBack\(&#39;(dgBookings\$ctl\d+\$lbnCancel)&#39;").Groups(1).Value)
        Assert.Contains("Booking cancelled successfully.", html)
        Assert.Equal("C", Bookings("BookingTitle = 't-desk 30'").Rows(0)("ApprovalStatus").ToString())
        Assert.Equal(1, Bookings("ApprovalStatus = 'C'").Rows.Count)
    End Sub

    <Fact>
    Public Sub OldTimeline_NewRequest_Resubmit_Cancel()
        Dim web As New WebSession("requester"), df = Uri.EscapeDataString(Day.ToString("d MMM yyyy"))
        Dim html = web.Get("/FacAssetMgmt/Facility/UserFacBookMain.aspx?FT=SEM&VWR=M&DF=" & df)
        ' The day's header cell shows weekday and date on two lines; the weekday is read in
        ' invariant culture.
        Assert.Contains(">" & Day.ToString("ddd", Globalization.CultureInfo.InvariantCulture) & vbCrLf & Day.ToString("d MMM") & "<", html)
        ' The new-request href is HTML-encoded in the page, so it is decoded before it is fetched.
        web.Get("/FacAssetMgmt/Facility/" & WebUtility.HtmlDecode(Regex.Match(html, "href='(UserFacBookEdit\.aspx\?DF=[^']*)'").Groups(1).Value))
        html = web.PostBack("", "", New Dictionary(Of String, String) From {{"cmbFacility", "2"}, {"dtFrom", Day.AddDays(2).ToString("d MM yyyy")},
            {"dtTimeFrom", "14:00"}, {"dtTo", Day.AddDays(2).ToString("d MM yyyy")}, {"dtTimeTo", "15:30"}, {"txtBookComments", "t-old"}}, "btnUpdate")
        ' A saved request returns to the timeline.
        Assert.Contains("UserFacBookMain.aspx", web.Url)
        Dim row = Bookings().Rows(0)
        ' 15.5 hours gives 15:30, the end time typed.
        Assert.Equal({Day.AddDays(2).AddHours(14), Day.AddDays(2).AddHours(15.5)}, {CDate(row("DateFrom")), CDate(row("DateTo"))})
        ' The edit link is found by the new booking's ID in the timeline page.
        Dim edit = "/FacAssetMgmt/Facility/" & WebUtility.HtmlDecode(Regex.Match(html, "href='(UserFacBookEdit\.aspx\?FBID=" & row("FacilityBookingID").ToString() & "&[^']*)'").Groups(1).Value)

        web.Get(edit)
        ' Only the end time changes, and the booking stays pending with its new end of 16:00.
        web.PostBack("", "", New Dictionary(Of String, String) From {{"dtTimeTo", "16:00"}, {"txtBookComments", "t-old"}}, "btnUpdate")
        row = Bookings().Rows(0)
        Assert.Equal({"P", Day.AddDays(2).AddHours(16).ToString()}, {row("ApprovalStatus").ToString(), CDate(row("DateTo")).ToString()})
        web.Get(edit)
        ' Cancelling the request goes back to the timeline and leaves the booking cancelled.
        web.PostBack("", "", New Dictionary(Of String, String) From {{"txtBookComments", "t-old"}}, "btnCancelRequest")
        Assert.Contains("UserFacBookMain.aspx", web.Url)
        Assert.Equal("C", Bookings().Rows(0)("ApprovalStatus").ToString())
    End Sub

    ''' <summary>Each period view places the bookings it covers; "My bookings only" hides the admin's.</summary>
    <Theory>
    <InlineData("H", "A", True)>
    <InlineData("D", "M", False)>
    <InlineData("WW", "A", True)>
    <InlineData("M", "M", False)>
    Public Sub OldTimeline_ViewsShowOwnOrAllVisibleBookings(view As String, records As String, adminsShown As Boolean)
        Dim own = Insert(1, 2, Day.AddHours(9), Day.AddHours(10), "P", "t-view")
        Dim admins = Insert(2, 1, Day.AddHours(11), Day.AddHours(12), "A", "t-view")
        ' It starts the day before Day, so the window's cleanup would miss it; Finally deletes it
        ' even when the page request fails.
        Dim through = Insert(1, 2, Day.AddDays(-1), Day.AddDays(400), "P", "t-view"), html As String   ' runs through every period shown
        Try
            html = New WebSession("requester").Get("/FacAssetMgmt/Facility/UserFacBookMain.aspx?FT=SEM&VWH=" & view & "&VWR=" & records &
                                                   "&DF=" & Uri.EscapeDataString(Day.ToString("d MMM yyyy")))
        Finally
            Exec("DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", through)
        End Try
        ' The requester's own bookings get edit links. The admin's never do, and they are shown
        ' only when records is A.
        Assert.Contains("UserFacBookEdit.aspx?FBID=" & through & "&", html)
        Assert.Contains("UserFacBookEdit.aspx?FBID=" & own & "&", html)
        ' The requester's name with the booking ID is followed, after any cells, by a cell
        ' spanning the booking and coloured orange for pending.
        Assert.Matches("Requester One \(" & own & "\)</td>(<td[^>]*>[^<]*</td>)*<td colspan=""\d+"" style=""background-color:Orange;", html)   ' pending
        Assert.Equal(adminsShown, html.Contains("Facility Administrator (" & admins & ")"))
        Assert.DoesNotContain("FBID=" & admins & "&", html)
    End Sub

    ''' <summary>
    ''' Posts data as a form field to JSON.ashx, with the action in the query string and the login
    ''' in the cookie, and returns the answer as UTF-8 text.
    ''' </summary>
    Private Shared Function Json(login As String, action As String, data As String) As String
        Using wc As New WebClient()
            wc.Headers.Add(HttpRequestHeader.Cookie, "IGWAS_Login=" & login)
            Dim form As New Specialized.NameValueCollection From {{"data", data}}
            Return Text.Encoding.UTF8.GetString(wc.UploadValues(WebSession.Base & "/FacAssetMgmt/Facility/JSON.ashx?Action=" & action, form))
        End Using
    End Function

    <Theory>
    <InlineData("GetPurpose", "{}", """LookupKey"":""MTG""")>
    <InlineData("GetCtcList", "{}", """DisplayName"":""Requester One""")>
    <InlineData("GetFacDetails", "{""FacilityID"":2}", """Facility"":""Seminar Room SR-102""")>
    <InlineData("FacAdminCheck", "{}", """Data"":0")>
    Public Sub Json_ReadingActionsAnswerWithTheirData(action As String, data As String, expected As String)
        Dim answer = Json("requester", action, data)
        ' Each reading action here answers Code 0 and Success ahead of its data.
        Assert.StartsWith("{""Code"":0,""Result"":""Success""", answer)
        Assert.Contains(expected, answer)
    End Sub

    <Fact>
    Public Sub Json_NewBookingUpdateClashApproveAndCancel()
        ' slot(h) gives an hour-long DateFrom/DateTill pair starting at h. body closes the object,
        ' so each call is "{" & slot & body.
        Dim slot = Function(h As Integer) """DateFrom"":""" & Day.AddHours(h).ToString("yyyy-MM-dd HH:mm") & """,""DateTill"":""" & Day.AddHours(h + 1).ToString("yyyy-MM-dd HH:mm") & """"
        Dim body = ",""FacBookType"":""M"",""FacID"":""1"",""SetupTime"":""0"",""TeardownTime"":""0"",""Title"":""t-json"",""Purpose"":""MTG"",""Capacity"":10,""CustomData1"":""ENG"",""SetApprove"":0}"
        Assert.Equal("1", Regex.Match(Json("requester", "GetFacID", "{""Fac"":""Seminar Room SR-101""}"), """Data"":(\d+)").Groups(1).Value)
        Dim answer = Json("requester", "GetBooking", "{" & slot(10) & body)
        Dim id = CInt(Regex.Match(answer, """MasterFacBookingID"":(\d+)").Groups(1).Value)
        Assert.True(id > 0, answer)
        ' Booking the same slot again answers with ID 0.
        Assert.Contains("""MasterFacBookingID"":0", Json("requester", "GetBooking", "{" & slot(10) & body))   ' the slot is taken
        ' Moving to 12-13 succeeds and the booking stays pending.
        Assert.Contains("""Code"":0", Json("requester", "UpdateFacBooking", "{""FacBookID"":" & id & "," & slot(12) & body))
        Dim row = Bookings().Rows.Cast(Of DataRow).Single()
        Assert.Equal({Day.AddHours(12).ToString(), "P"}, {CDate(row("DateFrom")).ToString(), row("ApprovalStatus").ToString()})
        ' A requester's approval fails with SavingError and changes nothing.
        Assert.Contains("""Result"":""SavingError""", Json("requester", "ApproveFacBook", "{""FacBookID"":" & id & "}"))
        Assert.Contains("""ApprovalStatus"":""P""", Json("requester", "GetFacBookingInfo", "{""BKID"":" & id & "}"))
        Assert.Contains("""Code"":0", Json("requester", "CancelFacBook", "{""FacBookID"":" & id & "}"))
        ' A second cancel fails, and the admin cannot reject a cancelled booking.
        Assert.Contains("""Result"":""SavingError""", Json("requester", "CancelFacBook", "{""FacBookID"":" & id & "}"))
        Assert.Contains("""Result"":""SavingError""", Json("admin", "RejectFacBook", "{""FacBookID"":" & id & "}"))
        Assert.Equal("C", Bookings().Rows(0)("ApprovalStatus").ToString())
        ' Data that is not JSON answers NoAccess_NoLogin.
        Assert.Contains("""Result"":""NoAccess_NoLogin""", Json("requester", "GetFacDetails", "not json"))
    End Sub

    ''' <summary>Only a facility admin gets the admin rows (approve, setup/teardown, repeats); a requester gets the terms box.</summary>
    <Theory>
    <InlineData("requester", False)>
    <InlineData("admin", True)>
    Public Sub BookingForm_AdminRowsForAdminsOnly(login As String, isAdmin As Boolean)
        Dim html = New WebSession(login).Get("/FacAssetMgmt/Facility/BookingRequestForm.aspx")
        ' The approve button and repeat choice appear for admins, the terms box for requesters,
        ' never both on one form.
        Assert.Equal({isAdmin, isAdmin, Not isAdmin}, {html.Contains("name=""btnApprove"""), html.Contains("name=""rblRepeatType"""), html.Contains("name=""cbxTNC""")})
        ' FormFields must find txtAdminRemarks with an empty value.
        If isAdmin Then Assert.Equal("", WebSession.FormFields(html)("txtAdminRemarks"))   ' an empty box posts back empty
    End Sub

    ''' <summary>The dates a repeating booking (admin) or a block booking (requester) makes, as day offsets from a Monday.</summary>
    <Theory>
    <InlineData("admin", "w1", "1,3", 13, "0 2 7 9")>
    <InlineData("admin", "w2", "", 28, "0 14 28")>
    <InlineData("admin", "d1", "", 2, "0 1 2")>
    <InlineData("requester", "B", "", 2, "0-2")>
    Public Sub BookingForm_RepeatAndBlockBookingsMakeTheirDates(login As String, repeat As String, days As String, lastDay As Integer, expected As String)
        Dim more As New Dictionary(Of String, String)
        ' A block booking sets rblBKType, which Book posts back first; a repeat sets
        ' rblRepeatType. Day 1 maps to checkbox cblDays$0, and day 3 to cblDays$2.
        If repeat = "B" Then more("rblBKType") = "B" Else more("rblRepeatType") = repeat
        For Each d In days.Split({","c}, StringSplitOptions.RemoveEmptyEntries) : more("cblDays$" & (CInt(d) - 1)) = d : Next
        ' The slot runs 14:00-15:00, from Day to lastDay days later, in LT-A; the admin submits
        ' with btnASubmit, which needs no terms box.
        Dim html = Book(New WebSession(login), Day.AddHours(14), Day.AddDays(lastDay).AddHours(15), "Lecture Theatre LT-A", "t-repeat", more,
                        If(login = "admin", "btnASubmit", "btnSubmit"))
        Assert.Equal("", WebSession.Label(html, "lblError"))
        ' Each booking becomes its start's day offset from Day, plus "-" and its end's offset when
        ' it runs past its start day. A block over days 0-2 gives "0-2"; w1 with days 1 and 3 over
        ' 13 days gives Mondays and Wednesdays, 0 2 7 9.
        Dim made = Bookings().Rows.Cast(Of DataRow).Select(Function(r) (CDate(r("DateFrom")) - Day).Days & If(CDate(r("DateTo")).Date > CDate(r("DateFrom")).Date, "-" & (CDate(r("DateTo")) - Day).Days, ""))
        Assert.Equal(expected, String.Join(" ", made))
        ' Every booking made, repeat or block, keeps the 14-15 hours and facility 3.
        Assert.All(Bookings().Rows.Cast(Of DataRow), Sub(r) Assert.Equal({14, 15, 3}, {CDate(r("DateFrom")).Hour, CDate(r("DateTo")).Hour, CInt(r("FacilityID"))}))
    End Sub

    ''' <summary>The clash check against a 10:00-11:00 booking: touching slots pass, overlaps are refused; a cancelled booking holds nothing.</summary>
    <Theory>
    <InlineData("P", 10, 11, True)>
    <InlineData("A", 9, 12, True)>
    <InlineData("A", 9, 10, False)>
    <InlineData("P", 11, 12, False)>
    <InlineData("C", 10, 11, False)>
    Public Sub BookingForm_RefusesOnlyOverlappingSlotsOfLiveBookings(existing As String, fromHour As Integer, tillHour As Integer, refused As Boolean)
        ' The existing 10-11 booking in facility 2 belongs to the admin and has the given status.
        Insert(2, 1, Day.AddHours(10), Day.AddHours(11), existing, "t-existing")
        Dim html = Book(New WebSession("requester"), Day.AddHours(fromHour), Day.AddHours(tillHour), "Seminar Room SR-102", "t-clash")
        ' Overlaps with a pending or approved booking are refused, slots touching it at 10:00 or
        ' 11:00 pass, and a cancelled booking holds nothing.
        Assert.Equal(refused, WebSession.Label(html, "lblError").Contains("The facility is not available for this period"))
        Assert.Equal(If(refused, 0, 1), Bookings("BookingTitle = 't-clash'").Rows.Count)
    End Sub
End Class
