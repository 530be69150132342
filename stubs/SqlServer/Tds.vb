' Stand-in for SQL Server: TDS 7.4 wire format (packets, tokens, typed values) as SqlClient reads and writes it.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>
''' Speaks the server side of TDS for SqlClient. TokenWriter collects one reply's tokens
''' (environment changes, login acknowledgement, DONE and ERROR) in memory, and WriteColMetadata and
''' WriteValue add the result columns and row values. ReadParamLiteral turns each incoming RPC
''' parameter into PostgreSQL literal text, where SQL Server would bind it as a typed parameter. A
''' reply's column metadata goes out before its row values, and both must use the same ColType list
''' and scales, because WriteValue writes only the value bytes that the metadata's types announce.
''' </summary>
Public Module Tds
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    Public Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Public Const CMD_SELECT As Integer = &HC1, CMD_INSERT As Integer = &HC3, CMD_DELETE As Integer = &HC4, CMD_UPDATE As Integer = &HC5

    ''' <summary>A token stream being built for one reply.</summary>
    Public Class TokenWriter
        Public ReadOnly Buf As New MemoryStream
        Public ReadOnly W As BinaryWriter
        Public Sub New()
            W = New BinaryWriter(Buf, Encoding.Unicode)
        End Sub
        Public Sub BVarChar(s As String)
            s = If(s, "")
            If s.Length > 255 Then s = s.Substring(0, 255)
            W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Public Sub USVarChar(s As String)
            s = If(s, "")
            W.Write(CUShort(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
            Dim body As New MemoryStream
            Dim bw As New BinaryWriter(body)
            bw.Write(type)
            bw.Write(CByte(newValue.Length)) : bw.Write(Encoding.Unicode.GetBytes(newValue))
            bw.Write(CByte(oldValue.Length)) : bw.Write(Encoding.Unicode.GetBytes(oldValue))
            W.Write(CByte(&HE3)) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
        End Sub
        Public Sub EnvCollation()
            W.Write(CByte(&HE3)) : W.Write(CUShort(1 + 1 + 5 + 1)) : W.Write(CByte(7))
            W.Write(CByte(5)) : W.Write(Collation) : W.Write(CByte(0))
        End Sub
        Public Sub LoginAck()
            Dim prog = "Microsoft SQL Server"
            ' The version bytes and program name are the same for every login, whereas SQL Server
            ' reports its own product version here.
            W.Write(CByte(&HAD)) : W.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
            W.Write(CByte(1)) : W.Write(New Byte() {&H74, 0, 0, &H4})
            BVarChar(prog)
            W.Write(New Byte() {15, 0, &H7, &HD0})
        End Sub
        Public Sub Done(status As Integer, curCmd As Integer, count As Long)
            W.Write(CByte(&HFD)) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
        End Sub
        Public Sub [Error](msg As String, number As Integer, cls As Byte)
            Dim body As New MemoryStream
            Dim bw As New BinaryWriter(body)
            ' State is always 1, and the line number written further down is also always 1, where
            ' SQL Server sends the error's real state and the line of the failing statement.
            bw.Write(number) : bw.Write(CByte(1)) : bw.Write(cls)
            bw.Write(CUShort(msg.Length)) : bw.Write(Encoding.Unicode.GetBytes(msg))
            ' A fixed name goes out as the server name, where SQL Server sends its own instance
            ' name.
            Dim srv = "SqlServerStandIn"
            bw.Write(CByte(srv.Length)) : bw.Write(Encoding.Unicode.GetBytes(srv))
            bw.Write(CByte(0))
            bw.Write(1)
            W.Write(CByte(&HAA)) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
        End Sub
    End Class

    ''' <summary>The TDS column type chosen for a result column.</summary>
    Public Enum ColType
        Int4
        Int8
        Bit
        Float
        [Decimal]
        DateTime2
        NVarChar
        NVarCharMax
        VarBinaryMax
    End Enum

    Public Sub WriteColMetadata(tw As TokenWriter, names As IList(Of String), types As IList(Of ColType), scales As IList(Of Integer))
        Dim w = tw.W
        w.Write(CByte(&H81)) : w.Write(CUShort(names.Count))
        For c = 0 To names.Count - 1
            w.Write(0UI)                 ' user type
            w.Write(CUShort(&H9))        ' nullable, updatable unknown
            Select Case types(c)
                Case ColType.Int4 : w.Write(CByte(&H26)) : w.Write(CByte(4))
                Case ColType.Int8 : w.Write(CByte(&H26)) : w.Write(CByte(8))
                Case ColType.Bit : w.Write(CByte(&H68)) : w.Write(CByte(1))
                Case ColType.Float : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                ' Precision is always given as 38 with the caller's scale, where SQL Server
                ' reports the column's declared precision.
                Case ColType.Decimal : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(38)) : w.Write(CByte(scales(c)))
                Case ColType.DateTime2 : w.Write(CByte(&H2A)) : w.Write(CByte(7))
                Case ColType.NVarChar : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                Case ColType.NVarCharMax : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                Case ColType.VarBinaryMax : w.Write(CByte(&HA5)) : w.Write(CUShort(&HFFFF))
            End Select
            tw.BVarChar(names(c))
        Next
    End Sub

    Public Sub WriteValue(w As BinaryWriter, t As ColType, scale As Integer, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case t
            Case ColType.Int4
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
            Case ColType.Int8
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
            Case ColType.Bit
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case ColType.Float
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
            Case ColType.Decimal
                If isNull Then
                    w.Write(CByte(0))
                Else
                    Dim d = Convert.ToDecimal(v)
                    Dim s = Math.Abs(d).ToString("F" & scale, CultureInfo.InvariantCulture).Replace(".", "")
                    Dim mag = BigInteger.Parse(s, CultureInfo.InvariantCulture)
                    Dim bytes = mag.ToByteArray()
                    Dim buf(15) As Byte
                    Array.Copy(bytes, buf, Math.Min(16, bytes.Length))
                    w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(buf)
                End If
            Case ColType.DateTime2
                If isNull Then
                    w.Write(CByte(0))
                Else
                    Dim d = CType(v, DateTime)
                    Dim ticks = d.TimeOfDay.Ticks
                    Dim days = CInt((d.Date - DateTime.MinValue).TotalDays)
                    w.Write(CByte(8))
                    For b = 0 To 4 : w.Write(CByte((ticks >> (8 * b)) And &HFF)) : Next
                    For b = 0 To 2 : w.Write(CByte((days >> (8 * b)) And &HFF)) : Next
                End If
            Case ColType.NVarChar
                If isNull Then
                    w.Write(CUShort(&HFFFF))
                Else
                    Dim b = Encoding.Unicode.GetBytes(CStr(v))
                    w.Write(CUShort(b.Length)) : w.Write(b)
                End If
            Case ColType.NVarCharMax, ColType.VarBinaryMax
                If isNull Then
                    w.Write(ULong.MaxValue)
                Else
                    Dim b = If(t = ColType.VarBinaryMax, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(CUInt(b.Length)) : w.Write(b)
                    w.Write(0UI)
                End If
        End Select
    End Sub

    ' ---------------------------------------------------------------- RPC parameter values -> PostgreSQL literals
    Private Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.ReadUInt32()
            If n = 0 Then Exit Do
            ms.Write(r.ReadBytes(CInt(n)), 0, CInt(n))
        Loop
        Return ms.ToArray()
    End Function

    Private Function LeInt(b As Byte()) As BigInteger
        Dim ext(b.Length) As Byte
        Array.Copy(b, ext, b.Length)
        Return New BigInteger(ext)
    End Function

    ''' <summary>Reads one TYPE_INFO + value; returns the PostgreSQL literal text for it.</summary>
    Public Function ReadParamLiteral(r As BinaryReader) As String
        Dim type = r.ReadByte()
        Select Case type
            Case &H30, &H32, &H34, &H38, &H7F, &H3E, &H3B, &H3D, &H3A, &H3C, &H7A    ' fixed-length types
                Dim len = Select1(type)
                Return FixedLiteral(type, r.ReadBytes(len))
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24        ' INTN BITN FLTN DATETIMN MONEYN GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return "NULL"
                Dim b = r.ReadBytes(len)
                Select Case type
                    Case &H26 : Return If(len = 1, b(0).ToString(CultureInfo.InvariantCulture), New BigInteger(b).ToString(CultureInfo.InvariantCulture))
                    Case &H68 : Return If(b(0) <> 0, "1", "0")
                    Case &H6D : Return If(len = 4, BitConverter.ToSingle(b, 0).ToString("R", CultureInfo.InvariantCulture), BitConverter.ToDouble(b, 0).ToString("R", CultureInfo.InvariantCulture)) & "::float8"
                    Case &H6F : Return FixedLiteral(If(len = 4, CByte(&H3A), CByte(&H3D)), b) & "::timestamp"
                    Case &H6E : Return FixedLiteral(If(len = 4, CByte(&H7A), CByte(&H3C)), b)
                    Case Else : Return "'" & New Guid(b).ToString() & "'"
                End Select
            Case &H6A, &H6C                                 ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return "NULL"
                Dim sign = r.ReadByte()
                Dim mag = LeInt(r.ReadBytes(len - 1))
                Dim s = mag.ToString(CultureInfo.InvariantCulture).PadLeft(scale + 1, "0"c)
                If scale > 0 Then s = s.Substring(0, s.Length - scale) & "." & s.Substring(s.Length - scale)
                Return If(sign = 0, "(-" & s & ")", s)
            Case &H28, &H29, &H2A, &H2B                     ' DATE TIME DATETIME2 DATETIMEOFFSET
                Dim scale = If(type = &H28, 0, CInt(r.ReadByte()))
                Dim len = r.ReadByte()
                If len = 0 Then Return "NULL"
                Dim b = r.ReadBytes(len)
                Dim tlen = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim ticks As Long = 0
                For k = tlen - 1 To 0 Step -1 : ticks = (ticks << 8) Or b(k) : Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If type = &H29 Then Return "'" & New TimeSpan(ticks).ToString("c", CultureInfo.InvariantCulture) & "'"
                Dim days = b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16)
                ' For DATETIMEOFFSET the two offset bytes after the date are never read, so the
                ' literal holds the date and time without any offset, whereas SQL Server keeps the
                ' offset with the value.
                Return DateLiteral(DateTime.MinValue.AddDays(days).AddTicks(ticks)) & "::timestamp"
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD         ' (N)VARCHAR (N)CHAR VARBINARY BINARY
                Dim maxLen = r.ReadUInt16()
                Dim isChar = type <> &HA5 AndAlso type <> &HAD
                If isChar Then r.ReadBytes(5)
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim len = r.ReadUInt16()
                    b = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                End If
                If b Is Nothing Then Return "NULL"
                If Not isChar Then Return "'\x" & Convert.ToHexString(b) & "'"
                Dim s = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
                Return "'" & s.Replace("'", "''") & "'"
            Case &H63, &H23, &H22                           ' NTEXT TEXT IMAGE
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim ptrLen = r.ReadByte()
                If ptrLen = 0 Then Return "NULL"
                r.ReadBytes(ptrLen + 8)
                Dim len = r.ReadInt32()
                Dim b = r.ReadBytes(len)
                If type = &H22 Then Return "'\x" & Convert.ToHexString(b) & "'"
                Return "'" & If(type = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b)).Replace("'", "''") & "'"
        End Select
        ' Any other type, such as xml, sql_variant or a table-valued parameter, ends here, though
        ' SQL Server accepts all three.
        Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in")
    End Function

    Private Function Select1(type As Byte) As Integer
        Select Case type
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3B, &H3A, &H7A : Return 4
            Case Else : Return 8
        End Select
    End Function

    Private Function FixedLiteral(type As Byte, b As Byte()) As String
        Select Case type
            Case &H30 : Return b(0).ToString(CultureInfo.InvariantCulture)
            Case &H32 : Return If(b(0) <> 0, "1", "0")
            Case &H34 : Return BitConverter.ToInt16(b, 0).ToString(CultureInfo.InvariantCulture)
            Case &H38 : Return BitConverter.ToInt32(b, 0).ToString(CultureInfo.InvariantCulture)
            Case &H7F : Return BitConverter.ToInt64(b, 0).ToString(CultureInfo.InvariantCulture)
            Case &H3E : Return BitConverter.ToDouble(b, 0).ToString("R", CultureInfo.InvariantCulture)
            Case &H3B : Return BitConverter.ToSingle(b, 0).ToString("R", CultureInfo.InvariantCulture)
            Case &H3D
                Dim days = BitConverter.ToInt32(b, 0), t300 = BitConverter.ToUInt32(b, 4)
                Return DateLiteral(New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(t300 * 10000000.0 / 300.0))))
            Case &H3A
                Dim days = BitConverter.ToUInt16(b, 0), mins = BitConverter.ToUInt16(b, 2)
                Return DateLiteral(New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins))
            Case &H3C
                Dim v = (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)
                Return (v / 10000D).ToString(CultureInfo.InvariantCulture)
            Case &H7A : Return (BitConverter.ToInt32(b, 0) / 10000D).ToString(CultureInfo.InvariantCulture)
        End Select
        Return "NULL"
    End Function

    Public Function DateLiteral(d As DateTime) As String
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd("."c) & "'"
    End Function
End Module
