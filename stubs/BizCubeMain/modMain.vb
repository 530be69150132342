' Stand-in for BizCubeMain.modMain: template files with tokens.
Imports System.IO
Imports System.Web

Namespace BizCubeMain
    Public Module modMain
        ''' <summary>
        ''' The text of the file at RelPath (relative to the site root, "\" or "/" separated) with each Tokens(i)
        ''' replaced by Values(i). Throws FileNotFoundException when the file is missing.
        ''' </summary>
        Public Function GetFileTextAndProcessTokens(RelPath As String, Tokens() As String, Values() As String) As String
            Dim text = File.ReadAllText(Path.Combine(SiteRoot(), If(RelPath, "").Replace("\", "/").TrimStart("/"c)))
            If Tokens IsNot Nothing Then
                For i As Integer = 0 To Tokens.Length - 1
                    If String.IsNullOrEmpty(Tokens(i)) Then Continue For
                    Dim v = If(Values IsNot Nothing AndAlso i < Values.Length, Values(i), Nothing)
                    text = text.Replace(Tokens(i), If(v, ""))
                Next
            End If
            Return text
        End Function

        ''' <summary>
        ''' The site's root folder: the hosted application's path during a request, else the AppDomain's base folder.
        ''' (Outside a request HttpRuntime is not touched: under Mono that switches the configuration to the web's.)
        ''' </summary>
        Friend Function SiteRoot() As String
            Dim root = If(HttpContext.Current Is Nothing, Nothing, HttpRuntime.AppDomainAppPath)
            If String.IsNullOrEmpty(root) Then root = AppDomain.CurrentDomain.BaseDirectory
            Return root
        End Function
    End Module
End Namespace
