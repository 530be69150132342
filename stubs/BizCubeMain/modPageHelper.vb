' Stand-in for BizCubeMain.modPageHelper: page helpers (JavaScript string literals).
Imports System.Text

Namespace BizCubeMain
    Public Module modPageHelper
        ''' <summary>s as a double-quoted JavaScript string literal (quotes, backslashes, control characters and &lt; &gt; &amp; escaped).</summary>
        Public Function EncodeJsString(s As String) As String
            Dim sb As New StringBuilder("""")
            For Each c As Char In If(s, "")
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case "'"c : sb.Append("\'")
                    Case ChrW(10) : sb.Append("\n")
                    Case ChrW(13) : sb.Append("\r")
                    Case ChrW(9) : sb.Append("\t")
                    Case "<"c, ">"c, "&"c : sb.Append("\u" & AscW(c).ToString("x4"))
                    Case Else
                        If AscW(c) < 32 OrElse AscW(c) > 126 Then
                            sb.Append("\u" & AscW(c).ToString("x4"))
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.Append("""").ToString()
        End Function
    End Module
End Namespace
