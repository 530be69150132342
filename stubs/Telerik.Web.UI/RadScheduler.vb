' Stand-in for Telerik.Web.UI.RadScheduler: a day, week or month table of bound appointments, with its actions posted back as events.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' Binds DataSource or DataSourceID (DataKeyField, DataSubjectField, DataStartField, DataEndField),
    ''' keeps the appointments of the visible range (raising AppointmentDataBound for each) and renders
    ''' them as an HTML table: one column per day, one row per resource of the first ResourceType (day
    ''' and week views) or per week (month view). The user's actions post back as event arguments:
    ''' "click:id", "delete:id", "update:id|start|end", "insert:start|end|subject|resource key"
    ''' (start and end as ticks or "yyyy-MM-dd HH:mm"), and "prev", "next", "today".
    ''' </summary>
    <ToolboxData("<{0}:RadScheduler runat=""server"" />")>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadScheduler
        Inherits DataBoundControl
        Implements IPostBackEventHandler

        Private _appointments As List(Of Appointment)
        Private ReadOnly _resourceTypes As New ResourceTypeCollection()
        Private _resourceNames As Dictionary(Of String, List(Of Resource))
        Private _bound As Boolean, _navigated As Boolean, _boundRange As String

        Public Event AppointmentDataBound As EventHandler(Of SchedulerEventArgs)
        Public Event AppointmentClick As EventHandler(Of SchedulerEventArgs)
        Public Event AppointmentDelete As EventHandler(Of SchedulerCancelEventArgs)
        Public Event AppointmentInsert As EventHandler(Of SchedulerCancelEventArgs)
        Public Event AppointmentUpdate As EventHandler(Of AppointmentUpdateEventArgs)
        Public Event NavigationComplete As EventHandler(Of SchedulerNavigationCompleteEventArgs)

#Region "Properties"
        Private Function VS(Of T)(key As String, def As T) As T
            Dim o As Object = ViewState(key)
            Return If(o Is Nothing, def, CType(o, T))
        End Function

        Public Property DataKeyField As String
            Get
                Return VS("DataKeyField", "")
            End Get
            Set(value As String)
                ViewState("DataKeyField") = value
            End Set
        End Property

        Public Property DataSubjectField As String
            Get
                Return VS("DataSubjectField", "")
            End Get
            Set(value As String)
                ViewState("DataSubjectField") = value
            End Set
        End Property

        Public Property DataStartField As String
            Get
                Return VS("DataStartField", "")
            End Get
            Set(value As String)
                ViewState("DataStartField") = value
            End Set
        End Property

        Public Property DataEndField As String
            Get
                Return VS("DataEndField", "")
            End Get
            Set(value As String)
                ViewState("DataEndField") = value
            End Set
        End Property

        Public Property SelectedView As SchedulerViewType
            Get
                Return VS("SelectedView", SchedulerViewType.DayView)
            End Get
            Set(value As SchedulerViewType)
                ViewState("SelectedView") = value
            End Set
        End Property

        <TypeConverter(GetType(MarkupDateConverter))>
        Public Property SelectedDate As Date
            Get
                Return VS("SelectedDate", Date.Today)
            End Get
            Set(value As Date)
                ViewState("SelectedDate") = value.Date
            End Set
        End Property

        Public Property DayStartTime As TimeSpan
            Get
                Return VS("DayStartTime", New TimeSpan(8, 0, 0))
            End Get
            Set(value As TimeSpan)
                ViewState("DayStartTime") = value
            End Set
        End Property

        ''' <summary>
        ''' DayEndTime is stored but nothing in this stub reads it, whereas Telerik uses
        ''' DayStartTime and DayEndTime to bound the hour rows of its day and week views.
        ''' </summary>
        Public Property DayEndTime As TimeSpan
            Get
                Return VS("DayEndTime", New TimeSpan(18, 0, 0))
            End Get
            Set(value As TimeSpan)
                ViewState("DayEndTime") = value
            End Set
        End Property

        Public Property OverflowBehavior As OverflowBehavior
            Get
                Return VS("OverflowBehavior", OverflowBehavior.Auto)
            End Get
            Set(value As OverflowBehavior)
                ViewState("OverflowBehavior") = value
            End Set
        End Property

        Public Property AllowInsert As Boolean
            Get
                Return VS("AllowInsert", True)
            End Get
            Set(value As Boolean)
                ViewState("AllowInsert") = value
            End Set
        End Property

        Public Property AllowEdit As Boolean
            Get
                Return VS("AllowEdit", True)
            End Get
            Set(value As Boolean)
                ViewState("AllowEdit") = value
            End Set
        End Property

        Public Property AllowDelete As Boolean
            Get
                Return VS("AllowDelete", True)
            End Get
            Set(value As Boolean)
                ViewState("AllowDelete") = value
            End Set
        End Property

        ''' <summary>
        ''' A client function called, instead of a postback, when an appointment is clicked: fn(sender, args),
        ''' where args.get_appointment().get_id() is the appointment's ID.
        ''' </summary>
        Public Property OnClientAppointmentClick As String
            Get
                Return VS("OnClientAppointmentClick", "")
            End Get
            Set(value As String)
                ViewState("OnClientAppointmentClick") = value
            End Set
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property ResourceTypes As ResourceTypeCollection
            Get
                Return _resourceTypes
            End Get
        End Property

        ''' <summary>First day shown (week and month views start on the culture's first day of the week).</summary>
        Public ReadOnly Property VisibleRangeStart As Date
            Get
                Dim d As Date = SelectedDate
                Select Case SelectedView
                    Case SchedulerViewType.WeekView
                        Return WeekStart(d)
                    Case SchedulerViewType.MonthView
                        Return WeekStart(New Date(d.Year, d.Month, 1))
                    ' Any view other than week and month is laid out as a single day here, whereas
                    ' Telerik gives its timeline, multi-day and agenda views layouts of their own.
                    Case Else
                        Return d
                End Select
            End Get
        End Property

        ''' <summary>The day after the last day shown.</summary>
        Public ReadOnly Property VisibleRangeEnd As Date
            Get
                Dim d As Date = SelectedDate
                Select Case SelectedView
                    Case SchedulerViewType.WeekView
                        Return WeekStart(d).AddDays(7)
                    Case SchedulerViewType.MonthView
                        Return WeekStart(New Date(d.Year, d.Month, 1).AddMonths(1).AddDays(-1)).AddDays(7)
                    Case Else
                        Return d.AddDays(1)
                End Select
            End Get
        End Property

        Private Function RangeKey() As String
            Return SelectedView.ToString() & VisibleRangeStart.Ticks
        End Function

        Private Shared Function WeekStart(d As Date) As Date
            Dim first As DayOfWeek = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            Return d.Date.AddDays(-((7 + d.DayOfWeek - first) Mod 7))
        End Function

        ''' <summary>The appointments of the visible range, as last bound (restored from ViewState on a postback).</summary>
        <Browsable(False)>
        Public ReadOnly Property Appointments As List(Of Appointment)
            Get
                If _appointments Is Nothing Then _appointments = Unpack(ViewState("Appointments"))
                Return _appointments
            End Get
        End Property
#End Region

        ''' <summary>Binds the data source again (after the page changed its query).</summary>
        Public Sub Rebind()
            DataBind()
        End Sub

#Region "Binding"
        Protected Overrides Sub PerformDataBinding(data As IEnumerable)
            MyBase.PerformDataBinding(data)
            _bound = True
            _boundRange = RangeKey()
            For Each sds As SqlDataSource In QuerySources()
                ViewState("Query_" & sds.ID) = sds.SelectCommand
            Next
            LoadResourceNames()
            Dim list As New List(Of Appointment)
            If data IsNot Nothing Then
                Dim rangeStart As Date = VisibleRangeStart, rangeEnd As Date = VisibleRangeEnd
                For Each item As Object In data
                    Dim key As Object = Field(item, DataKeyField)
                    Dim st As Object = Field(item, DataStartField), en As Object = Field(item, DataEndField)
                    If key Is Nothing OrElse st Is Nothing OrElse en Is Nothing Then Continue For
                    Dim a As New Appointment With {.ID = key, .Start = Convert.ToDateTime(st), .End = Convert.ToDateTime(en),
                                                   .Subject = Convert.ToString(Field(item, DataSubjectField)), .DataItem = item}
                    ' This stub keeps only appointments overlapping the visible range and expands
                    ' no recurring series, while Telerik expands recurrences through
                    ' DataRecurrenceField and DataRecurrenceParentKeyField.
                    If a.End <= rangeStart OrElse a.Start >= rangeEnd Then Continue For
                    For Each rt As ResourceType In _resourceTypes
                        Dim rk As Object = Field(item, rt.ForeignKeyField)
                        If rk IsNot Nothing Then a.Resources.Add(New Resource(rt.Name, rk, ResourceText(rt, rk)))
                    Next
                    RaiseEvent AppointmentDataBound(Me, New SchedulerEventArgs(a))
                    list.Add(a)
                Next
            End If
            list.Sort(Function(x, y) x.Start.CompareTo(y.Start))
            _appointments = list
        End Sub

        ''' <summary>A field of a data item, Nothing when the field is unnamed, missing or null.</summary>
        Private Shared Function Field(item As Object, name As String) As Object
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim v As Object
            Try
                v = DataBinder.GetPropertyValue(item, name)
            Catch ex As HttpException
                Return Nothing
            End Try
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            Return v
        End Function

        ''' <summary>Reads the rows of each resource type's data source (key and text), if it has one.</summary>
        Private Sub LoadResourceNames()
            _resourceNames = New Dictionary(Of String, List(Of Resource))(StringComparer.OrdinalIgnoreCase)
            For Each rt As ResourceType In _resourceTypes
                Dim list As New List(Of Resource)
                _resourceNames(rt.Name) = list
                If String.IsNullOrEmpty(rt.DataSourceID) OrElse NamingContainer Is Nothing Then Continue For
                Dim ds As IDataSource = TryCast(NamingContainer.FindControl(rt.DataSourceID), IDataSource)
                If ds Is Nothing Then Continue For
                ds.GetView("").Select(DataSourceSelectArguments.Empty,
                    Sub(rows As IEnumerable)
                        If rows Is Nothing Then Return
                        For Each row As Object In rows
                            Dim k As Object = Field(row, rt.KeyField)
                            If k IsNot Nothing Then list.Add(New Resource(rt.Name, k, Convert.ToString(Field(row, rt.TextField))))
                        Next
                    End Sub)
            Next
        End Sub

        Private Function ResourceText(rt As ResourceType, key As Object) As String
            Dim list As List(Of Resource) = Nothing
            If _resourceNames IsNot Nothing AndAlso _resourceNames.TryGetValue(rt.Name, list) Then
                Dim r As Resource = list.Find(Function(x) Convert.ToString(x.Key) = Convert.ToString(key))
                If r IsNot Nothing Then Return r.Text
            End If
            Return Convert.ToString(key)
        End Function

        ''' <summary>
        ''' After a navigation the page did not answer with Rebind, a DataSourceID is bound again; so is
        ''' a source bound in this request before the page moved SelectedDate or SelectedView.
        ''' </summary>
        Protected Overrides Sub OnPreRender(e As EventArgs)
            If _navigated AndAlso Not _bound AndAlso DataSourceID.Length > 0 Then RequiresDataBinding = True
            If _bound AndAlso _boundRange <> RangeKey() AndAlso (DataSourceID.Length > 0 OrElse DataSource IsNot Nothing) Then DataBind()
            MyBase.OnPreRender(e)
            ViewState("Appointments") = Pack(Appointments)
            If _resourceNames Is Nothing Then _resourceNames = UnpackResources(ViewState("Resources"))
            If _resourceNames Is Nothing Then LoadResourceNames()
            ViewState("Resources") = PackResources(_resourceNames)
        End Sub

        ''' <summary>
        ''' After an insert, update or delete that the page did not answer by binding again, a scheduler bound
        ''' through DataSourceID shows its data as it now stands: the SqlDataSources whose query the page sets
        ''' only when it loads data get back the queries last bound (kept in ViewState).
        ''' </summary>
        Private Sub RebindAfterEdit()
            If _bound OrElse DataSourceID.Length = 0 OrElse NamingContainer Is Nothing Then Return
            For Each sds As SqlDataSource In QuerySources()
                If sds.SelectCommand.Length = 0 Then sds.SelectCommand = VS("Query_" & sds.ID, "")
            Next
            RequiresDataBinding = True
        End Sub

        ''' <summary>The SqlDataSources named by DataSourceID and the resource types.</summary>
        Private Function QuerySources() As List(Of SqlDataSource)
            Dim list As New List(Of SqlDataSource)
            If NamingContainer Is Nothing Then Return list
            Dim ids As New List(Of String) From {DataSourceID}
            For Each rt As ResourceType In _resourceTypes
                ids.Add(rt.DataSourceID)
            Next
            For Each id As String In ids
                Dim sds As SqlDataSource = If(String.IsNullOrEmpty(id), Nothing, TryCast(NamingContainer.FindControl(id), SqlDataSource))
                If sds IsNot Nothing Then list.Add(sds)
            Next
            Return list
        End Function

        ''' <summary>The resource rows as last read, kept in ViewState so a postback that binds nothing still shows them.</summary>
        Private Shared Function PackResources(names As Dictionary(Of String, List(Of Resource))) As ArrayList
            Dim result As New ArrayList()
            For Each kv As KeyValuePair(Of String, List(Of Resource)) In names
                Dim rows As New ArrayList()
                For Each r As Resource In kv.Value
                    rows.Add(New Pair(r.Key, r.Text))
                Next
                result.Add(New Pair(kv.Key, rows))
            Next
            Return result
        End Function

        Private Shared Function UnpackResources(saved As Object) As Dictionary(Of String, List(Of Resource))
            If saved Is Nothing Then Return Nothing
            Dim names As New Dictionary(Of String, List(Of Resource))(StringComparer.OrdinalIgnoreCase)
            For Each p As Pair In CType(saved, ArrayList)
                Dim list As New List(Of Resource)
                For Each row As Pair In CType(p.Second, ArrayList)
                    list.Add(New Resource(CStr(p.First), row.First, CStr(row.Second)))
                Next
                names(CStr(p.First)) = list
            Next
            Return names
        End Function

        Private Shared Function Pack(list As List(Of Appointment)) As ArrayList
            Dim result As New ArrayList()
            For Each a As Appointment In list
                Dim res As New ArrayList()
                For Each r As Resource In a.Resources
                    res.Add(New Triplet(r.Type, r.Key, r.Text))
                Next
                result.Add(New Object() {a.ID, a.Subject, a.Start, a.End, a.AllowEdit, a.ToolTip, a.CssClass, res})
            Next
            Return result
        End Function

        Private Shared Function Unpack(saved As Object) As List(Of Appointment)
            Dim list As New List(Of Appointment)
            If saved Is Nothing Then Return list
            For Each o As Object() In CType(saved, ArrayList)
                Dim a As New Appointment With {.ID = o(0), .Subject = CStr(o(1)), .Start = CDate(o(2)), .End = CDate(o(3)),
                                               .AllowEdit = CBool(o(4)), .ToolTip = CStr(o(5)), .CssClass = CStr(o(6))}
                For Each t As Triplet In CType(o(7), ArrayList)
                    a.Resources.Add(New Resource(CStr(t.First), t.Second, CStr(t.Third)))
                Next
                list.Add(a)
            Next
            Return list
        End Function
#End Region

#Region "Postback"
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            If String.IsNullOrEmpty(eventArgument) Then Return
            Dim colon As Integer = eventArgument.IndexOf(":"c)
            Dim action As String = If(colon < 0, eventArgument, eventArgument.Substring(0, colon)).ToLowerInvariant()
            Dim args As String() = If(colon < 0, New String() {""}, eventArgument.Substring(colon + 1).Split("|"c))
            If action <> "prev" AndAlso action <> "next" AndAlso action <> "today" AndAlso args(0).Length = 0 Then Return
            Select Case action
                Case "prev", "next", "today"
                    Dim d As Date = SelectedDate
                    Dim dir As Integer = If(action = "prev", -1, 1)
                    Select Case True
                        Case action = "today" : d = Date.Today
                        Case SelectedView = SchedulerViewType.MonthView : d = d.AddMonths(dir)
                        Case SelectedView = SchedulerViewType.WeekView : d = d.AddDays(7 * dir)
                        Case Else : d = d.AddDays(dir)
                    End Select
                    SelectedDate = d
                    _navigated = True
                    RaiseEvent NavigationComplete(Me, New SchedulerNavigationCompleteEventArgs(action))
                Case "click"
                    RaiseEvent AppointmentClick(Me, New SchedulerEventArgs(FindAppointment(args(0))))
                Case "delete"
                    Dim a As Appointment = FindAppointment(args(0))
                    _bound = False ' a binding before the edit shows the old data
                    ' Deletion is gated by the appointment's AllowEdit here, whereas Telerik's
                    ' Appointment has a separate AllowDelete. After the event, this stub neither
                    ' reads Cancel nor calls the data source's Delete. Telerik, when bound through
                    ' DataSourceID, runs the data source's delete unless the handler cancels.
                    If AllowDelete AndAlso a.AllowEdit Then RaiseEvent AppointmentDelete(Me, New SchedulerCancelEventArgs(a))
                    RebindAfterEdit()
                Case "update"
                    Dim a As Appointment = FindAppointment(args(0))
                    If Not (AllowEdit AndAlso a.AllowEdit) OrElse args.Length < 3 Then Return
                    Dim m As Appointment = a.CloneAppointment()
                    m.Start = ParseTime(args(1))
                    m.End = ParseTime(args(2))
                    _bound = False ' a binding before the edit shows the old data
                    ' Only the start and end can change in this stub's update, and Cancel is not
                    ' read afterwards. Telerik's edit form can also change the subject and other
                    ' fields, and with DataSourceID it calls the data source's Update unless
                    ' cancelled.
                    RaiseEvent AppointmentUpdate(Me, New AppointmentUpdateEventArgs(a, m))
                    RebindAfterEdit()
                Case "insert"
                    If Not AllowInsert OrElse args.Length < 3 Then Return
                    Dim a As New Appointment With {.Start = ParseTime(args(0)), .End = ParseTime(args(1)), .Subject = args(2)}
                    If args.Length > 3 AndAlso args(3).Length > 0 AndAlso _resourceTypes.Count > 0 Then
                        a.Resources.Add(New Resource(_resourceTypes(0).Name, args(3), args(3)))
                    End If
                    _bound = False ' a binding before the edit shows the old data
                    ' As with delete, no Insert is sent to the data source and Cancel is ignored,
                    ' unlike Telerik's automatic insert through a DataSourceID source.
                    RaiseEvent AppointmentInsert(Me, New SchedulerCancelEventArgs(a))
                    RebindAfterEdit()
            End Select
        End Sub

        ''' <summary>The shown appointment with that ID, or a bare one carrying the posted ID.</summary>
        Private Function FindAppointment(id As String) As Appointment
            Dim a As Appointment = Appointments.Find(Function(x) Convert.ToString(x.ID) = id)
            Return If(a, New Appointment With {.ID = id})
        End Function

        Private Shared Function ParseTime(s As String) As Date
            Dim ticks As Long
            If Long.TryParse(s, ticks) Then Return New Date(ticks)
            Return DateTime.ParseExact(s.Trim(), {"yyyy-MM-dd HH:mm", "yyyy-MM-dd H:mm", "yyyy-MM-ddTHH:mm", "yyyy-MM-dd HH:mm:ss"},
                                       CultureInfo.InvariantCulture, DateTimeStyles.None)
        End Function
#End Region

#Region "Rendering"
        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Private Function PostBack(arg As String) As String
            If Page IsNot Nothing Then Return Page.ClientScript.GetPostBackEventReference(Me, arg)
            Return "__doPostBack('" & UniqueID & "','" & arg & "')"
        End Function

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            If String.IsNullOrEmpty(CssClass) Then writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadScheduler")
            MyBase.AddAttributesToRender(writer)
        End Sub

        ''' <summary>
        ''' This stub renders a plain HTML table and uses prompt() dialogs to edit and insert, while
        ''' Telerik draws hourly time slots, allows drag-and-drop moving and resizing, and opens its
        ''' own inline and advanced edit forms.
        ''' </summary>
        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim rangeStart As Date = VisibleRangeStart, rangeEnd As Date = VisibleRangeEnd
            ' Navigation bar
            writer.Write("<div class=""rsHeader"">")
            For Each nav As String() In {New String() {"prev", "&laquo; Previous"}, New String() {"today", "Today"}, New String() {"next", "Next &raquo;"}}
                writer.Write("<a href=""javascript:void(0)"" class=""rsNav_" & nav(0) & """ onclick=""" &
                             HttpUtility.HtmlAttributeEncode(PostBack(nav(0)) & ";return false;") & """>" & nav(1) & "</a> ")
            Next
            writer.Write("<span class=""rsTitle"">")
            writer.WriteEncodedText(If(SelectedView = SchedulerViewType.DayView, rangeStart.ToString("dddd, d MMMM yyyy"),
                                       rangeStart.ToString("d MMM yyyy") & " - " & rangeEnd.AddDays(-1).ToString("d MMM yyyy")))
            writer.Write("</span></div>")

            ' Rows: the resources of the first type (day/week view), else one row (day/week) or one per week (month)
            Dim rows As New List(Of KeyValuePair(Of String, Resource))
            Dim days As Integer = If(SelectedView = SchedulerViewType.DayView, 1, 7)
            ' Rows follow the first resource type whenever one is declared. Telerik groups by
            ' resource only when GroupBy names a resource type.
            If SelectedView <> SchedulerViewType.MonthView AndAlso _resourceTypes.Count > 0 Then
                If _resourceNames Is Nothing Then LoadResourceNames()
                For Each r As Resource In _resourceNames(_resourceTypes(0).Name)
                    rows.Add(New KeyValuePair(Of String, Resource)(r.Text, r))
                Next
            End If
            Dim weeks As Integer = If(SelectedView = SchedulerViewType.MonthView, CInt((rangeEnd - rangeStart).TotalDays) \ 7, 1)

            writer.Write("<table class=""rsContent"" border=""1"" cellspacing=""0"" cellpadding=""2"" style=""width:100%;border-collapse:collapse"">")
            writer.Write("<tr>")
            If rows.Count > 0 Then writer.Write("<th></th>")
            For i As Integer = 0 To days - 1
                writer.Write("<th>")
                writer.WriteEncodedText(rangeStart.AddDays(i).ToString(If(SelectedView = SchedulerViewType.MonthView, "dddd", "ddd d MMM")))
                writer.Write("</th>")
            Next
            writer.Write("</tr>")
            If rows.Count = 0 Then
                For w As Integer = 0 To weeks - 1
                    writer.Write("<tr>")
                    For i As Integer = 0 To days - 1
                        RenderDay(writer, rangeStart.AddDays(w * 7 + i), Nothing)
                    Next
                    writer.Write("</tr>")
                Next
            Else
                For Each row As KeyValuePair(Of String, Resource) In rows
                    writer.Write("<tr><th class=""rsResource"">")
                    writer.WriteEncodedText(row.Key)
                    writer.Write("</th>")
                    For i As Integer = 0 To days - 1
                        RenderDay(writer, rangeStart.AddDays(i), row.Value)
                    Next
                    writer.Write("</tr>")
                Next
            End If
            writer.Write("</table>")
        End Sub

        ''' <summary>One cell: the appointments overlapping that day (and resource), and an insert link.</summary>
        Private Sub RenderDay(writer As HtmlTextWriter, day As Date, resource As Resource)
            writer.Write("<td class=""rsCell"" style=""vertical-align:top"">")
            If SelectedView = SchedulerViewType.MonthView Then writer.Write("<div class=""rsDateHeader"">" & day.Day & "</div>")
            writer.Write(If(OverflowBehavior = OverflowBehavior.Auto, "<div class=""rsCellContent"" style=""max-height:200px;overflow:auto"">", "<div class=""rsCellContent"">"))
            For Each a As Appointment In Appointments
                If a.End <= day OrElse a.Start >= day.AddDays(1) Then Continue For
                If resource IsNot Nothing Then
                    Dim r As Resource = a.Resources.GetResourceByType(resource.Type)
                    If r Is Nothing OrElse Convert.ToString(r.Key) <> Convert.ToString(resource.Key) Then Continue For
                End If
                Dim id As String = Convert.ToString(a.ID)
                writer.Write("<div class=""rsApt " & HttpUtility.HtmlAttributeEncode(a.CssClass) & """ title=""" & HttpUtility.HtmlAttributeEncode(a.ToolTip) & """>")
                Dim click As String = If(OnClientAppointmentClick.Length = 0, PostBack("click:" & id),
                    OnClientAppointmentClick & "(this,{get_appointment:function(){return {get_id:function(){return '" & HttpUtility.JavaScriptStringEncode(id) & "';}};}})")
                writer.Write("<a href=""javascript:void(0)"" onclick=""" & HttpUtility.HtmlAttributeEncode(click & ";return false;") & """>")
                writer.WriteEncodedText(a.Start.ToString("HH:mm") & "-" & a.End.ToString("HH:mm") & " " & a.Subject)
                writer.Write("</a>")
                If AllowEdit AndAlso a.AllowEdit Then
                    Dim js As String = "var s=prompt('Start (yyyy-MM-dd HH:mm)','" & a.Start.ToString("yyyy-MM-dd HH:mm") & "');if(s==null)return false;" &
                                       "var e=prompt('End (yyyy-MM-dd HH:mm)','" & a.End.ToString("yyyy-MM-dd HH:mm") & "');if(e==null)return false;" &
                                       PostBack("update:" & id & "|_S_|_E_").Replace("'update:" & id & "|_S_|_E_'", "'update:" & id & "|'+s+'|'+e") & ";return false;"
                    writer.Write(" <a href=""javascript:void(0)"" class=""rsAptEdit"" onclick=""" & HttpUtility.HtmlAttributeEncode(js) & """>edit</a>")
                End If
                If AllowDelete AndAlso a.AllowEdit Then
                    Dim js As String = "if(confirm('Delete this appointment?'))" & PostBack("delete:" & id) & ";return false;"
                    writer.Write(" <a href=""javascript:void(0)"" class=""rsAptDelete"" onclick=""" & HttpUtility.HtmlAttributeEncode(js) & """>&times;</a>")
                End If
                writer.Write("</div>")
            Next
            writer.Write("</div>")
            If AllowInsert Then
                ' A new appointment here always starts at DayStartTime and lasts one hour, with
                ' only the subject prompted. Telerik lets the user pick the time slot and fill in
                ' its insert form.
                Dim st As Date = day.Add(DayStartTime)
                Dim arg As String = "insert:" & st.Ticks & "|" & st.AddHours(1).Ticks & "|_T_|" & If(resource Is Nothing, "", Convert.ToString(resource.Key))
                Dim js As String = "var t=prompt('Subject','');if(t==null)return false;t=t.replace(/\|/g,' ');" &
                                   PostBack(arg).Replace("|_T_|", "|'+t+'|") & ";return false;"
                writer.Write("<a href=""javascript:void(0)"" class=""rsAptInsert"" onclick=""" & HttpUtility.HtmlAttributeEncode(js) & """>+</a>")
            End If
            writer.Write("</td>")
        End Sub
#End Region

    End Class

End Namespace
