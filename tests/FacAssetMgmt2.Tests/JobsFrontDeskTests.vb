Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The front-desk and history jobs as a browser uses them: the front desk (FATracking, FAConfirmation), the admin's use and loan
''' histories with their details popups, the user's own histories, and asset booking requests with their approval;
''' and the rules they rest on (facility and asset codes, overdue items, clashing asset bookings). Each test works on
''' its own facility and asset, named by its tag, and deletes them with their uses and bookings afterwards.
''' </summary>
Public Class JobsFrontDeskTests
    Implements IDisposable

    ''' <summary>
    ''' Each xUnit test runs on a new instance of the class, so every test draws its own tag: "T11"
    ''' and six upper-case hex digits of a fresh GUID. Tag must stay declared above AssetID and
    ''' FacilityID, because their initializers read it and field initializers run in declaration
    ''' order.
    ''' </summary>
    Private ReadOnly Tag As String = "T11" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
    ''' <summary>
    ''' The test's asset is named by the tag and starts with status 'I'. That is the status the
    ''' front-desk test expects back once a loan is returned. SCOPE_IDENTITY hands back the new
    ''' AssetID.
    ''' </summary>
    Private ReadOnly AssetID As Integer = CInt(Scalar("INSERT INTO tblFAAssets (Asset, AssetStatus, AssetType, CanAssign, AutoApprove, Item, Target, AdminTarget, CreatedBy) " &
        "VALUES (@p0, 'I', 'MIC', 1, 0, 'Microphone', '{Everyone}', '{Facility Admin}', 1); SELECT SCOPE_IDENTITY();", Tag))
    ''' <summary>
    ''' The facility starts with status 'A'. The front-desk test later reads 'I' while the facility
    ''' is checked in.
    ''' </summary>
    Private ReadOnly FacilityID As Integer = CInt(Scalar("INSERT INTO tblFAFacilities (Facility, FacilityStatus, FacilityType, Target, AdminTarget, CreatedBy) " &
        "VALUES (@p0, 'A', 'SEM', '{Everyone}', '{Facility Admin}', 1); SELECT SCOPE_IDENTITY();", Tag))
    ''' <summary>
    ''' Day lies 400 days ahead, so bookings placed on it are still upcoming whenever the tests run.
    ''' </summary>
    Private ReadOnly Day As Date = Date.Today.AddDays(400)

    ''' <summary>
    ''' Runs after each test. In each batch, the use and booking rows are deleted before the asset
    ''' or facility row they point to by ID.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DELETE FROM tblFAAssetUse WHERE AssetID=@p0; DELETE FROM tblFAAssetBooking WHERE AssetID=@p0; DELETE FROM tblFAAssets WHERE AssetID=@p0", AssetID)
        Exec("DELETE FROM tblFAFacilityUse WHERE FacilityID=@p0; DELETE FROM tblFAFacilityBooking WHERE FacilityID=@p0; DELETE FROM tblFAFacilities WHERE FacilityID=@p0", FacilityID)
    End Sub

    ''' <summary>
    ''' Finds the first single-quoted href that starts with the regex fragment pattern, returns the
    ''' whole link with its entities decoded, and fails the test if nothing matches. Callers escape
    ''' dots and question marks, and may end the fragment with "&amp;": for ID 5, "ABID=5&amp;"
    ''' matches "ABID=5&amp;amp;..." but not "ABID=51&amp;amp;...".
    ''' </summary>
    Private Shared Function Link(html As String, pattern As String) As String
        Dim m = Regex.Match(html, "href='(" & pattern & "[^']*)'")
        Assert.True(m.Success, "no link " & pattern)
        Return WebUtility.HtmlDecode(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Writes a booking of the test's asset straight into the table, bypassing the clash checks
    ''' that the pages make, and returns its AssetBookingID. status is the ApprovalStatus code, such
    ''' as 'A' or 'P'.
    ''' </summary>
    Private Function Booking(from As Date, till As Date, status As String) As Integer
        Return CInt(Scalar("INSERT INTO tblFAAssetBooking (AssetID, DateFrom, DateTo, RequestedBy, RequestDate, ApprovalStatus) " &
                       "VALUES (@p0, @p1, @p2, 2, GETDATE(), @p3); SELECT SCOPE_IDENTITY();", AssetID, from, till, status))
    End Function

    ''' <summary>An open loan of the test's asset and a closed use of its facility under a booking in planning, both the requester's.</summary>
    Private Function AddUses(ByRef useID As Integer) As Integer
        ' The facility booking ran from three hours ago to one hour ago, with status 'L', which
        ' the details popup shows as Layout/Planning.
        Dim fb = Scalar("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus) VALUES (@p0, @p1, @p2, 2, 'L'); SELECT SCOPE_IDENTITY();",
                    FacilityID, Now.AddHours(-3), Now.AddHours(-1))
        ' A finished use: checked in three hours ago and out one hour ago, with the due time equal
        ' to the check-out. "room " & Tag is the text the facility histories are searched for.
        useID = CInt(Scalar("INSERT INTO tblFAFacilityUse (FacilityID, UserID, FacilityBookingID, CheckIn, CheckOut, FacilityDue, Comments, ProcessedChkInBy) " &
                        "VALUES (@p0, 2, @p1, @p2, @p3, @p3, @p4, 1); SELECT SCOPE_IDENTITY();", FacilityID, fb, Now.AddHours(-3), Now.AddHours(-1), "room " & Tag))
        ' No DateIn is given, so the loan stays open. It went out two hours ago and is due in
        ' three days, so it is not overdue.
        Return CInt(Scalar("INSERT INTO tblFAAssetUse (AssetID, UserID, DateOut, AssetDue, Comments, ProcessedOutBy) VALUES (@p0, 2, @p1, @p2, @p3, 1); SELECT SCOPE_IDENTITY();",
                       AssetID, Now.AddHours(-2), Now.AddDays(3), "loan " & Tag))
    End Function

    ''' <summary>
    ''' Walks the whole desk cycle: pick a user, loan, check in, return, check out. It then shows
    ''' that stale confirmation links cannot close newer uses, and that an unknown code is refused.
    ''' </summary>
    <Fact>
    Public Sub FrontDesk_LoansAndChecksIn_ByScannedCodes_ThenReturnsAndChecksOut()
        ' A code is the type letter, the ID and a check letter. For ID 27 the asset code is "A27D"
        ' and the facility code "F27C", as the Codes theory lists.
        Dim astCode = "A" & AssetID & GenAstChkSum(AssetID), facCode = "F" & FacilityID & GenFacChkSum(FacilityID)
        ' Approved bookings of both items on Day feed the upcoming-bookings grid that is checked
        ' further down.
        Booking(Day.AddHours(10), Day.AddHours(12), "A")
        Exec("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus) VALUES (@p0, @p1, @p2, 2, 'A')", FacilityID, Day.AddHours(10), Day.AddHours(12))
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/FATracking.aspx")
        ' Typing a login name at the desk picks the user that the following loans and check-ins
        ' belong to.
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", "requester"))
        Assert.Equal("Requester One", WebSession.Label(web.Html, "lblUserDetails"))
        ' With a user picked, scanning an asset code moves the browser to the confirmation page
        ' with FUNC=Loan.
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", astCode))
        Assert.Contains("FUNC=Loan", web.Url)
        ' A due date in the past is refused and nothing is loaned.
        web.PostBack(fields:=WebSession.Fields("dtDate", Format(Date.Today.AddDays(-1), "d MM yyyy")), button:="btnUpdate")
        Assert.Contains("has to be a future date", web.Html)
        ' Reloading the confirmation URL starts over from a fresh form, not the refused one that
        ' still holds yesterday's date.
        web.Get(web.Url)
        web.PostBack(fields:=WebSession.Fields("txtComments", "loan " & Tag), button:="btnUpdate")
        Assert.StartsWith("Sucessfully loaned out asset", WebSession.Label(web.Html, "lblStatus"))
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", facCode))
        web.PostBack(button:="btnUpdate")
        Assert.StartsWith("Sucessfully checked-in to facility", WebSession.Label(web.Html, "lblStatus"))
        ' Due dates come from FA_DefAssetLoanDuration (7 days) and FA_DefFacilityLoanDuration (2 hours).
        Assert.InRange(CDate(Scalar("SELECT AssetDue FROM tblFAAssetUse WHERE AssetID=@p0", AssetID)), Now.AddDays(7).AddMinutes(-5), Now.AddDays(7))
        Assert.InRange(CDate(Scalar("SELECT FacilityDue FROM tblFAFacilityUse WHERE FacilityID=@p0", FacilityID)), Now.AddHours(2).AddMinutes(-5), Now.AddHours(2))
        ' Datagrid1 lists what the user holds. The pattern requires the facility row to come
        ' before the asset row.
        Dim held = Regex.Match(web.Html, "id=""Datagrid1"".*?</table>", RegexOptions.Singleline).Value
        Assert.Matches("(?s)<td>Facility</td><td>" & Tag & "</td>.*<td>Asset</td><td>" & Tag & "</td>", held)
        ' The upcoming bookings of the same facility and asset show them as taken, not as a link to check in or loan.
        Dim booked = Regex.Match(web.Html, "id=""Datagrid2"".*?</table>", RegexOptions.Singleline).Value
        Assert.Matches("In use</td><td>Facility</td><td>" & Tag & "</td>", booked)
        Assert.Matches("Item out</td><td>Asset</td><td>" & Tag & "</td>", booked)

        ' Scanning the same asset while it is out leads to FUNC=Return instead of Loan.
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", astCode))
        Assert.Contains("FUNC=Return", web.Url)
        ' The return URL is kept so it can be replayed after a newer loan of the same asset
        ' exists.
        Dim returnAgain = web.Url
        web.PostBack(button:="btnUpdate")
        Assert.Equal("Returned asset successfully", WebSession.Label(web.Html, "lblStatus"))
        ' For a facility in use, the scan leads to FUNC=ChkOut.
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", facCode))
        Assert.Contains("FUNC=ChkOut", web.Url)
        Dim checkOutAgain = web.Url
        web.PostBack(button:="btnUpdate")
        Assert.Equal("Checked-out from facility successfully", WebSession.Label(web.Html, "lblStatus"))
        ' After the return and the check-out, no open use remains and the asset's status is back
        ' to 'I'.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblFAAssetUse WHERE AssetID=@p0 AND DateIn IS NULL", AssetID)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblFAFacilityUse WHERE FacilityID=@p0 AND CheckOut IS NULL", FacilityID)))
        Assert.Equal("I", CStr(Scalar("SELECT AssetStatus FROM tblFAAssets WHERE AssetID=@p0", AssetID)))

        ' Loaned and checked in again, the asset and facility stay out and in use when the first
        ' return and check-out are confirmed a second time.
        For Each code In {astCode, facCode}
            ' Each scan opens the loan or check-in page and btnUpdate confirms it, creating new
            ' open uses.
            web.PostBack("txtInput", "", WebSession.Fields("txtInput", code))
            web.PostBack(button:="btnUpdate")
        Next
        For Each again In {returnAgain, checkOutAgain}
            ' The saved URLs carry the IDs of the closed uses. The page refuses them instead of
            ' closing the new uses.
            web.Get(again)
            web.PostBack(button:="btnUpdate")
            ' Only the asset URL holds "AUID", which picks the expected message.
            Assert.Equal("Unrecognised " & If(again.Contains("AUID"), "AssetUseID!", "FacilityUseID!"), WebSession.Label(web.Html, "lblStatus"))
        Next
        ' The new loan and check-in are still open after the refused replays.
        Assert.Equal("O", CStr(Scalar("SELECT AssetStatus FROM tblFAAssets WHERE AssetID=@p0", AssetID)))
        Assert.Equal("I", CStr(Scalar("SELECT FacilityStatus FROM tblFAFacilities WHERE FacilityID=@p0", FacilityID)))

        ' A new session, in which no user has been picked yet.
        Dim fresh As New WebSession("admin")
        fresh.Get("/FacAssetMgmt/FATracking.aspx")
        ' "Z" is neither type letter, and the text is no login name, so all three lookups fail.
        fresh.PostBack("txtInput", "", WebSession.Fields("txtInput", "Z" & FacilityID & "Q"))
        Assert.Equal("Unrecognised Username/FacilityID/AssetID - please try again", WebSession.Label(fresh.Html, "lblStatus"))
    End Sub

    ''' <summary>
    ''' The user filter is saved as the default, and a later plain visit shows it restored.
    ''' </summary>
    <Fact>
    Public Sub AdminHistories_FilterByPerson_KeepTheFilterCookie_AndShowDetails()
        ' AddUses returns the loan's ID and fills facUse with the facility use's ID through its
        ' ByRef argument.
        Dim facUse As Integer, astUse = AddUses(facUse)
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Main.aspx")
        web.Get("/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx")
        ' Ticking chkUser posts back on its own, as the checkbox does in the browser, before the
        ' name is typed.
        web.PostBack("chkUser", "", WebSession.Fields("chkUser", "on"))
        web.PostBack(fields:=WebSession.Fields("txtUser", "requester"), button:="btnGenerate")
        Assert.Contains("<td>loan " & Tag & "</td>", web.Html)
        ' lnkDefault saves the current filter. The following GET shows it restored, with the typed
        ' login name replaced by the display name.
        web.PostBack("lnkDefault")
        web.Get("/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx")
        Assert.Matches("name=""chkUser"" checked", web.Html)
        Assert.Contains("value=""Requester One"" name=""txtUser""", web.Html)

        web.Get("/FacAssetMgmt/Asset/AdminAstUseDetails.aspx?AUID=" & astUse)
        ' The loan has no DateIn, and the popup shows that as "-".
        Assert.Equal("-", WebSession.Label(web.Html, "lblDateIn"))
        Assert.Equal("loan " & Tag, WebSession.Label(web.Html, "lblLoanComments"))
        web.Get("/FacAssetMgmt/Facility/AdminFacUseHistory.aspx?FID=" & FacilityID)
        Assert.Contains("<td>room " & Tag & "</td>", web.Html)
        web.Get("/FacAssetMgmt/Facility/AdminFacUseDetails.aspx?FUID=" & facUse)
        ' lblStatus spells out the booking's 'L' status. lblProcOn is "-" because the use row
        ' stores no processing date.
        Assert.Equal("Layout/Planning", WebSession.Label(web.Html, "lblStatus"))
        Assert.Equal("-", WebSession.Label(web.Html, "lblProcOn"))
    End Sub

    ''' <summary>
    ''' Rows with UserID 2 show on the requester's own history pages, while the admin's own history
    ''' does not list them.
    ''' </summary>
    <Fact>
    Public Sub UserHistories_ShowTheRequestersOwnUses()
        Dim facUse As Integer
        AddUses(facUse)
        Dim web As New WebSession("requester")
        Assert.Contains("<td>loan " & Tag & "</td>", web.Get("/FacAssetMgmt/Asset/UserAssetHistory.aspx"))
        Assert.Contains("<td>room " & Tag & "</td>", web.Get("/FacAssetMgmt/Facility/UserFacilityHistory.aspx"))
        Assert.DoesNotContain(Tag, New WebSession("admin").Get("/FacAssetMgmt/Asset/UserAssetHistory.aspx"))
    End Sub

    ' The requester's asset bookings of the test's asset type on Day.
    Private ReadOnly Property AstBookMain As String
        Get
            ' DF carries Day as day, abbreviated month name and year, and FT picks the asset type
            ' the test asset has.
            Return "/FacAssetMgmt/Asset/UserAstBookMain.aspx?FT=MIC&DF=" & Format(Day, "d MMM yyyy")
        End Get
    End Property

    ''' <summary>The requester asks for the test's asset on Day, 9 to 17, through UserAstBookMain's new-request link; the booking's ID.</summary>
    Private Function RequestAsset(req As WebSession) As Integer
        ' The DF link on the list page opens a blank request form for Day.
        req.Get(AstBookMain)
        req.Get("/FacAssetMgmt/Asset/" & Link(req.Html, "UserAstBookEdit\.aspx\?DF="))
        Dim f = WebSession.Fields("cmbAsset", CStr(AssetID))
        ' dtTo copies dtFrom, so the slot is a single day from 09:00 to 17:00.
        f("dtFrom") = Format(Day, "d MM yyyy") : f("dtTimeFrom") = "09:00" : f("dtTo") = f("dtFrom") : f("dtTimeTo") = "17:00"
        f("txtBookComments") = "talk " & Tag
        req.PostBack(fields:=f, button:="btnUpdate")
        ' Precondition: the test's asset has no other booking, so the lookup by AssetID finds the
        ' one just made.
        Return CInt(Scalar("SELECT AssetBookingID FROM tblFAAssetBooking WHERE AssetID=@p0", AssetID))
    End Function

    <Fact>
    Public Sub AssetBooking_RequestCancelResubmit_ThenAdminApproves()
        Dim req As New WebSession("requester")
        Dim id = RequestAsset(req)
        ' The stored start carries the 09:00 from the form.
        Assert.Equal(Day.AddHours(9), CDate(Scalar("SELECT DateFrom FROM tblFAAssetBooking WHERE AssetBookingID=@p0", id)))

        req.Get(AstBookMain)
        ' The trailing "&" keeps the link match to this booking's ID only.
        Dim edit = "/FacAssetMgmt/Asset/" & Link(req.Html, "UserAstBookEdit\.aspx\?ABID=" & id & "&")
        req.Get(edit)
        Assert.Equal("Pending", WebSession.Label(req.Html, "lblStatus"))
        ' Cancelling sets ApprovalStatus 'C', which the edit page shows as "Cancelled".
        req.PostBack(button:="btnCancelRequest")
        Assert.Equal("C", CStr(Scalar("SELECT ApprovalStatus FROM tblFAAssetBooking WHERE AssetBookingID=@p0", id)))
        req.Get(edit)
        Assert.Equal("Cancelled", WebSession.Label(req.Html, "lblStatus"))
        ' Saving the cancelled booking with a new end time resubmits it, and it becomes pending
        ' ('P') again.
        req.PostBack(fields:=WebSession.Fields("dtTimeTo", "18:00"), button:="btnUpdate")
        Assert.Equal("P", CStr(Scalar("SELECT ApprovalStatus FROM tblFAAssetBooking WHERE AssetBookingID=@p0", id)))

        Dim admin As New WebSession("admin")
        admin.Get(AstBookMain.Replace("UserAstBookMain", "AdminAstBookMain"))
        ' The APP link approves the booking on a plain GET.
        admin.Get("/FacAssetMgmt/Asset/" & Link(admin.Html, "AdminAstBookMain\.aspx\?APP=" & id & "&"))
        Assert.Equal("BookingID " & id & " successfully approved", WebSession.Label(admin.Html, "lblResultMsg"))
        Assert.Equal("A", CStr(Scalar("SELECT ApprovalStatus FROM tblFAAssetBooking WHERE AssetBookingID=@p0", id)))
        ' Choosing the asset type posts back and draws the timeline, where the approved booking's
        ' cell is green and names the requester with the booking ID.
        admin.PostBack("cmbAstType", "", WebSession.Fields("cmbAstType", "MIC"))
        Assert.Matches("Requester One \(" & id & "\)</td><td colspan=""1"" style=""background-color:Green;"">", admin.Html)
    End Sub

    ' The timelines show a requester's name as text, and still show a booking whose requester's login is gone.
    <Fact>
    Public Sub Timelines_ShowTheRequestersNameAsText_AndBookingsOfARemovedLogin()
        ' The login's display name is markup. The pages must show it escaped, as "&lt;i&gt;...",
        ' rather than render it.
        Dim login = CInt(Scalar("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (@p0, @p1); SELECT SCOPE_IDENTITY();", Tag, "<i>" & Tag & "</i>"))
        Try
            ' The login joins security group 2 before its session requests the asset.
            Exec("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (2, @p0)", login)
            Dim id = RequestAsset(New WebSession(Tag))
            ' A pending facility booking by the same login, so the facility timeline has a row for
            ' it.
            Dim fb = CInt(Scalar("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus) VALUES (@p0, @p1, @p2, @p3, 'P'); SELECT SCOPE_IDENTITY();",
                                 FacilityID, Day.AddHours(9), Day.AddHours(10), login))
            Dim admin As New WebSession("admin")
            ' Each page is checked while the login exists and again after it is deleted. After
            ' deletion the name is empty, but " (ID)" still appears.
            For Each removed In {False, True}
                If removed Then Exec("DELETE FROM tblSecGroupPersons WHERE LoginID = @p0; DELETE FROM tblSecLogins WHERE LoginID = @p0", login)
                ' The admin asset page, the user asset page with VWR=A, and the user facility page
                ' for SEM. Only the facility page is expected to show fb rather than id.
                For Each page In {AstBookMain.Replace("UserAstBookMain", "AdminAstBookMain"), AstBookMain & "&VWR=A", "/FacAssetMgmt/Facility/UserFacBookMain.aspx?FT=SEM&VWR=A&DF=" & Format(Day, "d MMM yyyy")}
                    Assert.Contains(If(removed, "", "&lt;i&gt;" & Tag & "&lt;/i&gt;") & " (" & If(page.Contains("UserFac"), fb, id) & ")", admin.Get(page))
                Next
            Next
        Finally
            ' Runs even when an assertion fails, so the login is removed either way. After the
            ' loop has already deleted it, this affects no rows.
            Exec("DELETE FROM tblSecGroupPersons WHERE LoginID = @p0; DELETE FROM tblSecLogins WHERE LoginID = @p0", login)
        End Try
    End Sub

    <Fact>
    Public Sub AssetBooking_AdminResubmitsTheRequestersBooking_ItStaysTheRequesters()
        Dim req As New WebSession("requester")
        Dim id = RequestAsset(req)
        Dim admin As New WebSession("admin")
        admin.Get(AstBookMain.Replace("UserAstBookMain", "AdminAstBookMain"))
        ' The admin list links to the same user edit page for the requester's booking.
        admin.Get("/FacAssetMgmt/Asset/" & Link(admin.Html, "UserAstBookEdit\.aspx\?ABID=" & id & "&"))
        admin.PostBack(fields:=WebSession.Fields("dtTimeTo", "18:00"), button:="btnUpdate")
        ' The admin's new end time is stored on the booking.
        Assert.Equal(Day.AddHours(18), CDate(Scalar("SELECT DateTo FROM tblFAAssetBooking WHERE AssetBookingID=@p0", id)))
        ' The booking still shows with its edit link on the requester's own list, so the admin's
        ' save left it the requester's.
        Assert.Matches("UserAstBookEdit\.aspx\?ABID=" & id & "&", req.Get(AstBookMain))
    End Sub

    <Fact>
    Public Sub AdminLoanHistory_AFilterMatchingNothing_ClearsTheGrid()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/FATracking.aspx")
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", "requester"))
        ' The scan moves straight to the loan page, whose form the next btnUpdate posts.
        web.PostBack("txtInput", "", WebSession.Fields("txtInput", "A" & AssetID & GenAstChkSum(AssetID)))
        web.PostBack(fields:=WebSession.Fields("txtComments", "loan " & Tag), button:="btnUpdate")
        web.Get("/FacAssetMgmt/Main.aspx")
        web.Get("/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx")
        ' With the default dates, the loan just made is listed.
        Assert.Contains("<td>loan " & Tag & "</td>", web.PostBack(button:="btnGenerate"))
        ' A range long past matches nothing, and the grid must then be empty rather than keep the
        ' rows from the previous generate.
        Assert.DoesNotContain(Tag, web.PostBack(fields:=WebSession.Fields("dtFrom", "1 01 2020", "dtTo", "2 01 2020"), button:="btnGenerate"))
    End Sub

    ''' <summary>
    ''' Both functions return -1 for a code they refuse. Lower case is accepted. A facility code
    ''' with the asset letter, or the reverse, is refused, as are a space inside the code, a bare
    ''' type letter and a login name.
    ''' </summary>
    <Theory>
    <InlineData("F27C", 27, -1)>
    <InlineData("f27c", 27, -1)>
    <InlineData("A27D", -1, 27)>
    <InlineData("A5L", -1, 5)>
    <InlineData("F27D", -1, -1)>
    <InlineData("A27C", -1, -1)>
    <InlineData("F2 7C", -1, -1)>
    <InlineData("F", -1, -1)>
    <InlineData("requester", -1, -1)>
    Public Sub Codes_DecodeToTheirFacilityOrAsset_AndMalformedAreRefused(code As String, facility As Integer, asset As Integer)
        Assert.Equal(facility, IsFacilityID(code))
        Assert.Equal(asset, IsAssetID(code))
    End Sub

    ''' <summary>
    ''' A due date two days past makes the loan overdue. The grid row class, the warning and the
    ''' status message all follow the due date alone.
    ''' </summary>
    <Theory>
    <InlineData(-2, True)>
    <InlineData(2, False)>
    Public Sub Loan_IsOverdueOnlyAfterItsDueDate(dueInDays As Integer, late As Boolean)
        ' Out three days ago and due dueInDays from now; the loan is open because DateIn is left
        ' out.
        Dim use = CInt(Scalar("INSERT INTO tblFAAssetUse (AssetID, UserID, DateOut, AssetDue, ProcessedOutBy) VALUES (@p0, 2, @p1, @p2, 1); SELECT SCOPE_IDENTITY();",
                          AssetID, Now.AddDays(-3), Now.AddDays(dueInDays)))
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/FATracking.aspx")
        web.Get("/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx?AID=" & AssetID)
        Assert.Contains("<tr class=""" & If(late, "DGOutLate", "DGOut") & """>", web.Html)
        ' Opens the return confirmation for the use directly by its AUID.
        web.Get("/FacAssetMgmt/FAConfirmation.aspx?FUNC=Return&AUID=" & use)
        Assert.Equal(If(late, "Warning: Late return!", ""), WebSession.Label(web.Html, "lblMsg"))
        web.PostBack(button:="btnUpdate")
        Assert.Equal(late, WebSession.Label(web.Html, "lblStatus").StartsWith("Late return from asset"))
    End Sub

    ''' <summary>
    ''' Against an approved 10 to 12 booking, 9–10 ends as it starts and 12–14 starts as it ends, so
    ''' both are free. 11–13 overlaps it and 9–13 covers it. The result says whether the slot is
    ''' free, and msg is filled only when it is not.
    ''' </summary>
    <Theory>
    <InlineData(9, 10, True)>
    <InlineData(11, 13, False)>
    <InlineData(12, 14, True)>
    <InlineData(9, 13, False)>
    Public Sub AssetSlot_ClashingWithAnApprovedBooking_IsRefused(fromHour As Integer, tillHour As Integer, free As Boolean)
        Booking(Day.AddHours(10), Day.AddHours(12), "A")
        Dim msg As String = ""
        Assert.Equal(free, CheckAstBookSlot(AssetID, Day.AddHours(fromHour), Day.AddHours(tillHour), 0, msg))
        Assert.Equal(free, msg = "")
    End Sub

    <Fact>
    Public Sub Approval_OfAClashingRequest_IsRefusedWithTheClash()
        ' The pending 11 to 13 booking overlaps the approved 10 to 12 one.
        Dim approved = Booking(Day.AddHours(10), Day.AddHours(12), "A"), pending = Booking(Day.AddHours(11), Day.AddHours(13), "P")
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Asset/AdminAstBookMain.aspx?APP=" & pending)
        ' Approving through APP is refused. The message names both booking IDs and the approved
        ' booking's requester, and the pending one keeps 'P'.
        Assert.StartsWith("Booking not approved because<br>BookingID: " & pending & " clashes", WebSession.Label(web.Html, "lblResultMsg"))
        Assert.Contains("BookingID: " & approved & " booked by: Requester One", WebSession.Label(web.Html, "lblResultMsg"))
        Assert.Equal("P", CStr(Scalar("SELECT ApprovalStatus FROM tblFAAssetBooking WHERE AssetBookingID=@p0", pending)))
    End Sub
End Class
