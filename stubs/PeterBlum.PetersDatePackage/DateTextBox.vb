' Stand-in for PeterBlum.PetersDatePackage.DateTextBox: a TextBox that holds one date, written and read in the pattern of its xDateTimeFormatInfo.
Namespace PeterBlum.PetersDatePackage

    ''' <summary>
    ''' A text box for a date. The text is written in the ShortDatePattern of xDateTimeFormatInfo
    ''' (default "d MMM yyyy" with the current culture's month names) and read back in that pattern
    ''' or a few common day-month-year spellings. TextChanged and AutoPostBack come from TextBox.
    ''' </summary>
    <ToolboxData("<{0}:DateTextBox runat=""server"" />")>
    Public Class DateTextBox
        Inherits TextBox

        Private _dtfi As DateTimeFormatInfo

        ''' <summary>Format used for the text; the pages set it on every request.</summary>
        <Browsable(False)>
        Public Property xDateTimeFormatInfo As DateTimeFormatInfo
            Get
                If _dtfi Is Nothing Then
                    _dtfi = CType(CultureInfo.CurrentCulture.DateTimeFormat.Clone(), DateTimeFormatInfo)
                    _dtfi.ShortDatePattern = "d MMM yyyy"
                End If
                Return _dtfi
            End Get
            Set(value As DateTimeFormatInfo)
                _dtfi = value
            End Set
        End Property

        ''' <summary>The date of the text; Date.MinValue when empty or not a date. Setting Date.MinValue clears the text.</summary>
        <Browsable(False)>
        Public Property xDate As Date
            Get
                Dim d As Date
                If TryParseDate(Text, xDateTimeFormatInfo, d) Then Return d
                Return Date.MinValue
            End Get
            Set(value As Date)
                If value = Date.MinValue Then
                    Text = ""
                Else
                    Text = value.ToString(xDateTimeFormatInfo.ShortDatePattern, xDateTimeFormatInfo)
                End If
            End Set
        End Property

        ''' <summary>True when nothing but blanks was typed.</summary>
        Public ReadOnly Property xIsEmpty As Boolean
            Get
                Return Text Is Nothing OrElse Text.Trim().Length = 0
            End Get
        End Property

        ''' <summary>True when the text is a date in an accepted pattern (False when empty).</summary>
        Public ReadOnly Property xIsValidDateB As Boolean
            Get
                Dim d As Date
                Return TryParseDate(Text, xDateTimeFormatInfo, d)
            End Get
        End Property

        ''' <summary>Name of a client-side function called (with this input) when the text changes.</summary>
        Public Property xOnChangeFunctionName As String
            Get
                Return If(CStr(ViewState("xOnChangeFunctionName")), "")
            End Get
            Set(value As String)
                ViewState("xOnChangeFunctionName") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            If xOnChangeFunctionName.Length > 0 Then
                Attributes("onchange") = xOnChangeFunctionName & "(this);"
            End If
            MyBase.AddAttributesToRender(writer)
        End Sub

        ''' <summary>Reads a day-month-year date in the given pattern, or in a few common spellings of it.</summary>
        Public Shared Function TryParseDate(text As String, dtfi As DateTimeFormatInfo, ByRef result As Date) As Boolean
            If text Is Nothing OrElse text.Trim().Length = 0 Then Return False
            Dim formats As String() = {dtfi.ShortDatePattern, "d MMM yyyy", "d MMMM yyyy", "d MM yyyy", "d M yyyy",
                                       "dd MM yyyy", "d-MMM-yyyy", "yyyy-MM-dd", "d MMM yy"}
            If DateTime.TryParseExact(text.Trim(), formats, dtfi, DateTimeStyles.AllowWhiteSpaces, result) Then Return True
            Return DateTime.TryParseExact(text.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result)
        End Function
    End Class

End Namespace
