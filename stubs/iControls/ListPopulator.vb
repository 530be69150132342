' Stand-in for iControls' shared list filling: fills a ListControl from SQL Server (SQLString, else tblFALookup by LookupCat).
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace iControls

    ''' <summary>
    ''' Fills the items of a list control from the database. With SQLString, each row gives one item:
    ''' a column named Description is the text and the other column the value; without such a column
    ''' the first column is the value and the second (or the first, if alone) the text. DataTextField
    ''' and DataValueField, when set, name the columns instead. Without SQLString the items are the
    ''' tblFALookup entries of LookupCat. The blank item comes first when asked for.
    ''' </summary>
    Friend Module ListPopulator

        Friend Sub Fill(list As ListControl, connectionString As String, sqlString As String, lookupCat As String,
                        addBlank As Boolean, blankText As String, blankValue As String)
            Dim sql As String = sqlString
            If String.IsNullOrEmpty(sql) Then
                sql = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = @LookupCat ORDER BY DefaultID, Description"
            End If
            Dim cs As String = connectionString
            If String.IsNullOrEmpty(cs) Then cs = ConfigurationManager.ConnectionStrings("FacAssetMgmt").ConnectionString

            Dim table As New DataTable()
            Using cn As New SqlConnection(cs), da As New SqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@LookupCat", If(lookupCat, ""))
                da.Fill(table)
            End Using

            Dim valueCol As Integer = 0, textCol As Integer = Math.Min(1, table.Columns.Count - 1)
            Dim descCol As Integer = table.Columns.IndexOf("Description")
            If descCol >= 0 AndAlso table.Columns.Count > 1 Then
                textCol = descCol
                valueCol = If(descCol = 0, 1, 0)
            End If
            If Not String.IsNullOrEmpty(list.DataTextField) AndAlso table.Columns.Contains(list.DataTextField) Then textCol = table.Columns.IndexOf(list.DataTextField)
            If Not String.IsNullOrEmpty(list.DataValueField) AndAlso table.Columns.Contains(list.DataValueField) Then valueCol = table.Columns.IndexOf(list.DataValueField)

            list.Items.Clear()
            If addBlank Then list.Items.Add(New ListItem(If(blankText, ""), If(blankValue, "")))
            For Each row As DataRow In table.Rows
                list.Items.Add(New ListItem(Convert.ToString(row(textCol)), Convert.ToString(row(valueCol))))
            Next
        End Sub

    End Module

End Namespace
