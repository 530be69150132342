' Answers each request by calling sqlFAMgmtFunctions.InitModule, then writing plain text: "OK" on
' success, or "Err:" followed by the error message.
Imports System.Web
Imports System.Web.Services
Public Class InitModule
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim sError As String = ""
        context.Response.ContentType = "text/plain"
        If sqlFAMgmtFunctions.InitModule(sError) Then
            context.Response.Write("OK")
        Else
            context.Response.Write("Err:" & sError)
        End If
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False tells ASP.NET not to reuse a handler instance for another request.
            Return False
        End Get
    End Property

End Class
