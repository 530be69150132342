' Test helper: a browser-like session against the running site (cookies, GET, WebForms postback).
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Cookies persist across requests, and each response overwrites Html and Url. PostBack builds its
''' form from Html and resolves the action against Url, so a Get must come first.
''' </summary>
Public Class WebSession
    Public ReadOnly Cookies As New CookieContainer()
    Public Html As String = ""
    Public Url As String = ""

    Public Shared ReadOnly Property Base As String
        Get
            ' The WEB_PORT environment variable overrides the port. Without it, port 8088 is used.
            Return "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "8088")
        End Get
    End Property

    Public Sub New(Optional login As String = "admin")
        Cookies.Add(New Cookie("IGWAS_Login", login, "/", "127.0.0.1"))
    End Sub

    Public Function [Get](path As String) As String
        ' Absolute URLs are used as given, and other paths are appended to Base. A Nothing body
        ' makes Send issue a GET.
        Return Send(If(path.StartsWith("http"), path, Base & path), Nothing)
    End Function

    ''' <summary>Posts the current page's form back, as a browser does, with the given fields changed.</summary>
    Public Function PostBack(Optional eventTarget As String = "", Optional eventArgument As String = "",
                             Optional fields As IDictionary(Of String, String) = Nothing,
                             Optional button As String = Nothing) As String
        ' Starts from what a browser would post from the last page, including hidden inputs such
        ' as the WebForms state fields.
        Dim form = FormFields(Html)
        ' WebForms reads these two fields to find the control and argument behind a script-raised
        ' postback. They stay empty for a plain button click.
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = eventArgument
        If fields IsNot Nothing Then
            For Each kv In fields
                form(kv.Key) = kv.Value
            Next
        End If
        ' FormFields drops submit buttons, so the clicked one is added here. Its presence in the
        ' post is what marks it as clicked.
        If button IsNot Nothing Then form(button) = "x"
        ' Nothing values post as empty. Keys and values are escaped with EscapeDataString, which
        ' writes a space as %20.
        Dim body = String.Join("&", form.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        ' The first form's action is HTML-decoded (for example &amp;) and resolved against the
        ' current Url. An empty action therefore posts back to the current page.
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
        Return Send(New Uri(New Uri(Url), WebUtility.HtmlDecode(action)).ToString(), body)
    End Function

    Private Function Send(target As String, body As String) As String
        Dim req = CType(WebRequest.Create(target), HttpWebRequest)
        req.CookieContainer = Cookies
        ' Redirects are followed, so Url ends up as the final page's address.
        req.AllowAutoRedirect = True
        req.Timeout = 120000
        If Url <> "" Then req.Referer = Url
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New IO.StreamReader(resp.GetResponseStream())
            Url = resp.ResponseUri.ToString()
            Html = reader.ReadToEnd()
        End Using
        resp.Close()
        Return Html
    End Function

    ''' <summary>Fields to post, given as name, value, name, value, ...</summary>
    Public Shared Function Fields(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String)
        ' The arguments are read in pairs, and a trailing unpaired name is ignored. For example,
        ' Fields("a", "1", "b") gives only a=1.
        For i = 0 To kv.Length - 2 Step 2 : r(kv(i)) = kv(i + 1) : Next
        Return r
    End Function

    ''' <summary>The inner HTML of the span (a Label) with the given id.</summary>
    Public Shared Function Label(page As String, id As String) As String
        ' The span must be written exactly as <span id="...">, with no other attributes. The id is
        ' inserted into the pattern unescaped. A missing span gives "".
        Return Regex.Match(page, "<span id=""" & id & """>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The fields a browser would post from the page's form: inputs, checked boxes, selected options, text areas.</summary>
    Public Shared Function FormFields(page As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag = m.Value
            Dim name = Attr(tag, "name"), type = Attr(tag, "type").ToLower()
            ' Unnamed inputs and button-like inputs are skipped, since a browser posts only the
            ' clicked button.
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            ' Unchecked boxes and radios are not posted, so among radios sharing a name only the
            ' checked one is sent.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(tag, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' A checked box with no value attribute posts "on", as browsers do.
            form(name) = If(type = "checkbox" AndAlso Attr(tag, "value") = "", "on", Attr(tag, "value"))
        Next
        For Each m As Match In Regex.Matches(page, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Value, "name")
            Dim opts = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)().ToList()
            Dim chosen = opts.FirstOrDefault(Function(o) Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase))
            ' With no selected option, the first one is used. A select with no options is not
            ' posted.
            If chosen Is Nothing AndAlso opts.Count > 0 Then chosen = opts(0)
            If name <> "" AndAlso chosen IsNot Nothing Then form(name) = Attr(chosen.Value, "value")
        Next
        For Each m As Match In Regex.Matches(page, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Value, "name")
            ' A browser drops the line break that follows the opening tag.
            If name <> "" Then form(name) = WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "^\r?\n", ""))
        Next
        Return form
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Only double-quoted values are read. Anything else gives "".
        Dim m = Regex.Match(tag, "\b" & name & "\s*=\s*""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ''' <summary>The UniqueID (name attribute) of the control whose id ends with the given ID.</summary>
    Public Function FieldName(id As String) As String
        ' WebForms UniqueIDs join naming containers with "$", so for id "txtName" this finds a
        ' name such as "ctl00$Main$txtName" or the bare id. If nothing is found, the id itself is
        ' returned.
        Dim m = Regex.Match(Html, "name=""([^""]*\$" & id & "|" & id & ")""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, id)
    End Function
End Class
