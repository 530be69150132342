' Stand-in for iContact.iContact: the contact module (person roles, queued contacts and their delivery by e-mail).
Imports System.Configuration
Imports System.IO
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web

Namespace iContact
    ''' <summary>What GetDefaultEmailSettings returns.</summary>
    Public Class EmailSettings
        Public Property DefaultFromAddress As String
    End Class

    ''' <summary>
    ''' Tables: tblSecLogins (LoginID, DispName, Email), tblCtcPersons (PersonID, LoginID, DisplayName), tblCtcRoles (RoleID, PersonID, RoleName, Organisation,
    ''' Title, Dept, Designation, Mobile, Email1; a personal role has no Organisation), tblCtcContacts (one message:
    ''' ContactID, LoginID, ContactDate, FromAddress, Subject, Message, ContactType, Direction, RecipientCount, Status,
    ''' ContactedVia, Profile) and tblCtcContactInfo (one recipient role of a contact: ContactInfoID, ContactID, RoleID,
    ''' ContactDate, Status, ContactedVia, Remarks). Status: P pending, S sent, F failed.
    ''' </summary>
    Public Module iContact
        ''' <summary>"http://" or "https://" of the current request.</summary>
        Public ReadOnly Property AppProtocol As String
            Get
                Dim ctx = HttpContext.Current
                Return If(ctx Is Nothing, "http", ctx.Request.Url.Scheme) & "://"
            End Get
        End Property

        ''' <summary>Host (and port) the current request came to.</summary>
        Public ReadOnly Property AppIP As String
            Get
                Dim ctx = HttpContext.Current
                Return If(ctx Is Nothing, "localhost", ctx.Request.Url.Authority)
            End Get
        End Property

        ''' <summary>The application's virtual path without a trailing slash ("" at the site root).</summary>
        Public ReadOnly Property AppName As String
            Get
                Return IGWebAppSecure.Main.GetReqAppPath()
            End Get
        End Property

        Public ReadOnly Property GetDefaultEmailSettings As EmailSettings
            Get
                Dim smtp = TryCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
                Dim from = If(smtp Is Nothing, Nothing, smtp.From)
                Return New EmailSettings With {.DefaultFromAddress = If(String.IsNullOrEmpty(from), "noreply@localhost", from)}
            End Get
        End Property

        ''' <summary>Adds one to Counter; True once it has passed Max (Msg then says so).</summary>
        Public Function IsInfiniteLoop(ByRef Counter As Integer, Optional ByRef Msg As String = "", Optional Max As Integer = 100) As Boolean
            Counter += 1
            If Counter <= Max Then Return False
            Msg &= "Stopped after " & Max & " attempts."
            Return True
        End Function

        ''' <summary>The login's personal role (a role with no Organisation); 0 when none (created when CreateIfMissing).</summary>
        Public Function GetRoleID(LoginID As Integer, Optional CreateIfMissing As Boolean = False) As Integer
            If LoginID <= 0 Then Return 0
            Dim v = Scalar("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.LoginID = @l AND (R.Organisation IS NULL OR R.Organisation = '') ORDER BY R.RoleID", "@l", LoginID)
            If v IsNot Nothing Then Return CInt(v)
            If CreateIfMissing Then Return EnsurePersonRole(LoginID, "Default", "")
            Return 0
        End Function

        Public Function GetCurrentRoleID() As Integer
            Return GetRoleID(IGWebAppSecure.Main.GetCurrentLoginID())
        End Function

        ''' <summary>Makes sure the current login has a person row and a role for Organisation ("" = personal); returns the RoleID.</summary>
        Public Function EnsureCurrentPersonRoleContact(Optional RoleName As String = "Default", Optional Organisation As String = "") As Integer
            Return EnsurePersonRole(IGWebAppSecure.Main.GetCurrentLoginID(), RoleName, Organisation)
        End Function

        Private Function EnsurePersonRole(LoginID As Integer, RoleName As String, Organisation As String) As Integer
            If LoginID <= 0 Then Return 0
            Organisation = If(Organisation, "").Trim()
            Dim pid = Scalar("SELECT PersonID FROM tblCtcPersons WHERE LoginID = @l ORDER BY PersonID", "@l", LoginID)
            If pid Is Nothing Then
                pid = Scalar("INSERT INTO tblCtcPersons (LoginID, DisplayName) VALUES (@l, @n); SELECT SCOPE_IDENTITY() AS PersonID;",
                             "@l", LoginID, "@n", IGWebAppSecure.Main.GetDisplayName(LoginID))
            End If
            Dim rid = Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p AND (Organisation = @o OR (@o = '' AND Organisation IS NULL)) ORDER BY RoleID",
                             "@p", CInt(pid), "@o", Organisation)
            If rid Is Nothing Then
                ' A new role starts with the login's own e-mail address.
                rid = Scalar("INSERT INTO tblCtcRoles (PersonID, RoleName, Organisation, Email1) VALUES (@p, @n, @o, @e); SELECT SCOPE_IDENTITY() AS RoleID;",
                             "@p", CInt(pid), "@n", If(RoleName, "Default"), "@o", If(Organisation = "", Nothing, Organisation),
                             "@e", Scalar("SELECT Email FROM tblSecLogins WHERE LoginID = @l", "@l", LoginID))
            End If
            Return CInt(rid)
        End Function

        ''' <summary>Reads a role's details into the ByRef outputs; strError gets a line when the role is unknown.</summary>
        Public Sub GetRoleDetails2(RoleID As Integer,
            Optional ByRef p2 As Object = Nothing,
            Optional ByRef p3 As Object = Nothing,
            Optional ByRef p4 As Object = Nothing,
            Optional ByRef p5 As Object = Nothing,
            Optional ByRef p6 As Object = Nothing,
            Optional ByRef p7 As Object = Nothing,
            Optional ByRef p8 As Object = Nothing,
            Optional ByRef p9 As Object = Nothing,
            Optional ByRef p10 As Object = Nothing,
            Optional ByRef p11 As Object = Nothing,
            Optional ByRef p12 As Object = Nothing,
            Optional ByRef p13 As Object = Nothing,
            Optional ByRef p14 As Object = Nothing,
            Optional ByRef p15 As Object = Nothing,
            Optional ByRef p16 As Object = Nothing,
            Optional ByRef p17 As Object = Nothing,
            Optional ByRef p18 As Object = Nothing,
            Optional ByRef p19 As Object = Nothing,
            Optional ByRef p20 As Object = Nothing,
            Optional ByRef p21 As Object = Nothing,
            Optional ByRef p22 As Object = Nothing,
            Optional ByRef p23 As Object = Nothing,
            Optional ByRef p24 As Object = Nothing,
            Optional ByRef p25 As Object = Nothing,
            Optional ByRef Title As String = Nothing,
            Optional ByRef Dept As String = Nothing,
            Optional ByRef p28 As Object = Nothing,
            Optional ByRef TelMobile As String = Nothing,
            Optional ByRef EmailAddr As String = Nothing,
            Optional ByRef Desig As String = Nothing,
            Optional ByRef p32 As Object = Nothing,
            Optional ByRef p33 As Object = Nothing,
            Optional ByRef p34 As Object = Nothing,
            Optional ByRef p35 As Object = Nothing,
            Optional ByRef p36 As Object = Nothing,
            Optional ByRef p37 As Object = Nothing,
            Optional ByRef p38 As Object = Nothing,
            Optional ByRef strError As String = Nothing)
            Dim dt = Query("SELECT Title, Dept, Mobile, Email1, Designation FROM tblCtcRoles WHERE RoleID = @r", "@r", RoleID)
            If dt.Rows.Count = 0 Then
                strError &= "Contact role " & RoleID & " not found.<br>"
                Exit Sub
            End If
            Dim r = dt.Rows(0)
            Dim s = Function(c As String) If(IsDBNull(r(c)), "", CStr(r(c)))
            Title = s("Title") : Dept = s("Dept") : TelMobile = s("Mobile") : EmailAddr = s("Email1") : Desig = s("Designation")
        End Sub

        ''' <summary>Updates a role's mobile number and e-mail address (Nothing leaves a value as it is).</summary>
        Public Sub UpdateRoleContact3(RoleID As Integer,
            Optional p2 As Object = Nothing,
            Optional p3 As Object = Nothing,
            Optional p4 As Object = Nothing,
            Optional p5 As Object = Nothing,
            Optional p6 As Object = Nothing,
            Optional p7 As Object = Nothing,
            Optional p8 As Object = Nothing,
            Optional p9 As Object = Nothing,
            Optional p10 As Object = Nothing,
            Optional p11 As Object = Nothing,
            Optional p12 As Object = Nothing,
            Optional p13 As Object = Nothing,
            Optional p14 As Object = Nothing,
            Optional p15 As Object = Nothing,
            Optional p16 As Object = Nothing,
            Optional Contact As String = Nothing,
            Optional Email As String = Nothing)
            If Contact IsNot Nothing Then Query("UPDATE tblCtcRoles SET Mobile = @v WHERE RoleID = @r", "@v", Contact, "@r", RoleID)
            If Email IsNot Nothing Then Query("UPDATE tblCtcRoles SET Email1 = @v WHERE RoleID = @r", "@v", Email, "@r", RoleID)
        End Sub

        ''' <summary>Creates a contact (one message) with no recipients yet; returns its ContactID.</summary>
        Public Function CreateContact2(LoginID As Object,
            Optional p2 As Object = Nothing,
            Optional p3 As Object = Nothing,
            Optional p4 As Object = Nothing,
            Optional ContactDate As Object = Nothing,
            Optional FromAddress As String = Nothing,
            Optional Subject As String = Nothing,
            Optional Message As String = Nothing,
            Optional ContactType As String = "Email",
            Optional p10 As Object = Nothing,
            Optional p11 As Object = Nothing,
            Optional Direction As String = "O",
            Optional p13 As Object = Nothing,
            Optional RecipientCount As Integer = 0,
            Optional p15 As Object = Nothing,
            Optional p16 As Object = Nothing,
            Optional p17 As Object = Nothing,
            Optional p18 As Object = Nothing,
            Optional p19 As Object = Nothing,
            Optional Status As String = "P",
            Optional Profile As String = "Default") As Integer
            Return InsertContact(LoginID, ContactDate, FromAddress, Subject, Message, ContactType, Direction, RecipientCount, Status, Profile)
        End Function

        ''' <summary>
        ''' Creates a contact for the recipient role(s) in RoleIDs (comma separated) and, when SendNow, delivers it at once.
        ''' Returns the ContactID, or 0 (with a line in strError) when no recipient role exists.
        ''' </summary>
        Public Function CreateSingleContact2(LoginID As Object,
            Optional p2 As Object = Nothing,
            Optional p3 As Object = Nothing,
            Optional p4 As Object = Nothing,
            Optional ContactDate As Object = Nothing,
            Optional FromAddress As String = Nothing,
            Optional Subject As String = Nothing,
            Optional Message As String = Nothing,
            Optional ContactType As String = "Email",
            Optional p10 As Object = Nothing,
            Optional p11 As Object = Nothing,
            Optional Direction As String = "O",
            Optional p13 As Object = Nothing,
            Optional RoleIDs As String = Nothing,
            Optional p15 As Object = Nothing,
            Optional Status As String = "P",
            Optional p17 As Object = Nothing,
            Optional SendNow As Boolean = False,
            Optional p19 As Object = Nothing,
            Optional p20 As Object = Nothing,
            Optional p21 As Object = Nothing,
            Optional p22 As Object = Nothing,
            Optional p23 As Object = Nothing,
            Optional p24 As Object = Nothing,
            Optional Profile As String = "Default",
            Optional ByRef strError As String = Nothing) As Integer
            Dim roles As New List(Of Integer)
            For Each part In Split(If(RoleIDs, ""), ",")
                Dim id As Integer
                If Integer.TryParse(part.Trim(), id) AndAlso id > 0 AndAlso Scalar("SELECT RoleID FROM tblCtcRoles WHERE RoleID = @r", "@r", id) IsNot Nothing Then roles.Add(id)
            Next
            If roles.Count = 0 Then
                strError &= "No valid recipient for """ & Subject & """. No notification sent.<br>"
                Return 0
            End If
            Dim cid = InsertContact(LoginID, ContactDate, FromAddress, Subject, Message, ContactType, Direction, roles.Count, Status, Profile)
            For Each r In roles
                Query("INSERT INTO tblCtcContactInfo (ContactID, RoleID, ContactDate, Status, ContactedVia, Remarks) VALUES (@c, @r, NULL, 'P', NULL, NULL)", "@c", cid, "@r", r)
            Next
            If SendNow Then UpdateContactViaCID2(cid, ContactType, strError)
            Return cid
        End Function

        Private Function InsertContact(LoginID As Object, ContactDate As Object, FromAddress As String, Subject As String, Message As String,
                                       ContactType As String, Direction As String, RecipientCount As Integer, Status As String, Profile As String) As Integer
            Dim d As Date
            If TypeOf ContactDate Is Date Then
                d = CDate(ContactDate)
            ElseIf ContactDate Is Nothing OrElse Not Date.TryParse(CStr(ContactDate), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) Then
                d = Now
            End If
            Dim login As Integer
            Integer.TryParse(CStr(If(LoginID, "0")), login)
            Return CInt(Scalar("INSERT INTO tblCtcContacts (LoginID, ContactDate, FromAddress, Subject, Message, ContactType, Direction, RecipientCount, Status, Profile) " &
                               "VALUES (@l, @d, @f, @s, @m, @t, @dir, @n, @st, @p); SELECT SCOPE_IDENTITY() AS ContactID;",
                               "@l", login, "@d", d, "@f", If(FromAddress, GetDefaultEmailSettings.DefaultFromAddress), "@s", If(Subject, ""), "@m", If(Message, ""),
                               "@t", If(ContactType, "Email"), "@dir", If(Direction, "O"), "@n", RecipientCount, "@st", If(Status, "P"), "@p", If(Profile, "Default")))
        End Function

        ''' <summary>Delivers one recipient row of a contact through Via ("Email") and records the outcome on the row.</summary>
        Public Sub UpdateContactViaCIID2(ContactInfoID As Integer, Via As String, Optional ByRef strError As String = Nothing)
            Dim dt = Query("SELECT C.FromAddress, C.Subject, C.Message, R.Email1 FROM tblCtcContactInfo CI INNER JOIN tblCtcContacts C ON C.ContactID = CI.ContactID " &
                           "INNER JOIN tblCtcRoles R ON R.RoleID = CI.RoleID WHERE CI.ContactInfoID = @i", "@i", ContactInfoID)
            If dt.Rows.Count = 0 Then
                strError &= "Contact record " & ContactInfoID & " not found.<br>"
                Exit Sub
            End If
            Dim r = dt.Rows(0)
            Dim status = "S", remarks As String = Nothing
            Dim addr = If(IsDBNull(r("Email1")), "", CStr(r("Email1")).Trim())
            If Not String.Equals(Via, "Email", StringComparison.OrdinalIgnoreCase) Then
                status = "F" : remarks = "Channel " & Via & " is not available."
            ElseIf addr = "" Then
                status = "F" : remarks = "The recipient has no e-mail address."
            Else
                Try
                    SendMail(CStr(r("FromAddress")), addr, CStr(r("Subject")), CStr(r("Message")))
                Catch ex As Exception
                    status = "F" : remarks = ex.Message
                End Try
            End If
            If status = "F" Then strError &= remarks & "<br>"
            Query("UPDATE tblCtcContactInfo SET ContactDate = @d, Status = @s, ContactedVia = @v, Remarks = @r WHERE ContactInfoID = @i",
                  "@d", Now, "@s", status, "@v", Via, "@r", remarks, "@i", ContactInfoID)
        End Sub

        ''' <summary>Delivers the contact's recipient rows still pending, then records the channel and overall status on the contact.</summary>
        Public Sub UpdateContactViaCID2(ContactID As Integer, Via As String, Optional ByRef strError As String = Nothing)
            For Each r As DataRow In Query("SELECT ContactInfoID FROM tblCtcContactInfo WHERE ContactID = @c AND Status = 'P'", "@c", ContactID).Rows
                UpdateContactViaCIID2(CInt(r(0)), Via, strError)
            Next
            Dim failed = CInt(Scalar("SELECT COUNT(*) FROM tblCtcContactInfo WHERE ContactID = @c AND Status <> 'S'", "@c", ContactID))
            Query("UPDATE tblCtcContacts SET ContactedVia = @v, Status = @s WHERE ContactID = @c", "@v", Via, "@s", If(failed = 0, "S", "F"), "@c", ContactID)
        End Sub

        ''' <summary>
        ''' Sends through SmtpClient as web.config's mailSettings say. The pickup-folder settings are applied here (Mono's
        ''' SmtpClient does not take them from the configuration); a relative pickup folder is taken from the site root.
        ''' </summary>
        Private Sub SendMail(from As String, toAddr As String, subject As String, body As String)
            Using msg As New MailMessage(from, toAddr, subject, body), client As New SmtpClient()
                msg.IsBodyHtml = Regex.IsMatch(body, "<[a-zA-Z/][^>]*>")
                msg.BodyEncoding = Text.Encoding.UTF8
                msg.SubjectEncoding = Text.Encoding.UTF8
                Dim smtp = TryCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
                If smtp IsNot Nothing AndAlso smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                    Dim dir = If(smtp.SpecifiedPickupDirectory.PickupDirectoryLocation, "").Replace("\", "/")
                    If Not Path.IsPathRooted(dir) Then
                        ' The site root; outside a request HttpRuntime is not touched (under Mono that switches the configuration).
                        Dim root = If(HttpContext.Current Is Nothing, Nothing, HttpRuntime.AppDomainAppPath)
                        If String.IsNullOrEmpty(root) Then root = AppDomain.CurrentDomain.BaseDirectory
                        dir = Path.GetFullPath(Path.Combine(root, dir))
                    End If
                    Directory.CreateDirectory(dir)
                    client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                    client.PickupDirectoryLocation = dir
                End If
                client.Send(msg)
            End Using
        End Sub
    End Module
End Namespace
