' Stand-in for IGWebAppSecure's sign-in: an IHttpModule that signs in the login named by ?login=, the IGWAS_Login cookie or appSetting IGWAS_DefaultLogin.
Imports System.Configuration
Imports System.Web

Namespace IGWebAppSecure
    Public Class SignInModule
        Implements IHttpModule

        Public Const CookieName As String = "IGWAS_Login"

        Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PostAcquireRequestState, AddressOf SignIn
        End Sub

        Private Sub SignIn(sender As Object, e As EventArgs)
            Dim ctx = CType(sender, HttpApplication).Context
            If ctx.Session Is Nothing Then Exit Sub
            Dim name As String = ctx.Request.QueryString("login")
            If Not String.IsNullOrEmpty(name) Then
                ctx.Response.Cookies.Add(New HttpCookie(CookieName, name) With {.Path = "/"})
            ElseIf ctx.Request.Cookies(CookieName) IsNot Nothing AndAlso ctx.Request.Cookies(CookieName).Value <> "" Then
                name = ctx.Request.Cookies(CookieName).Value
            Else
                name = ConfigurationManager.AppSettings("IGWAS_DefaultLogin")
            End If
            Dim id As Integer = 0
            If Not String.IsNullOrEmpty(name) Then
                Dim v = Scalar("SELECT LoginID FROM tblSecLogins WHERE LoginName = @n", "@n", name)
                If v IsNot Nothing Then id = CInt(v)
            End If
            ctx.Session("LoginID") = id
            ctx.Session("RecipientString") = GenerateRecipientQueryStringForLoginID(id, "Target")
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class
End Namespace
