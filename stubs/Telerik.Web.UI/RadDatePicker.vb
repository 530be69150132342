' Stand-in for Telerik.Web.UI.RadDatePicker: a text input holding one date (DateFormat), read back on postback.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' A date input. SelectedDate is Nothing when the text is empty or not a date in DateFormat
    ''' (or a common day-month-year spelling). A changed date raises SelectedDateChanged, at once
    ''' when AutoPostBack.
    ''' </summary>
    <ToolboxData("<{0}:RadDatePicker runat=""server"" />")>
    Public Class RadDatePicker
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Event SelectedDateChanged As EventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Input)
        End Sub

        ''' <summary>The date (time of day dropped), or Nothing.</summary>
        <Bindable(True), TypeConverter(GetType(MarkupDateConverter))>
        Public Property SelectedDate As Date?
            Get
                Return CType(ViewState("SelectedDate"), Date?)
            End Get
            Set(value As Date?)
                If value.HasValue Then ViewState("SelectedDate") = value.Value.Date Else ViewState.Remove("SelectedDate")
            End Set
        End Property

        Public Property DateFormat As String
            Get
                Return If(CStr(ViewState("DateFormat")), "d MMM yyyy")
            End Get
            Set(value As String)
                ViewState("DateFormat") = value
            End Set
        End Property

        Public Property AutoPostBack As Boolean
            Get
                Return CBool(If(ViewState("AutoPostBack"), False))
            End Get
            Set(value As Boolean)
                ViewState("AutoPostBack") = value
            End Set
        End Property

        ''' <summary>Reads text in the format, or in a few common day-month-year spellings.</summary>
        Public Shared Function ParseDate(text As String, format As String) As Date?
            If text Is Nothing OrElse text.Trim().Length = 0 Then Return Nothing
            Dim formats As String() = {format, "d MMM yyyy", "d MMMM yyyy", "d MM yyyy", "d M yyyy", "yyyy-MM-dd", "d/M/yyyy"}
            Dim d As Date
            For Each culture As CultureInfo In {CultureInfo.CurrentCulture, CultureInfo.InvariantCulture}
                If DateTime.TryParseExact(text.Trim(), formats, culture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d.Date
            Next
            Return Nothing
        End Function

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If SelectedDate.HasValue Then
                writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate.Value.ToString(DateFormat, CultureInfo.CurrentCulture))
            End If
            If AutoPostBack AndAlso Page IsNot Nothing Then
                writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
            End If
            MyBase.AddAttributesToRender(writer)
        End Sub

        ''' <summary>
        ''' Renders only the bare text input with no popup calendar or calendar button, while
        ''' Telerik's RadDatePicker pairs its date input with a popup calendar.
        ''' </summary>
        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection as Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing Then Return False
            Dim old As Date? = SelectedDate
            ' The parsed date is taken without a range check, whereas Telerik keeps SelectedDate
            ' within MinDate and MaxDate.
            SelectedDate = ParseDate(posted, DateFormat)
            Return Not Nullable.Equals(old, SelectedDate)
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            ' The event carries empty EventArgs, while Telerik passes SelectedDateChangedEventArgs
            ' with the old and new dates.
            RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
