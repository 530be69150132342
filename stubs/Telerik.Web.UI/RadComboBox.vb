' Stand-in for Telerik.Web.UI.RadComboBox and RadComboBoxItem: a plain HTML select bound to a data source.
Namespace Telerik.Web.UI

    ''' <summary>One entry of a RadComboBox.</summary>
    Public Class RadComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub

        Public Property Text As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>The entries of a RadComboBox.</summary>
    Public Class RadComboBoxItemCollection
        Inherits ObjectModel.Collection(Of RadComboBoxItem)
    End Class

    ''' <summary>
    ''' Carries no data in this stub, whereas Telerik's event arguments expose the new and old text
    ''' and value of the choice.
    ''' </summary>
    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A drop-down list. DataBind adds one item per data row (DataTextField, DataValueField); the items
    ''' and the chosen value survive postbacks in ViewState. A changed choice raises SelectedIndexChanged.
    ''' </summary>
    <ToolboxData("<{0}:RadComboBox runat=""server"" />")>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadComboBox
        Inherits DataBoundControl
        Implements IPostBackDataHandler

        Private ReadOnly _items As New RadComboBoxItemCollection()

        Public Event SelectedIndexChanged As EventHandler(Of RadComboBoxSelectedIndexChangedEventArgs)

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Items As RadComboBoxItemCollection
            Get
                Return _items
            End Get
        End Property

        Public Property DataTextField As String
            Get
                Return If(CStr(ViewState("DataTextField")), "")
            End Get
            Set(value As String)
                ViewState("DataTextField") = value
            End Set
        End Property

        Public Property DataValueField As String
            Get
                Return If(CStr(ViewState("DataValueField")), "")
            End Get
            Set(value As String)
                ViewState("DataValueField") = value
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

        ''' <summary>Index of the chosen item: the first whose value is the chosen value, else 0 (-1 when empty).</summary>
        <Browsable(False)>
        Public Property SelectedIndex As Integer
            Get
                Dim v As String = CStr(ViewState("SelectedValue"))
                If v IsNot Nothing Then
                    For i As Integer = 0 To _items.Count - 1
                        If _items(i).Value = v Then Return i
                    Next
                End If
                Return If(_items.Count > 0, 0, -1)
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso value < _items.Count Then ViewState("SelectedValue") = _items(value).Value Else ViewState.Remove("SelectedValue")
            End Set
        End Property

        ''' <summary>Value of the chosen item ("" when there is none). Setting it chooses the item with that value.</summary>
        <Browsable(False)>
        Public Property SelectedValue As String
            Get
                Dim i As Integer = SelectedIndex
                Return If(i >= 0, _items(i).Value, "")
            End Get
            Set(value As String)
                ViewState("SelectedValue") = value
            End Set
        End Property

        Protected Overrides Sub PerformDataBinding(data As IEnumerable)
            MyBase.PerformDataBinding(data)
            If data Is Nothing Then Return
            ' Bound items always replace the current ones, because this stub has no
            ' AppendDataBoundItems; Telerik's control offers that property to keep the items
            ' declared in markup.
            _items.Clear()
            For Each item As Object In data
                Dim text As String = If(DataTextField.Length > 0, Convert.ToString(DataBinder.GetPropertyValue(item, DataTextField)), Convert.ToString(item))
                Dim value As String = If(DataValueField.Length > 0, Convert.ToString(DataBinder.GetPropertyValue(item, DataValueField)), text)
                _items.Add(New RadComboBoxItem(text, value))
            Next
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim list As New ArrayList()
            For Each it As RadComboBoxItem In _items
                list.Add(New Pair(it.Text, it.Value))
            Next
            Return New Pair(MyBase.SaveViewState(), list)
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = TryCast(savedState, Pair)
            If p Is Nothing Then
                MyBase.LoadViewState(savedState)
                Return
            End If
            MyBase.LoadViewState(p.First)
            _items.Clear()
            For Each it As Pair In CType(p.Second, ArrayList)
                _items.Add(New RadComboBoxItem(CStr(it.First), CStr(it.Second)))
            Next
        End Sub

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Select
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If AutoPostBack AndAlso Page IsNot Nothing Then
                writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
            End If
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim sel As Integer = SelectedIndex
            For i As Integer = 0 To _items.Count - 1
                writer.AddAttribute(HtmlTextWriterAttribute.Value, _items(i).Value)
                If i = sel Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(_items(i).Text)
                writer.RenderEndTag()
            Next
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing OrElse posted = SelectedValue Then Return False
            SelectedValue = posted
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs())
        End Sub
    End Class

End Namespace
