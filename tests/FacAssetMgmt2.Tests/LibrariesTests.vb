' Tests of the outside libraries' stand-ins (IGWebAppSecure, FacAssetKeyGen, iContact/BizCubeMain notifications),
' run through the SQL Server stand-in against the seeded logins: 1 admin "Facility Administrator" (groups Facility Admin,
' Everyone), 2 requester "Requester One" (group Everyone).
Imports System.Configuration
Imports System.IO
Imports System.Net.Configuration
Imports System.Reflection

Public Class LibrariesTests
    <Fact>
    Public Sub RecipientCondition_SelectsRowsTargetingTheLoginOrItsGroupsOnly()
        ' The doubled quote stores a group name holding an apostrophe, to test quoting in the
        ' condition. SCOPE_IDENTITY gives its ID.
        Dim g = CInt(Query("INSERT INTO tblSecGroups (SecGroupName) VALUES ('Lab''s Crew'); SELECT SCOPE_IDENTITY() AS ID;").Rows(0)(0))
        ' Login 2 joins the new group, on top of the groups it already has.
        Exec("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (@p0, 2)", g)
        ' Targets naming the login itself, its groups in other letter case, a quoted group, and a
        ' list with one match. Others' groups, others' names, a name prefix and an unbraced name
        ' should not match.
        Dim targets = New Dictionary(Of String, String) From {
            {"/t-recip/own", "{Requester One}"}, {"/t-recip/group", "{everyone}"}, {"/t-recip/quoted", "{Lab's Crew}"},
            {"/t-recip/among", "{Someone}{Everyone}"}, {"/t-recip/other-group", "{Facility Admin}"},
            {"/t-recip/other-person", "{Facility Administrator}"}, {"/t-recip/part", "{Requester On}"}, {"/t-recip/nobrace", "Requester One"}}
        Try
            For Each t In targets
                Exec("INSERT INTO tblAccessLinks (LinkURL, Target) VALUES (@p0, @p1)", t.Key, t.Value)
            Next
            ' Builds a SQL condition on L.Target for login 2.
            Dim cond = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(2, "L.Target")
            Dim got = Query("SELECT LinkURL FROM tblAccessLinks L WHERE LinkURL LIKE '/t-recip/%' AND " & cond).
                Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(s) s).ToArray()
            Assert.Equal({"/t-recip/among", "/t-recip/group", "/t-recip/own", "/t-recip/quoted"}, got)
            ' Login 0 yields "(1=0)", a condition no row meets.
            Assert.Equal("(1=0)", IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(0))
        Finally
            Exec("DELETE FROM tblAccessLinks WHERE LinkURL LIKE '/t-recip/%'")
            Exec("DELETE FROM tblSecGroupPersons WHERE SecGroupID = @p0", g)
            Exec("DELETE FROM tblSecGroups WHERE SecGroupID = @p0", g)
        End Try
    End Sub

    <Fact>
    Public Sub NextAssetCode_IsNewAndWellFormed_MalformedCodesRefused()
        Dim d = #3/5/2026#
        ' The first code is inserted as an asset, so the next call must pass it over.
        Dim first = FacAssetKeyGen.FacAssetKeyGen.GetNextAssetCode(d, "Cam", "PO 123/x")
        Exec("INSERT INTO tblFAAssets (Asset, AssetType, DateIn, RefDoc, Item) VALUES (@p0, 'CAM', @p1, 'PO 123/x', 't-keygen')", first, d)
        Try
            Dim second = FacAssetKeyGen.FacAssetKeyGen.GetNextAssetCode(d, "Cam", "PO 123/x")
            Assert.NotEqual(first, second)
            ' The second code is not yet in use.
            Assert.Empty(Query("SELECT AssetID FROM tblFAAssets WHERE Asset = @p0", second).Rows)
            Assert.True(FacAssetKeyGen.FacAssetKeyGen.CheckAssetCode(second, d, "Cam", "PO 123/x"))
            ' A changed middle segment, a trailing character, a fixed literal code, another type
            ' prefix and an empty string must all fail the check.
            For Each bad In {second.Replace("-2603-", "-2604-"), second & "X", "CAM-2603-0001", second.Replace("CAM-", "LAP-"), ""}
                Assert.False(FacAssetKeyGen.FacAssetKeyGen.CheckAssetCode(bad, d, "Cam", "PO 123/x"), bad)
            Next
        Finally
            Exec("DELETE FROM tblFAAssets WHERE Item = 't-keygen'")
        End Try
    End Sub

    <Fact>
    Public Sub BookingNotification_LandsInPickupFolderWithTokensFilled()
        ' Outside a web host the site root is the test's output folder: the templates are copied there from src.
        Dim root = AppDomain.CurrentDomain.BaseDirectory, src = root
        ' Climbs until a folder holding the booking request template under src/FacAssetMgmt, or
        ' until the path runs out.
        While Not String.IsNullOrEmpty(src) AndAlso Not File.Exists(Path.Combine(src, "src", "FacAssetMgmt", "FacBookingRequestEmail.txt"))
            src = Path.GetDirectoryName(src.TrimEnd("/"c, "\"c))
        End While
        Assert.False(String.IsNullOrEmpty(src), "templates not found above " & root)
        ' The templates are copied, overwriting, into FacAssetMgmt under the output folder.
        Directory.CreateDirectory(Path.Combine(root, "FacAssetMgmt"))
        For Each f In Directory.GetFiles(Path.Combine(src, "src", "FacAssetMgmt"), "*.txt")
            File.Copy(f, Path.Combine(root, "FacAssetMgmt", Path.GetFileName(f)), True)
        Next
        Dim smtp = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
        ' The pickup folder comes from the SMTP settings, and a relative path is taken from the
        ' output folder.
        Dim pickup = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation.Replace("\", "/")
        If Not Path.IsPathRooted(pickup) Then pickup = Path.Combine(root, pickup)

        ' No one is signed in (an HttpContext or ".appPath" set here switches Mono's configuration to the web's), so the
        ' requester is not taken for an admin of facility 1 and the submitter's name ({{DisplayName}}) is empty.
        Dim id = CInt(Query("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, ApprovalStatus, BookingTitle) " &
                          "VALUES (1, '2026-03-05 09:00', '2026-03-05 10:00', 2, 'P', 't-notify'); SELECT SCOPE_IDENTITY() AS ID;").Rows(0)(0))
        Try
            ' Found by reflection whether public or not. GetType with True throws if the type is
            ' missing.
            Dim send = Type.GetType("FacAssetMgmt2.sqlFAMgmtFunctions, FacAssetMgmt2", True).
                GetMethod("_SendBookingNotification", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static)
            ' The first parameter is an enum set to NotifyAdmin. The third starts as "" and is
            ' read back after Invoke as the message output.
            Dim args = New Object() {[Enum].Parse(send.GetParameters()(0).ParameterType, "NotifyAdmin"), id, ""}
            Dim before = If(Directory.Exists(pickup), Directory.GetFiles(pickup, "*.eml"), {})
            send.Invoke(Nothing, args)
            Assert.Equal("", CStr(args(2)))

            ' Exactly one new mail file is written for this booking.
            Dim mails = Directory.GetFiles(pickup, "*.eml").Except(before).ToArray()
            Assert.Single(mails)
            Dim mail = DecodeBody(File.ReadAllText(mails(0)))
            ' The file is deleted once read, so later runs find no leftover.
            File.Delete(mails(0))
            Assert.Contains("admin@example.org", mail)
            Assert.Contains("has submitted a facility booking request for Requester One.", mail)
            Assert.Contains("http://localhost/FacAssetMgmt/Facility/BookingRequestForm.aspx?BKID=" & id & """", mail)
            ' No {{ token is left unfilled in the mail.
            Assert.DoesNotContain("{{", mail)
        Finally
            Exec("DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID = @p0", id)
        End Try
    End Sub

    ''' <summary>The mail file's headers plus its body, base64 or quoted-printable decoded.</summary>
    Private Shared Function DecodeBody(eml As String) As String
        ' Headers end at the first blank line, and a mail with no blank line has an empty body.
        Dim parts = eml.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        Dim body = If(parts.Length > 1, parts(1), "")
        ' The encoding is chosen by searching the whole header block.
        If parts(0).IndexOf("base64", StringComparison.OrdinalIgnoreCase) >= 0 Then
            body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbCrLf, "").Trim()))
        ElseIf parts(0).IndexOf("quoted-printable", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Soft line breaks are removed and each =XX becomes that character, so =3D gives "=".
            ' Only uppercase hex is decoded.
            body = Text.RegularExpressions.Regex.Replace(body.Replace("=" & vbCrLf, ""), "=([0-9A-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
        End If
        ' The headers are returned with the body so that assertions can check the recipient
        ' address.
        Return parts(0) & vbCrLf & body
    End Function
End Class
