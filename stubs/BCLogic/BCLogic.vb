' Stand-in for BCLogic: the JSON reply helpers of the AJAX handlers (ResultCodes, SendJSON, SendJSON_Dynamic, JSONRetTbl).
Imports System.Web
Imports Newtonsoft.Json

Namespace BCLogic
    Public Enum ResultCodes
        Success = 0
        NoRecords = 1
        SavingError = 2
        NoAccess_NoLogin = 3
    End Enum

    ''' <summary>A DataTable as JSON: Columns (names) and Rows (one object per row, keyed by column name).</summary>
    Public Class JSONRetTbl
        Public Property Columns As New List(Of String)
        Public Property Rows As New List(Of Dictionary(Of String, Object))

        Public Sub New(dt As DataTable)
            If dt Is Nothing Then Exit Sub
            For Each c As DataColumn In dt.Columns
                Columns.Add(c.ColumnName)
            Next
            For Each r As DataRow In dt.Rows
                Dim d As New Dictionary(Of String, Object)
                For Each c As DataColumn In dt.Columns
                    d(c.ColumnName) = If(IsDBNull(r(c)), Nothing, r(c))
                Next
                Rows.Add(d)
            Next
        End Sub
    End Class

    Public Module JsonReply
        ''' <summary>
        ''' Replaces the current response with {"Code": n, "Result": "Success"|..., "Msg": Msg, "Data": Data} as application/json.
        ''' </summary>
        Public Sub SendJSON(Code As ResultCodes, Msg As String, Optional Data As Object = Nothing)
            Dim reply As New Dictionary(Of String, Object) From {
                {"Code", CInt(Code)}, {"Result", Code.ToString()}, {"Msg", If(Msg, "")}, {"Data", Data}}
            Dim resp = HttpContext.Current.Response
            resp.Clear()
            resp.ContentType = "application/json"
            resp.ContentEncoding = Text.Encoding.UTF8
            resp.Write(JsonConvert.SerializeObject(reply, New JsonSerializerSettings With {.DateFormatString = "yyyy-MM-dd'T'HH:mm:ss"}))
        End Sub

        ''' <summary>As SendJSON, Data being a dynamic object (ExpandoObject) whose members become the Data object's fields.</summary>
        Public Sub SendJSON_Dynamic(Code As ResultCodes, Msg As String, Data As Object)
            SendJSON(Code, Msg, Data)
        End Sub
    End Module
End Namespace
