' Stand-in for iControls.iDropDownList: a DropDownList that fills itself from the database (Populate).
Namespace iControls

    ''' <summary>A DropDownList filled by Populate from SQLString, else from the tblFALookup entries of LookupCat.</summary>
    <ToolboxData("<{0}:iDropDownList runat=""server"" />")>
    Public Class iDropDownList
        Inherits DropDownList

        ''' <summary>SQL Server connection string; empty means the "FacAssetMgmt" connection string. Kept out of the page state.</summary>
        Public Property ConnectionString As String = ""

        ''' <summary>Query giving the items (value and text columns).</summary>
        Public Property SQLString As String
            Get
                Return If(CStr(ViewState("SQLString")), "")
            End Get
            Set(value As String)
                ViewState("SQLString") = value
            End Set
        End Property

        ''' <summary>tblFALookup category used when SQLString is empty.</summary>
        Public Property LookupCat As String
            Get
                Return If(CStr(ViewState("LookupCat")), "")
            End Get
            Set(value As String)
                ViewState("LookupCat") = value
            End Set
        End Property

        Private pendingValue As String

        ''' <summary>A value set while the list is still empty is kept until Populate brings its item.</summary>
        Public Overrides Property SelectedValue As String
            Get
                Return MyBase.SelectedValue
            End Get
            Set(value As String)
                If Items.Count = 0 Then pendingValue = value
                MyBase.SelectedValue = value
            End Set
        End Property

        ''' <summary>Replaces the items with the rows of the query, after a blank item when AddBlank, and selects a value set before.</summary>
        Public Sub Populate(AddBlank As Boolean, Optional BlankText As String = "", Optional BlankValue As String = "")
            ListPopulator.Fill(Me, ConnectionString, SQLString, LookupCat, AddBlank, BlankText, BlankValue)
            If pendingValue IsNot Nothing AndAlso Items.FindByValue(pendingValue) IsNot Nothing Then MyBase.SelectedValue = pendingValue
            pendingValue = Nothing
        End Sub
    End Class

    ''' <summary>A RadioButtonList filled by Populate like iDropDownList.</summary>
    <ToolboxData("<{0}:iRadioButtonList runat=""server"" />")>
    Public Class iRadioButtonList
        Inherits RadioButtonList

        Public Property ConnectionString As String = ""

        Public Property SQLString As String
            Get
                Return If(CStr(ViewState("SQLString")), "")
            End Get
            Set(value As String)
                ViewState("SQLString") = value
            End Set
        End Property

        Public Property LookupCat As String
            Get
                Return If(CStr(ViewState("LookupCat")), "")
            End Get
            Set(value As String)
                ViewState("LookupCat") = value
            End Set
        End Property

        Public Sub Populate(AddBlank As Boolean, Optional BlankText As String = "", Optional BlankValue As String = "")
            ListPopulator.Fill(Me, ConnectionString, SQLString, LookupCat, AddBlank, BlankText, BlankValue)
        End Sub
    End Class

    ''' <summary>A CheckBoxList filled by Populate like iDropDownList, with the checked items at hand.</summary>
    <ToolboxData("<{0}:iCheckBoxList runat=""server"" />")>
    Public Class iCheckBoxList
        Inherits CheckBoxList

        Public Property ConnectionString As String = ""

        Public Property SQLString As String
            Get
                Return If(CStr(ViewState("SQLString")), "")
            End Get
            Set(value As String)
                ViewState("SQLString") = value
            End Set
        End Property

        Public Property LookupCat As String
            Get
                Return If(CStr(ViewState("LookupCat")), "")
            End Get
            Set(value As String)
                ViewState("LookupCat") = value
            End Set
        End Property

        Public Sub Populate(AddBlank As Boolean, Optional BlankText As String = "", Optional BlankValue As String = "")
            ListPopulator.Fill(Me, ConnectionString, SQLString, LookupCat, AddBlank, BlankText, BlankValue)
        End Sub

        ''' <summary>The checked items, in list order.</summary>
        <Browsable(False)>
        Public ReadOnly Property SelectedItems As List(Of ListItem)
            Get
                Dim result As New List(Of ListItem)
                For Each li As ListItem In Items
                    If li.Selected Then result.Add(li)
                Next
                Return result
            End Get
        End Property

        ''' <summary>How many items are checked.</summary>
        Public Function SelectedCount() As Integer
            Return SelectedItems.Count
        End Function
    End Class

End Namespace
