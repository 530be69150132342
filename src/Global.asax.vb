' Application start: loads the module settings that the pages read (InitModule: log folder,
' AppSettings lookups and the user-defined field mappings) once, as Init.ashx does on demand.
Public Class [Global]
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim sError As String = ""
        sqlFAMgmtFunctions.InitModule(sError)
    End Sub
End Class
