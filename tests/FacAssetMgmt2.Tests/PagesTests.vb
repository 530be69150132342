Imports System.IO
Imports System.Net

' Every page and handler of the site opens without a server error, signed in as the admin.
Public Class PagesTests
    Public Shared Function Pages() As IEnumerable(Of Object())
        Dim site = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "src"))
        Return Directory.GetFiles(Path.Combine(site, "FacAssetMgmt"), "*.as?x", SearchOption.AllDirectories) _
            .Select(Function(f) New Object() {f.Substring(site.Length).Replace("\", "/")}).OrderBy(Function(o) CStr(o(0)))
    End Function

    <Theory, MemberData(NameOf(Pages))>
    Public Sub PageOpens(page As String)
        Dim web As New WebSession("admin")
        web.Get("/FacAssetMgmt/Main.aspx")
        Dim html = web.Get(page)
        Assert.DoesNotContain("Server Error", html)
        Assert.DoesNotContain("Exception", html)
    End Sub
End Class
