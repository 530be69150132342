' Stand-ins' database helper, compiled into the IGWebAppSecure, iContact and FacAssetKeyGen stand-ins
' (not part of any original API): parameterised queries over the connection string "FacAssetMgmt".
Imports System.Configuration
Imports System.Data.SqlClient

Friend Module Db
    Friend Function ConnStr() As String
        Return ConfigurationManager.ConnectionStrings("FacAssetMgmt").ConnectionString
    End Function

    ''' <summary>Runs a parameterised query; args are name/value pairs ("@p", value, ...).</summary>
    Friend Function Query(sql As String, ParamArray args() As Object) As DataTable
        Dim dt As New DataTable
        Using conn As New SqlConnection(ConnStr()), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To args.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(args(i)), If(args(i + 1), DBNull.Value))
            Next
            conn.Open()
            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
        End Using
        Return dt
    End Function

    Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim dt = Query(sql, args)
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
        Return dt.Rows(0)(0)
    End Function
End Module
