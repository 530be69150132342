' Stand-in for PeterBlum.PetersDatePackage.TimeOfDayTextBox: a TextBox holding a time of day ("HH:mm" or "h:mm tt") on a date.
Namespace PeterBlum.PetersDatePackage

    ''' <summary>
    ''' A text box for the time of day. xDateTime joins the typed time to a date: the xDate of the
    ''' DateTextBox named by xDateTextBoxID when set, else the date last assigned through xDateTime
    ''' (kept in ViewState), else today. Assigning xDateTime also writes the date into that DateTextBox.
    ''' </summary>
    <ToolboxData("<{0}:TimeOfDayTextBox runat=""server"" />")>
    Public Class TimeOfDayTextBox
        Inherits TextBox

        Private Shared ReadOnly TimeFormats As String() = {"H:mm", "HH:mm", "h:mm tt", "hh:mm tt", "h:mmtt", "h tt", "htt",
                                                            "H:mm:ss", "HH:mm:ss", "h:mm:ss tt"}

        ''' <summary>ID of the DateTextBox that holds the date part (same naming container).</summary>
        Public Property xDateTextBoxID As String
            Get
                Return If(CStr(ViewState("xDateTextBoxID")), "")
            End Get
            Set(value As String)
                ViewState("xDateTextBoxID") = value
            End Set
        End Property

        ''' <summary>Date and time; Date.MinValue when the time is empty or not a time. Setting Date.MinValue clears it.</summary>
        <Browsable(False)>
        Public Property xDateTime As Date
            Get
                Dim t As Date
                If Not TryParseTime(Text, t) Then Return Date.MinValue
                Dim dateBox As DateTextBox = FindDateBox()
                Dim datePart As Date
                If dateBox IsNot Nothing Then
                    If Not dateBox.xIsValidDateB Then Return Date.MinValue
                    datePart = dateBox.xDate
                ElseIf ViewState("DatePart") IsNot Nothing Then
                    datePart = CDate(ViewState("DatePart"))
                Else
                    datePart = Date.Today
                End If
                Return datePart.Date.Add(t.TimeOfDay)
            End Get
            Set(value As Date)
                Dim dateBox As DateTextBox = FindDateBox()
                If value = Date.MinValue Then
                    Text = ""
                    ViewState("DatePart") = Nothing
                Else
                    Text = value.ToString("HH:mm", CultureInfo.InvariantCulture)
                    ViewState("DatePart") = value.Date
                End If
                If dateBox IsNot Nothing Then dateBox.xDate = If(value = Date.MinValue, Date.MinValue, value.Date)
            End Set
        End Property

        ''' <summary>True when nothing but blanks was typed.</summary>
        Public ReadOnly Property xIsEmpty As Boolean
            Get
                Return Text Is Nothing OrElse Text.Trim().Length = 0
            End Get
        End Property

        Private Function FindDateBox() As DateTextBox
            If xDateTextBoxID.Length = 0 Then Return Nothing
            Dim c As Control = Nothing
            If NamingContainer IsNot Nothing Then c = NamingContainer.FindControl(xDateTextBoxID)
            If c Is Nothing AndAlso Page IsNot Nothing Then c = Page.FindControl(xDateTextBoxID)
            Return TryCast(c, DateTextBox)
        End Function

        ''' <summary>Reads a time of day in 24-hour or AM/PM form; the date part of the result is meaningless.</summary>
        Public Shared Function TryParseTime(text As String, ByRef result As Date) As Boolean
            If text Is Nothing OrElse text.Trim().Length = 0 Then Return False
            Return DateTime.TryParseExact(text.Trim().ToUpperInvariant(), TimeFormats, CultureInfo.InvariantCulture,
                                          DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.NoCurrentDateDefault, result)
        End Function
    End Class

End Namespace
