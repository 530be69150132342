Imports System.Globalization
Imports System.Threading

' The SQL literals and null-safe conversions of modData that every query of the site rests on.
Public Class ModDataTests

    ''' <summary>
    ''' Each row pairs an input text and type with the literal SQLQuotes must return: single quotes
    ''' are doubled, DBStringN adds the N prefix, numeric text is trimmed, empty or non-numeric text
    ''' for a numeric or date type gives NULL, and DBFunction text passes through unquoted.
    ''' </summary>
    <Theory>
    <InlineData("O'Brien", modData.DBType.DBStringN, "N'O''Brien'")>
    <InlineData("it's", modData.DBType.DBString, "'it''s'")>
    <InlineData("", modData.DBType.DBStringN, "N''")>
    <InlineData(" 12.5 ", modData.DBType.DBNumeric, "12.5")>
    <InlineData("", modData.DBType.DBNumeric, "NULL")>
    <InlineData("1; DROP TABLE x", modData.DBType.DBNumeric, "NULL")>
    <InlineData("GETDATE()", modData.DBType.DBFunction, "GETDATE()")>
    <InlineData("", modData.DBType.DBDate, "NULL")>
    Public Sub SQLQuotes_Text(Value As String, Type As modData.DBType, Expected As String)
        Assert.Equal(Expected, SQLQuotes(Value, Type))
    End Sub

    <Theory>
    <InlineData(modData.DBType.DBDate, "'2024-03-05'")>
    <InlineData(modData.DBType.DBDateTime, "'2024-03-05 14:30:15'")>
    <InlineData(modData.DBType.DBShortDateTime, "'2024-03-05 14:30'")>
    Public Sub SQLQuotes_DateIsIsoWhateverTheCulture(Type As modData.DBType, Expected As String)
        ' The thread culture is saved so the Finally block can restore it and de-DE does not leak
        ' into later tests on the same thread.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' German formats use day-first dates and a comma decimal separator, so a match here
            ' shows the output does not follow the current culture.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal(Expected, SQLQuotes(New Date(2024, 3, 5, 14, 30, 15), Type))
            ' Date.MinValue counts as no date, so it becomes NULL for every date type.
            Assert.Equal("NULL", SQLQuotes(Date.MinValue, Type))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub SQLQuotes_NumbersAndNulls()
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' Under de-DE, 2.75 in the current culture would read "2,75", so the expected period
            ' shows invariant formatting. True becomes 1.
            Assert.Equal("2.75", SQLQuotes(2.75, modData.DBType.DBNumeric))
            Assert.Equal("1", SQLQuotes(True, modData.DBType.DBNumeric))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
        ' Every DBType, including the string and function kinds, turns DBNull and Nothing into
        ' NULL.
        For Each t As modData.DBType In [Enum].GetValues(GetType(modData.DBType))
            Assert.Equal("NULL", SQLQuotes(DBNull.Value, t))
            Assert.Equal("NULL", SQLQuotes(Nothing, t))
        Next
    End Sub

    ''' <summary>
    ''' Rows for the NZ test: database null, Nothing, empty text and non-numeric text.
    ''' </summary>
    Public Shared ReadOnly Property Blanks As IEnumerable(Of Object())
        Get
            Return {New Object() {DBNull.Value}, New Object() {Nothing}, New Object() {""}, New Object() {"abc"}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Blanks))>
    Public Sub NZ_NullEmptyOrInvalidGiveTheDefault(Value As Object)
        Assert.Equal(7, NZInt(Value, 7))
        Assert.Equal(1.5, NZDbl(Value, 1.5))
        Assert.Equal(#1/2/2003#, NZDate(Value, #1/2/2003#))
    End Sub

    <Fact>
    Public Sub NZStr_OnlyNullGivesTheDefault()
        Assert.Equal("x", NZStr(DBNull.Value, "x"))
        Assert.Equal("x", NZStr(Nothing, "x"))
        ' Unlike the numeric converters, NZStr keeps empty text and uses the default only for
        ' null. With no default given, null gives "".
        Assert.Equal("", NZStr("", "x"))
        Assert.Equal("", NZStr(DBNull.Value))
    End Sub

    <Theory>
    <InlineData(" 42 ", 42)>
    <InlineData("3.0", 3)>
    Public Sub NZInt_ReadsNumericText(Value As String, Expected As Integer)
        ' Surrounding spaces are accepted, and so is a decimal with a zero fraction.
        Assert.Equal(Expected, NZInt(Value, -1))
    End Sub

    <Fact>
    Public Sub NZDate_ReadsDateText()
        ' Text with a month name and a 24-hour time must parse to the full date and time.
        Assert.Equal(#1/1/2000 9:30:00 AM#, NZDate("1 Jan 2000 09:30", Date.MinValue))
    End Sub

End Class
