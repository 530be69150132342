' modData: SQL literals, null-safe conversions, SQL execution, list selection and file downloads.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Public Module modData

    ''' <summary>
    ''' The "FacAssetMgmt" connection string of web.config.
    ''' </summary>
    Public ReadOnly Property ConnStr() As String
        Get
            Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("FacAssetMgmt")
            If cs Is Nothing Then Return ""
            Return cs.ConnectionString
        End Get
    End Property

    Public Enum DBType
        DBStringN
        DBString
        DBDate
        DBDateTime
        DBShortDateTime
        DBNumeric
        DBFunction
    End Enum

    ''' <summary>
    ''' Turns a value into a T-SQL literal. Nothing and DBNull give NULL. Strings have their quotes
    ''' doubled (DBStringN as N'...'). Dates are ISO text in the invariant culture, and an empty or
    ''' unreadable date or Date.MinValue gives NULL. Numbers use the invariant culture; an empty or
    ''' non-numeric value gives NULL, and True/False give 1/0. DBFunction passes the text unchanged.
    ''' </summary>
    Public Function SQLQuotes(ByVal Value As Object, ByVal Type As DBType) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"

        Select Case Type
            Case DBType.DBStringN
                Return "N'" & Replace(CStr(Value), "'", "''") & "'"

            Case DBType.DBString
                Return "'" & Replace(CStr(Value), "'", "''") & "'"

            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                Dim d As Date
                If Not TryGetDate(Value, d) OrElse d = Date.MinValue Then Return "NULL"
                Dim fmt As String = "yyyy-MM-dd HH:mm:ss"
                If Type = DBType.DBDate Then fmt = "yyyy-MM-dd"
                If Type = DBType.DBShortDateTime Then fmt = "yyyy-MM-dd HH:mm"
                Return "'" & d.ToString(fmt, CultureInfo.InvariantCulture) & "'"

            Case DBType.DBNumeric
                If TypeOf Value Is Boolean Then Return IIf(CBool(Value), "1", "0")
                If Value.GetType().IsEnum Then Return Convert.ToInt64(Value).ToString(CultureInfo.InvariantCulture)
                If TypeOf Value Is String Then
                    Dim s As String = Trim(CStr(Value))
                    Dim n As Decimal
                    If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, n) OrElse
                       Decimal.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, n) Then
                        Return n.ToString(CultureInfo.InvariantCulture)
                    End If
                    Return "NULL"
                End If
                If IsNumeric(Value) Then Return Convert.ToString(Value, CultureInfo.InvariantCulture)
                Return "NULL"

            Case Else   'DBFunction: SQL text, used as is
                Return CStr(Value)
        End Select
    End Function

    ' A Date, or text that reads as a date in the current or the invariant culture.
    Private Function TryGetDate(ByVal Value As Object, ByRef d As Date) As Boolean
        If TypeOf Value Is Date Then
            d = CDate(Value)
            Return True
        End If
        Dim s As String = Trim(Convert.ToString(Value, CultureInfo.CurrentCulture))
        If Len(s) = 0 Then Return False
        Return Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse
               Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    ''' <summary>Value as text; Default for Nothing or DBNull.</summary>
    Public Function NZStr(ByVal Value As Object, Optional ByVal [Default] As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        Return CStr(Value)
    End Function

    ''' <summary>Value as Integer; Default for Nothing, DBNull, empty or non-numeric values.</summary>
    Public Function NZInt(ByVal Value As Object, Optional ByVal [Default] As Integer = 0) As Integer
        Dim n As Double
        If Not TryGetNumber(Value, n) OrElse n > Integer.MaxValue OrElse n < Integer.MinValue Then Return [Default]
        Return CInt(n)
    End Function

    ''' <summary>Value as Double; Default for Nothing, DBNull, empty or non-numeric values.</summary>
    Public Function NZDbl(ByVal Value As Object, Optional ByVal [Default] As Double = 0) As Double
        Dim n As Double
        If Not TryGetNumber(Value, n) Then Return [Default]
        Return n
    End Function

    ''' <summary>Value as Date (text is read as a date); Default for Nothing, DBNull, empty or unreadable values.</summary>
    Public Function NZDate(ByVal Value As Object, Optional ByVal [Default] As Date = Nothing) As Date
        Dim d As Date
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not TryGetDate(Value, d) Then Return [Default]
        Return d
    End Function

    Private Function TryGetNumber(ByVal Value As Object, ByRef n As Double) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return False
        If TypeOf Value Is String Then
            Dim s As String = Trim(CStr(Value))
            If Len(s) = 0 OrElse Not IsNumeric(s) Then Return False
            n = CDbl(s)
            Return True
        End If
        If Not IsNumeric(Value) Then Return False
        n = CDbl(Value)
        Return True
    End Function

    ''' <summary>
    ''' Runs a query and puts its first result set in dt (always a new table), returning the row
    ''' count. On error dt stays empty, -1 is returned and Msg gets the error text.
    ''' HandleErr True: the error is handled here, that is also written to the log.
    ''' HandleErr False: the caller handles it; nothing is logged.
    ''' No SQL error is raised to the caller either way: the callers test the result.
    ''' </summary>
    Public Function ExecSQLDR(ByVal SQL As String, ByRef dt As DataTable, Optional ByVal Timeout As Integer = 240, Optional ByVal HandleErr As Boolean = True, Optional ByRef Msg As String = "") As Integer
        dt = New DataTable
        Try
            Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, conn), da As New SqlDataAdapter(cmd)
                cmd.CommandTimeout = Timeout
                da.Fill(dt)
            End Using
            Return dt.Rows.Count
        Catch ex As Exception
            SQLFailed("ExecSQLDR", SQL, ex, HandleErr, Msg)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' First column of the first row (Nothing when there is no row); Nothing on error, as ExecSQLDR.
    ''' </summary>
    Public Function ExecSQLScalar(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal HandleErr As Boolean = True, Optional ByRef Msg As String = "") As Object
        Try
            Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, conn)
                cmd.CommandTimeout = Timeout
                conn.Open()
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            SQLFailed("ExecSQLScalar", SQL, ex, HandleErr, Msg)
            Return Nothing
        End Try
    End Function

    ''' <summary>Rows affected; -1 on error, as ExecSQLDR.</summary>
    Public Function ExecSQLNonQuery(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal HandleErr As Boolean = True, Optional ByRef Msg As String = "") As Integer
        Try
            Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, conn)
                cmd.CommandTimeout = Timeout
                conn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            SQLFailed("ExecSQLNonQuery", SQL, ex, HandleErr, Msg)
            Return -1
        End Try
    End Function

    Private Sub SQLFailed(ByVal Func As String, ByVal SQL As String, ByVal ex As Exception, ByVal HandleErr As Boolean, ByRef Msg As String)
        Msg = ex.Message
        If HandleErr Then Log("FacAssetMgmt2", Func & ": " & ex.Message & " | SQL: " & SQL, SeverityLvl.ErrorLogOnly, False, False)
    End Sub

    ''' <summary>Adds "FieldName" to the INSERT column list and the value's literal to the VALUES list.</summary>
    Public Sub AddInsertField(ByRef Fields As String, ByRef Values As String, ByVal Value As Object, ByVal FieldName As String, Optional ByVal Type As DBType = DBType.DBStringN)
        If Len(Fields) > 0 Then
            Fields &= ", "
            Values &= ", "
        End If
        Fields &= FieldName
        Values &= SQLQuotes(Value, Type)
    End Sub

    ''' <summary>
    ''' Adds "FieldName=literal" to an UPDATE's SET list. Raw text (the user-defined fields, passed as
    ''' typed) is quoted like any other value, its quotes doubled.
    ''' </summary>
    Public Sub AddUpdField(ByRef UpdSQL As String, ByVal Value As Object, ByVal FieldName As String, ByVal Type As DBType, Optional ByVal Raw As Boolean = False)
        If Len(UpdSQL) > 0 Then UpdSQL &= ", "
        UpdSQL &= FieldName & "=" & SQLQuotes(Value, Type)
    End Sub

    ''' <summary>
    ''' Selects the item whose value is Value. When there is none and AddIfMissing is True, an item
    ''' for Value is added (text ItemText, or Value when empty) at ItemIndex (appended when below 0)
    ''' and selected; otherwise the selection is left as it was. IgnoreCase compares values
    ''' without case. Returns True when an item is selected.
    ''' </summary>
    Public Function AssignDDL(ByVal Value As String, ByVal ddl As ListControl, Optional ByVal AddIfMissing As Boolean = False, Optional ByVal ItemText As String = "", Optional ByVal ItemIndex As Integer = -1, Optional ByVal IgnoreCase As Boolean = False) As Boolean
        Value = NZStr(Value)
        Dim found As ListItem = Nothing
        For Each li As ListItem In ddl.Items
            If String.Compare(li.Value, Value, IgnoreCase) = 0 Then
                found = li
                Exit For
            End If
        Next
        If found Is Nothing AndAlso AddIfMissing AndAlso Len(Value) > 0 Then
            found = New ListItem(IIf(Len(ItemText) > 0, ItemText, Value), Value)
            If ItemIndex >= 0 AndAlso ItemIndex <= ddl.Items.Count Then
                ddl.Items.Insert(ItemIndex, found)
            Else
                ddl.Items.Add(found)
            End If
        End If
        If found Is Nothing Then Return False
        ddl.ClearSelection()
        found.Selected = True
        Return True
    End Function

    ''' <summary>A date for display, or "-" for an empty date.</summary>
    Public Function GetDateStr(ByVal d As Date) As String
        If d = Date.MinValue Then Return "-"
        Return Format(d, "d MMM yyyy, HH:mm")
    End Function

    ' Cell text for the downloads: dates as ISO text (without the time at midnight).
    Private Function CellText(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Date Then
            Dim d As Date = CDate(v)
            Return d.ToString(IIf(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(v, CultureInfo.CurrentCulture)
    End Function

    Private Sub SendFile(ByVal Data As Byte(), ByVal FileName As String, ByVal ContentType As String)
        Dim r As HttpResponse = HttpContext.Current.Response
        r.Clear()
        r.ContentType = ContentType
        r.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(FileName, """", "") & """")
        r.BinaryWrite(Data)
        r.End()
    End Sub

    ''' <summary>Sends dt as a CSV download (UTF-8), with a row of column names when Header is True.</summary>
    Public Sub SendCSV(ByVal dt As DataTable, ByVal FileName As String, Optional ByVal Header As Boolean = True)
        Dim sb As New StringBuilder
        If Header Then sb.AppendLine(String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) CsvField(c.ColumnName))))
        For Each row As DataRow In dt.Rows
            sb.AppendLine(String.Join(",", row.ItemArray.Select(Function(v) CsvField(CellText(v)))))
        Next
        SendFile(Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes(sb.ToString())).ToArray(), FileName, "text/csv")
    End Sub

    Private Function CsvField(ByVal s As String) As String
        If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
        Return """" & Replace(s, """", """""") & """"
    End Function

    ''' <summary>Sends dt as an HTML table that Excel opens (an .xls download).</summary>
    Public Sub SendHTML(ByVal dt As DataTable, ByVal FileName As String)
        Dim sb As New StringBuilder
        sb.Append("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""></head><body><table border=""1""><tr>")
        For Each c As DataColumn In dt.Columns
            sb.Append("<th>" & HttpUtility.HtmlEncode(c.ColumnName) & "</th>")
        Next
        sb.Append("</tr>")
        For Each row As DataRow In dt.Rows
            sb.Append("<tr>")
            For Each v As Object In row.ItemArray
                sb.Append("<td>" & HttpUtility.HtmlEncode(CellText(v)) & "</td>")
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table></body></html>")
        SendFile(Encoding.UTF8.GetBytes(sb.ToString()), FileName, "application/vnd.ms-excel")
    End Sub

    ''' <summary>Sends dt as a one-sheet .xlsx workbook: a header row, numbers as numbers, the rest as text.</summary>
    Public Sub SendXLSX(ByVal dt As DataTable, ByVal FileName As String)
        SendFile(BuildXLSX(dt), FileName, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
    End Sub

    Friend Function BuildXLSX(ByVal dt As DataTable) As Byte()
        Const NS As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Const Rel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Const PkgRel As String = "http://schemas.openxmlformats.org/package/2006/relationships"
        Using ms As New MemoryStream
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                AddZipText(zip, "[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" &
                    "<Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" &
                    "<Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" &
                    "<Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>")
                AddZipText(zip, "_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""" & PkgRel & """>" &
                    "<Relationship Id=""rId1"" Type=""" & Rel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
                AddZipText(zip, "xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""" & NS & """ xmlns:r=""" & Rel & """>" &
                    "<sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
                AddZipText(zip, "xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""" & PkgRel & """>" &
                    "<Relationship Id=""rId1"" Type=""" & Rel & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")

                Using w As XmlWriter = XmlWriter.Create(zip.CreateEntry("xl/worksheets/sheet1.xml").Open(), New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .CloseOutput = True})
                    w.WriteStartDocument()
                    w.WriteStartElement("worksheet", NS)
                    w.WriteStartElement("sheetData", NS)
                    WriteXlsxRow(w, NS, dt.Columns.Cast(Of DataColumn).Select(Function(c) CObj(c.ColumnName)))
                    For Each row As DataRow In dt.Rows
                        WriteXlsxRow(w, NS, row.ItemArray)
                    Next
                    w.WriteEndDocument()
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Private Sub AddZipText(ByVal zip As ZipArchive, ByVal Name As String, ByVal Text As String)
        Using s As Stream = zip.CreateEntry(Name).Open()
            Dim b As Byte() = New UTF8Encoding(False).GetBytes(Text)
            s.Write(b, 0, b.Length)
        End Using
    End Sub

    Private Sub WriteXlsxRow(ByVal w As XmlWriter, ByVal NS As String, ByVal Values As IEnumerable(Of Object))
        w.WriteStartElement("row", NS)
        For Each v As Object In Values
            w.WriteStartElement("c", NS)
            If v Is Nothing OrElse IsDBNull(v) Then
                'an empty cell
            ElseIf Not TypeOf v Is String AndAlso Not TypeOf v Is Boolean AndAlso IsNumeric(v) Then
                w.WriteElementString("v", NS, Convert.ToString(v, CultureInfo.InvariantCulture))
            Else
                w.WriteAttributeString("t", "inlineStr")
                w.WriteStartElement("is", NS)
                w.WriteElementString("t", NS, New String(CellText(v).Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray()))
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        Next
        w.WriteEndElement()
    End Sub

End Module
