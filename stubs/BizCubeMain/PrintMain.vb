' Stand-in for BizCubeMain.PrintMain: the report renderer is not rebuilt; the request gives a plain page naming the report asked for.
Namespace BizCubeMain
    Public Class PrintMain
        ''' <summary>
        ''' URL of a plain text page saying which report (RID) was requested. Callers append "&amp;@Param=value"
        ''' pairs, which then show on that page too.
        ''' </summary>
        Public Shared Function CrytalReport_Request(RID As String) As String
            Return "data:text/plain;charset=utf-8,Report%20renderer%20not%20available.%20Requested%20report%3A%20RID%3D" & Uri.EscapeDataString(If(RID, "")) & "%20"
        End Function
    End Class
End Namespace
