' Test helper: the site's database ("FacAssetMgmt" of App.config) through the SQL Server stand-in; args are bound as @p0, @p1, ...
Imports System.Configuration
Imports System.Data.SqlClient

Friend Module TestDb
    Friend ReadOnly Property ConnStr As String
        Get
            Return ConfigurationManager.ConnectionStrings("FacAssetMgmt").ConnectionString
        End Get
    End Property

    Private Function Command(cn As SqlConnection, sql As String, args() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To args.Length - 1 : cmd.Parameters.AddWithValue("@p" & i, args(i)) : Next
        Return cmd
    End Function

    ''' <summary>The first result set of sql.</summary>
    Friend Function Query(sql As String, ParamArray args() As Object) As DataTable
        Dim dt As New DataTable()
        Using cn As New SqlConnection(ConnStr), cmd = Command(cn, sql, args), da As New SqlDataAdapter(cmd)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>The first value of sql's first result set.</summary>
    Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
        Using cn As New SqlConnection(ConnStr), cmd = Command(cn, sql, args)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs sql; the count of rows it changed.</summary>
    Friend Function Exec(sql As String, ParamArray args() As Object) As Integer
        Using cn As New SqlConnection(ConnStr), cmd = Command(cn, sql, args)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Module
