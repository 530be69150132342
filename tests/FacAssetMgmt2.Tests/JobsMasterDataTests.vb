Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The master-data and label jobs and the pickers, as the facility admin uses them in a browser: facilities and assets, barcode
''' labels, the facility and asset pickers; and the rules they rest on (check letters, user-defined fields, the
''' picker's free-time filter). Each test names its rows with its own tag and deletes them afterwards.
''' </summary>
Public Class JobsMasterDataTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance draws its own tag: "T10" plus six upper-case hex digits. Rows are named
    ''' by it and deleted by it.
    ''' </summary>
    Private ReadOnly Tag As String = "T10" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
    ''' <summary>
    ''' Midnight at the start of the next day; AddHours gives times on that day.
    ''' </summary>
    Private ReadOnly Tomorrow As Date = Date.Today.AddDays(1)

    ''' <summary>
    ''' Inserts a facility with status 'A' and the default targets, and returns its ID from
    ''' SCOPE_IDENTITY.
    ''' </summary>
    Private Function NewFacility(name As String, type As String) As Integer
        Return CInt(Scalar("INSERT INTO tblFAFacilities (Facility, FacilityType, FacilityStatus, Target, AdminTarget, CreatedBy) " &
                       "VALUES (@p0, @p1, 'A', '{Everyone}', '{Facility Admin}', 1); SELECT SCOPE_IDENTITY();", name, type))
    End Function

    ''' <summary>
    ''' Writes a facility booking straight into the table. The insert has no SELECT, and callers
    ''' ignore the returned value.
    ''' </summary>
    Private Shared Function Booking(facilityID As Integer, from As Date, till As Date, status As String) As Object
        Return Scalar("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, ApprovalStatus, RequestedBy) VALUES (@p0, @p1, @p2, @p3, 2)",
                  facilityID, from, till, status)
    End Function

    ''' <summary>
    ''' Returns the decoded text of the element with that id, up to the next closing tag. A missing
    ''' id gives "", because a failed match has an empty group.
    ''' </summary>
    Private Shared Function Text(html As String, id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(html, "id=""" & id & """[^>]*>(.*?)</", RegexOptions.Singleline).Groups(1).Value)
    End Function

    ''' <summary>
    ''' Bookings and assets go before the facilities they refer to. The facility pattern is a prefix
    ''' (Tag &amp; "%"), so names such as Tag &amp; "A" are caught, while RefDoc may hold the tag
    ''' anywhere.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DELETE FROM tblFAFacilityBooking WHERE FacilityID IN (SELECT FacilityID FROM tblFAFacilities WHERE Facility LIKE @p0)", Tag & "%")
        Exec("DELETE FROM tblFAAssets WHERE RefDoc LIKE @p0 OR FacilityID IN (SELECT FacilityID FROM tblFAFacilities WHERE Facility LIKE @p0)", "%" & Tag & "%")
        Exec("DELETE FROM tblFAFacilities WHERE Facility LIKE @p0", Tag & "%")
    End Sub

    ' Add a facility in the popup (campus and block go to the fields tblFALookup maps), find it, edit it.
    <Fact>
    Public Sub FacilityEdit_AddsAFacilityThatTheMasterListFindsAndEdits()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/FacilityEdit.aspx")
        ' Besides the mapped fields, the location is built from campus and block joined by a
        ' backslash.
        Dim html = web.PostBack(, , WebSession.Fields("txtFacID", Tag, "ddlRoomType", "SEM", "txtCampus", "North", "txtBlock", "B9", "txtCapacity", "25", "txtDetails", "Test room"), "btnSubmit")
        Assert.Contains("Facility saved.", html)
        ' The lookup finds the row only if all three columns came out that way; otherwise CInt of
        ' an empty result fails the test.
        Dim id = CInt(Scalar("SELECT FacilityID FROM tblFAFacilities WHERE Facility = @p0 AND UDF1 = 'North' AND UDF2 = 'B9' AND Location = 'North\B9'", Tag))

        web.Get("/FacAssetMgmt/Facility/FacilityMasterList.aspx")
        html = web.PostBack(, , WebSession.Fields("txtFacID", Tag), "btnGenerate")
        ' The trailing quote pins the link to this exact ID.
        Assert.Contains("FacilityEdit.aspx?FacID=" & id & "'", html)

        web.Get("/FacAssetMgmt/Facility/FacilityEdit.aspx?FacID=" & id)
        ' Reopening the form loads the campus back from UDF1.
        Assert.Equal("North", WebSession.FormFields(web.Html)("txtCampus"))
        ' Only block and details are posted; the other fields keep what the page loaded.
        Assert.Contains("Facility updated.", web.PostBack(, , WebSession.Fields("txtBlock", "B10", "txtDetails", "Edited"), "btnSubmit"))
        Assert.Equal("B10", Scalar("SELECT UDF2 FROM tblFAFacilities WHERE FacilityID = @p0", id))
    End Sub

    <Fact>
    Public Sub FacilityEdit_EmptyNameGivesThePagesMessage()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/FacilityEdit.aspx")
        Dim html = web.PostBack(, , WebSession.Fields("txtFacID", "", "ddlRoomType", "SEM", "txtCampus", "North", "txtBlock", "B9"), "btnSubmit")
        ' An empty name stops the save with the page's own required-field message.
        Assert.Contains("The field 'Facility ID' is required", html)
        Assert.DoesNotContain("Facility saved.", html)
    End Sub

    ' The older pages: the "Add New Facility" link (no FID) opens an add form with the default targets.
    <Fact>
    Public Sub AdminFacilityEdit_AddLinkAddsAFacilityWithTheDefaultTargets()
        Dim web As New WebSession("admin")
        Dim html = web.Get("/FacAssetMgmt/Facility/AdminFacilityMain.aspx")
        ' The link uses an upper-case HREF and an entity-encoded query, which is decoded before
        ' the GET.
        web.Get("/FacAssetMgmt/Facility/" & WebUtility.HtmlDecode(Regex.Match(html, "HREF='([^']*)'>Add New Facility").Groups(1).Value))
        Assert.Equal("Add New Facility", Text(web.Html, "lblTitle"))
        ' A successful save returns the browser to the main list.
        web.PostBack(, , WebSession.Fields("txtFacility", Tag, "cmbFacType", "MTG", "txtLocation", "South\C", "txtDetails", "Old page", "txtPrintQty", "1"), "btnUpdate")
        Assert.Contains("AdminFacilityMain.aspx", web.Url)
        ' One query joins both targets and the print quantity with '|', so a single comparison
        ' checks all three.
        Assert.Equal("{Everyone}|{Facility Admin}|1", Scalar("SELECT Target + '|' + AdminTarget + '|' + CAST(BarcodePrintQty AS varchar) FROM tblFAFacilities WHERE Facility = @p0", Tag))
    End Sub

    ' Both edit pages refuse another facility's name with their message; FacilityEdit keeps the exam capacity it does not
    ' show and takes a campus with an apostrophe, which the Area follows; AdminFacilityEdit stores the typed last-check date.
    <Fact>
    Public Sub FacilityEdits_RefuseTakenNames_KeepOtherFields_StoreTypedLastCheck()
        Dim id = NewFacility(Tag, "SEM")
        ' Campus, block and exam capacity are written straight into the table, with UDF4 holding
        ' the capacity.
        Exec("UPDATE tblFAFacilities SET UDF1 = 'North', UDF2 = 'B1', UDF4 = '25' WHERE FacilityID = @p0", id)
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/FacilityEdit.aspx?FacID=" & id)
        ' The rename relies on a facility named "Seminar Room SR-101" being present in the seeded
        ' data.
        Assert.Contains("This facility ID is already used", web.PostBack(, , WebSession.Fields("txtFacID", "Seminar Room SR-101"), "btnSubmit"))
        ' The facility's own tag name is not taken by another facility, so the save passes.
        Assert.Contains("Facility updated.", web.PostBack(, , WebSession.Fields("txtFacID", Tag, "txtCampus", "St John's", "txtBlock", "L2"), "btnSubmit"))
        Assert.Equal("St John's|L2|St John's|25", Scalar("SELECT UDF1 + '|' + UDF2 + '|' + Area + '|' + UDF4 FROM tblFAFacilities WHERE FacilityID = @p0", id))

        web.Get("/FacAssetMgmt/Facility/AdminFacilityEdit.aspx?FID=" & id)
        Assert.Contains("This facility name is already used", web.PostBack(, , WebSession.Fields("txtFacility", "Seminar Room SR-101"), "btnUpdate"))
        ' The typed date is day first, then month, then year, and the time box is combined with
        ' it.
        web.PostBack(, , WebSession.Fields("txtFacility", Tag, "dtLastChecked", "2 03 2026", "dtTimeLastChecked", "14:30"), "btnUpdate")
        Assert.Equal(#3/2/2026 2:30:00 PM#, Scalar("SELECT LastCheck FROM tblFAFacilities WHERE FacilityID = @p0", id))
    End Sub

    <Fact>
    Public Sub FacilityReport_FramesTheReportForTheDates()
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/FacilityReport.aspx")
        ' The dates come back inside an iframe URL. Decoding first turns &amp; into &, so the
        ' pattern reads the plain URL.
        Dim html = WebUtility.HtmlDecode(web.PostBack(, , WebSession.Fields("txtdatefrom", "1 12 2026", "txtdateto", "31 12 2026"), "btnGen"))
        ' RID%3DFACUSE is "RID=FACUSE" percent-encoded inside the src, and spaces in the typed
        ' dates arrive as '+'.
        Assert.Matches("<iframe[^>]*Src=""[^""]*RID%3DFACUSE[^""]*&@DateFrom=1\+12\+2026&@DateTo=31\+12\+2026""", html)
    End Sub

    ' Two assets in the popup, one's remarks edited; both in the master list and in AMLDownload's file.
    <Fact>
    Public Sub AssetEdit_AddsAndEditsAssetsFoundInTheListAndItsDownload()
        Dim facility = NewFacility(Tag, "SEM")
        Dim web As New WebSession("admin")
        For Each item In {"first", "second"}
            web.Get("/FacAssetMgmt/Asset/AssetEdit.aspx")
            ' The facility's name typed in txtFacilityID links the asset to it, and the PO
            ' reference becomes the RefDoc that cleanup matches.
            Assert.Contains("Asset saved.", web.PostBack(, , WebSession.Fields("ddlAssetType", "PROJ", "txtItem", Tag & " " & item, "txtDetails", "", "txtRemarks", "",
                "txtUnitCost", "100", "txtPORef", Tag, "txtPODate", Tomorrow.ToString("d MM yyyy"), "txtFacilityID", Tag, "ddlStatus", "A"), "btnSubmit"))
        Next
        ' Finding the asset by FacilityID shows that the typed name was resolved to the facility's
        ' ID.
        Dim id = CInt(Scalar("SELECT AssetID FROM tblFAAssets WHERE Item = @p0 AND FacilityID = @p1", Tag & " first", facility))
        web.Get("/FacAssetMgmt/Asset/AssetEdit.aspx?AstID=" & id)
        Assert.Contains("Asset updated.", web.PostBack(, , WebSession.Fields("txtRemarks", "Needs a new lamp", "txtDetails", ""), "btnSubmit"))

        web.Get("/FacAssetMgmt/Asset/AssetMasterList.aspx")
        Dim html = web.PostBack(, , WebSession.Fields("txtFacID", Tag), "btnGenerate")
        Assert.Contains(Tag & " second", html)
        Assert.Contains("Needs a new lamp", html)
        ' In the list HTML the download link sits inside an attribute, so its quotes and
        ' ampersands are entity-encoded. The lazy group collects the "&amp;" pieces, and
        ' HtmlDecode restores the query.
        Dim file = web.Get("/FacAssetMgmt/Asset/" & WebUtility.HtmlDecode(Regex.Match(html, "href=&#39;(AMLDownload\.aspx[^&]*(&amp;[^&]*)*?)&#39;").Groups(1).Value))
        Assert.Contains(Tag & " first", file)
        Assert.Contains(Tag & " second", file)
        Assert.Contains("Needs a new lamp", file)

        ' An asset saved with no location can be saved again.
        web.Get("/FacAssetMgmt/Asset/AssetEdit.aspx?AstID=" & id)
        ' Clearing txtFacilityID saves the asset with no location, with status 'I'.
        web.PostBack(, , WebSession.Fields("txtFacilityID", "", "ddlStatus", "I", "txtDetails", ""), "btnSubmit")
        web.Get("/FacAssetMgmt/Asset/AssetEdit.aspx?AstID=" & id)
        Assert.Contains("Asset updated.", web.PostBack(, , WebSession.Fields("txtDetails", ""), "btnSubmit"))
    End Sub

    <Fact>
    Public Sub MassAssetAdd_ThreeUnitsGiveThreeNewDistinctCodes()
        ' The tag facility is what txtFacilityID names on the form.
        NewFacility(Tag, "SEM")
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Asset/MassAssetAdd.aspx")
        ' btnAdd builds the three units on the page, and btnSubmit then saves them.
        web.PostBack(, , WebSession.Fields("txtPORef", Tag, "txtPODate", Tomorrow.ToString("d MM yyyy"), "ddlAssetType", "LAPTOP", "txtItem", "Laptop",
                              "txtDetails", "", "txtRemarks", "", "txtFacilityID", Tag, "txtUnitCost", "500", "txtQty", "3"), "btnAdd")
        Assert.Contains("3/3 asset record(s) saved.", web.PostBack(, , , "btnSubmit"))
        ' Three distinct Asset values mean each unit got its own code.
        Assert.Equal(3, CInt(Scalar("SELECT COUNT(DISTINCT Asset) FROM tblFAAssets WHERE RefDoc = @p0", Tag)))
    End Sub

    <Fact>
    Public Sub AdminAssetMain_ListsAssetsWithTheirCodeAndEditLink()
        ' Inserted straight into the table, with the tag as both Asset and RefDoc.
        Dim id = CInt(Scalar("INSERT INTO tblFAAssets (Asset, AssetType, AssetStatus, RefDoc, Item) VALUES (@p0, 'CAM', 'A', @p0, 'Camera'); SELECT SCOPE_IDENTITY();", Tag))
        Dim web As New WebSession("admin")
        Dim html = web.Get("/FacAssetMgmt/Asset/AdminAssetMain.aspx")
        ' The list pads the ID to six digits: ID 101 shows as "A000101V", since V is the asset
        ' letter for 101 in CheckLetters.
        Assert.Contains("<td>A" & id.ToString("000000") & sqlFAMgmtFunctions.GenAstChkSum(id) & "</td><td>" & Tag & "</td>", html)
        ' The edit link sits in a window.open call rather than an href.
        web.Get("/FacAssetMgmt/Asset/" & Regex.Match(html, "window.open\('(AssetEdit\.aspx\?AstID=" & id & ")'").Groups(1).Value)
        Assert.Equal(Tag, WebSession.FormFields(web.Html)("txtAssetID"))
    End Sub

    ' Queue labels on the edit pages, open the queues by their address, print them, and scan the
    ' printed codes at the front desk; then clear the queues.
    <Fact>
    Public Sub BarcodeLabels_PrintCodesThatFATrackingTakes()
        Dim facility = NewFacility(Tag, "SEM")
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Facility/AdminFacilityMain.aspx")
        web.Get("/FacAssetMgmt/Facility/AdminFacilityEdit.aspx?FID=" & facility)
        ' A print quantity of 2 queues the facility's label.
        web.PostBack(, , WebSession.Fields("txtPrintQty", "2", "txtDetails", ""), "btnUpdate")
        web.Get("/FacAssetMgmt/Asset/AssetEdit.aspx")
        Assert.Contains("Asset saved.", web.PostBack(, , WebSession.Fields("ddlAssetType", "CAM", "txtItem", "Camera", "txtDetails", "", "txtRemarks", "", "txtPORef", Tag,
            "txtPODate", Tomorrow.ToString("d MM yyyy"), "txtFacilityID", Tag, "ddlStatus", "A", "txtPrintQty", "2"), "btnSubmit"))
        ' The asset's code is read back from its row, since the form did not type one.
        Dim asset = CInt(Scalar("SELECT AssetID FROM tblFAAssets WHERE RefDoc = @p0", Tag)), code = CStr(Scalar("SELECT Asset FROM tblFAAssets WHERE RefDoc = @p0", Tag))

        For Each page In {"Facility/AdminFacBarcodes.aspx", "Asset/AdminAstBarcodes.aspx"}
            ' Each queue page gets a new session.
            web = New WebSession("admin")
            Dim list = web.Get("/FacAssetMgmt/" & page)
            ' The print output shows each code between asterisks, followed by the tag or the asset
            ' code and " - ". The captured code must also appear bare in the queue list.
            Dim label = Regex.Match(web.PostBack(, , , "btnPrint"), "<td>\*([AF]\d+[A-Z])\*</td><td>(" & Tag & "|" & code & ") - ").Groups(1).Value
            Assert.Contains("<td>" & label & "</td>", list)
            Dim scan As New WebSession("admin")
            scan.Get("/FacAssetMgmt/FATracking.aspx")
            scan.PostBack("txtInput", , WebSession.Fields("txtInput", "requester"))
            ' After the requester is picked, the printed label leads to check-in for the facility
            ' or to loan for the asset, with UID 2 and that item's ID.
            scan.PostBack("txtInput", , WebSession.Fields("txtInput", label))
            Assert.EndsWith(If(page.StartsWith("Facility"), "FUNC=ChkIn&UID=2&FacID=" & facility, "FUNC=Loan&UID=2&AstID=" & asset), scan.Url)
            web.Get("/FacAssetMgmt/" & page)
            ' Clearing empties the queue of this test's label.
            Assert.DoesNotContain(">" & Tag & "<", web.PostBack(, , , "btnClear"))
        Next
        ' After both queues are cleared, the two print quantities sum to 0.
        Assert.Equal(0, CInt(Scalar("SELECT F.BarcodePrintQty + A.BarcodePrintQty FROM tblFAFacilities F, tblFAAssets A WHERE F.FacilityID = @p0 AND A.AssetID = @p1", facility, asset)))
    End Sub

    ' The pickers, opened from their text boxes: a facility free tomorrow morning goes back to the opener.
    <Fact>
    Public Sub FacilityPicker_PicksAFacilityFreeTomorrowMorningForItsOpener()
        Dim free = NewFacility(Tag & "A", "LAB"), busy = NewFacility(Tag & "B", "LAB")
        ' Only busy has an approved booking, 10 to 11 tomorrow, inside the 9 to 12 window searched
        ' below.
        Booking(busy, Tomorrow.AddHours(10), Tomorrow.AddHours(11), "A")
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Main.aspx")
        Dim opener = web.Get("/FacAssetMgmt/Facility/AdminFacUseHistory.aspx")
        ' The picker URL comes from the history page's window.open call, entity-encoded in the
        ' page.
        web.Get(WebUtility.HtmlDecode(Regex.Match(opener, "window.open\(&#39;(/FacAssetMgmt/Pickers/FacilityPicker.aspx[^&]*(&amp;[^&]*)*?)&#39;").Groups(1).Value))
        ' Each control posts back when changed, in the order a user sets them.
        web.PostBack("cmbType", , WebSession.Fields("cmbType", "LAB"))
        web.PostBack("chkAvail", , WebSession.Fields("chkAvail", "on"))
        Dim day = Tomorrow.ToString("d MM yyyy")
        Dim html = web.PostBack("dtFrom", , WebSession.Fields("dtFrom", day, "dtTimeFrom", "09:00", "dtTo", day, "dtTimeTo", "12:00"))
        Assert.DoesNotContain(">" & Tag & "B<", html)
        ' The link's postback target ID ends in lnkBtn, and posting it picks that facility.
        Dim link = Regex.Match(html, "__doPostBack\(&#39;([^&]*lnkBtn)&#39;,&#39;&#39;\)"">" & Tag & "A<").Groups(1).Value
        html = web.PostBack(link)
        ' The reply writes the name and the ID into the opener's display and hidden fields.
        Assert.Contains("forms[0][""txtFacility_txtDisplay""].value = """ & Tag & "A"";", html)
        Assert.Contains("forms[0][""txtFacility_hfld""].value = '" & free & "';", html)

        web.Get("/FacAssetMgmt/Facility/AdminFacUseHistory.aspx")
        ' Saving as default writes the facility ID into the FAMGMT1 cookie, and the trailing "&"
        ' pins the exact ID.
        web.PostBack("lnkDefault", , WebSession.Fields("txtFacility$hfld", CStr(free), "txtFacility$txtDisplay", Tag & "A", "chkFacility", "on"))
        Assert.Contains("FHFacility=" & free & "&", web.Cookies.GetCookies(New Uri(WebSession.Base))("FAMGMT1").Value)
    End Sub

    <Fact>
    Public Sub AssetPicker_PicksByTypeAndFirstLetter()
        Dim asset = CInt(Scalar("INSERT INTO tblFAAssets (Asset, AssetType, AssetStatus, RefDoc) VALUES (@p0, 'MIC', 'A', @p0); SELECT SCOPE_IDENTITY();", "Z" & Tag))
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Pickers/AssetPicker.aspx?tid=txtAsset_txtDisplay&hid=txtAsset_hfld&Tgt=0&Type=MIC")
        Dim html = web.PostBack("cmbAlpha", , WebSession.Fields("cmbAlpha", "Z"))
        ' Within DataGrid1, no link text may start with any letter but Z.
        Assert.DoesNotMatch(">[^Z<][^<]*</a>", Regex.Match(html, "id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value)
        html = web.PostBack(Regex.Match(html, "__doPostBack\(&#39;([^&]*lnkBtn)&#39;,&#39;&#39;\)"">Z" & Tag & "<").Groups(1).Value)
        ' The reply fills the two opener fields named in tid and hid.
        Assert.Contains("forms[0]['txtAsset_txtDisplay'].value = 'Z" & Tag & "';window.opener.document.forms[0]['txtAsset_hfld'].value = '" & asset & "';", html)
        ' "Save as default" keeps the type and the letter for the next opening.
        web.PostBack("lnkDefault")
        ' Reopening with no Type restores the saved type and letter.
        Dim form = WebSession.FormFields(web.Get("/FacAssetMgmt/Pickers/AssetPicker.aspx?tid=t&hid=h&Tgt=0"))
        Assert.Equal("MIC|Z", form("cmbType") & "|" & form("cmbAlpha"))
    End Sub

    ' The picker's free-time filter: only an approved booking overlapping the window hides a facility.
    <Theory>
    <InlineData("A", 9, 12, False)>
    <InlineData("A", 10, 11, False)>
    <InlineData("A", 11, 12, True)>
    <InlineData("A", 8, 10, True)>
    <InlineData("P", 9, 12, True)>
    Public Sub FacilityPicker_FreeTimeFilter(status As String, fromHour As Integer, tillHour As Integer, listed As Boolean)
        ' Booked 10 to 11 tomorrow. The 9–12 and 10–11 windows overlap it, while 11–12 and 8–10
        ' only touch its ends, and a pending booking hides nothing.
        Dim facility = NewFacility(Tag, "LAB")
        Booking(facility, Tomorrow.AddHours(10), Tomorrow.AddHours(11), status)
        ' f formats the given hour tomorrow with the invariant culture, so the month name is
        ' English, then escapes it for the query string.
        Dim f = Function(h As Integer) Uri.EscapeDataString(Tomorrow.AddHours(h).ToString("d MMM yyyy HH:mm", Globalization.CultureInfo.InvariantCulture))
        Dim html = New WebSession("admin").Get("/FacAssetMgmt/Pickers/FacilityPicker.aspx?tid=t&hid=h&Tgt=0&Type=LAB&DTFR=" & f(fromHour) & "&DTTO=" & f(tillHour))
        Assert.Equal(listed, html.Contains(">" & Tag & "<"))
    End Sub

    ' Labels and FATracking: F + id + check letter is a facility, A + id + check letter an asset; the letters differ.
    <Theory>
    <InlineData(0, "A", "B")>
    <InlineData(1, "C", "D")>
    <InlineData(27, "C", "D")>
    <InlineData(12, "Y", "Z")>
    <InlineData(101, "U", "V")>
    Public Sub CheckLetters(id As Integer, facLetter As String, astLetter As String)
        ' In every row the asset letter is one past the facility letter, and IDs 1 and 27 share
        ' the same letters.
        Assert.Equal(facLetter, sqlFAMgmtFunctions.GenFacChkSum(id))
        Assert.Equal(astLetter, sqlFAMgmtFunctions.GenAstChkSum(id))
    End Sub

    <Theory>
    <InlineData("F0101U", 101, -1)>
    <InlineData("f000027c", 27, -1)>
    <InlineData("A0101V", -1, 101)>
    <InlineData("F0101V", -1, -1)>
    <InlineData("A0101U", -1, -1)>
    <InlineData("F", -1, -1)>
    <InlineData("FxyzU", -1, -1)>
    Public Sub IsFacilityIDAndIsAssetID(code As String, facility As Integer, asset As Integer)
        ' Leading zeros and lower case are accepted; a wrong check letter, a bare type letter or
        ' non-digits give -1.
        Assert.Equal(facility, sqlFAMgmtFunctions.IsFacilityID(code))
        Assert.Equal(asset, sqlFAMgmtFunctions.IsAssetID(code))
    End Sub

    ' tblFALookup FMFieldMappings (seeded: 1 = UDF1, 2 = UDF2, 3 = Area, 4 = Exam Capacity) maps field names to UDF columns.
    <Fact>
    Public Sub UserDefinedFacilityFields_FollowTheLookupMapping()
        ' InitModule has to load the mapping before the SQL helpers below can use it.
        Assert.True(sqlFAMgmtFunctions.InitModule())
        ' Each mapped column is aliased by its field name, and the prefix qualifies every column.
        Assert.Equal(", F.UDF1 AS [UDF1], F.UDF2 AS [UDF2], F.UDF3 AS [Area], F.UDF4 AS [Exam Capacity]", sqlFAMgmtFunctions.GetSelectFacilityFieldsSQL("F."))
        ' A single field is looked up by name and qualified with the table name.
        Assert.Equal("tblFAFacilities.UDF3 AS [Area]", sqlFAMgmtFunctions.GetSelectFacilityFieldSQL("Area"))
        Dim fields = sqlFAMgmtFunctions.CloneFacilityFields()
        ' Values are kept as "index|value". Updating a known field returns True; an unknown one
        ' returns False and changes nothing.
        Assert.True(sqlFAMgmtFunctions.UpdateUserDefineFields(fields, "UDF2", "B9"))
        Assert.False(sqlFAMgmtFunctions.UpdateUserDefineFields(fields, "Level", "B9"))
        Assert.Equal("2|B9", fields("UDF2"))
        ' A fresh clone still holds "2|", so the update touched only the first clone.
        Assert.Equal("2|", sqlFAMgmtFunctions.CloneFacilityFields()("UDF2"))
    End Sub
End Class
