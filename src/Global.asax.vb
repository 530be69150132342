Imports System.Data
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.WebControls

' Application start: loads the module settings that the pages read (InitModule: log folder,
' AppSettings lookups and the user-defined field mappings) once, as Init.ashx does on demand.
Public Class [Global]
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim sError As String = ""
        sqlFAMgmtFunctions.InitModule(sError)
    End Sub

    ' Mono's page compiler cannot bind a markup control with the ID PreviousPage: the pager
    ' link of that name shadows Page.PreviousPage and the compiler's property lookup finds both.
    ' The pages' markup therefore holds a placeholder (phPreviousPage) inside the pager panel,
    ' and the link is created here at Init and handed to the page's PreviousPage member, so
    ' DGPaging finds it by ID and the page's PreviousPage_Click handler stays wired.
    Sub Application_PreRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs)
        Dim pg As Page = TryCast(Context.Handler, Page)
        If pg IsNot Nothing Then
            AddHandler pg.Init, AddressOf AddPreviousPageLink
            AddHandler pg.Init, AddressOf HookPageControls
        End If
    End Sub

    Private Shared Sub AddPreviousPageLink(ByVal sender As Object, ByVal e As EventArgs)
        Dim pg As Page = DirectCast(sender, Page)
        Dim holder As Control = pg.FindControl("phPreviousPage")
        If holder Is Nothing Then Exit Sub
        Dim t As Type = pg.GetType()
        While t IsNot Nothing AndAlso t IsNot GetType(Page)
            Dim prop As PropertyInfo = t.GetProperty("PreviousPage", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If prop IsNot Nothing AndAlso prop.PropertyType Is GetType(LinkButton) AndAlso prop.CanWrite Then
                Dim lnk As New LinkButton()
                lnk.ID = "PreviousPage"
                lnk.Text = "Prev"
                holder.Controls.Add(lnk)
                prop.SetValue(pg, lnk, Nothing)
                Exit Sub
            End If
            t = t.BaseType
        End While
    End Sub

    ' Mono's BoundColumn reads its DataField through DataBinder.Eval, which takes "." and "[" as
    ' a path and refuses a blank name; the timeline grids name their generated columns with
    ' link HTML (".aspx", "../images/..."). For grids that generate all their columns from a
    ' DataTable, each data cell is therefore filled from the column at its own index.
    ' Mono's HtmlTextWriter also indents the line break that a multi-line TextBox writes before
    ' its text: inside a server-side table row the box then holds a tab, which posts back as
    ' text and grows on each postback. The cell of such a box renders its children unindented.
    Private Shared Sub HookPageControls(ByVal sender As Object, ByVal e As EventArgs)
        HookControls(DirectCast(sender, Control))
    End Sub

    Private Shared Sub HookControls(ByVal parent As Control)
        For Each child As Control In parent.Controls
            Dim dg As DataGrid = TryCast(child, DataGrid)
            If dg IsNot Nothing AndAlso dg.AutoGenerateColumns AndAlso dg.Columns.Count = 0 Then
                AddHandler dg.ItemCreated, AddressOf GeneratedGridItemCreated
            ElseIf TypeOf parent Is HtmlControls.HtmlTableCell AndAlso TypeOf child Is TextBox AndAlso DirectCast(child, TextBox).TextMode = TextBoxMode.MultiLine Then
                parent.SetRenderMethodDelegate(AddressOf RenderUnindented)
            ElseIf child.HasControls() Then
                HookControls(child)
            End If
        Next
    End Sub

    Private Shared Sub RenderUnindented(ByVal writer As HtmlTextWriter, ByVal container As Control)
        Dim indent As Integer = writer.Indent
        writer.Indent = 0
        For Each c As Control In container.Controls
            c.RenderControl(writer)
        Next
        writer.Indent = indent
    End Sub

    Private Shared Sub GeneratedGridItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem
            Case Else
                Exit Sub
        End Select
        Dim row As DataRowView = TryCast(e.Item.DataItem, DataRowView)
        If row Is Nothing Then Exit Sub
        For i As Integer = 0 To Math.Min(e.Item.Cells.Count, row.Row.Table.Columns.Count) - 1
            Dim ordinal As Integer = i
            Dim cell As New TableCell()
            AddHandler cell.DataBinding, Sub(s As Object, a As EventArgs)
                                             Dim c As TableCell = DirectCast(s, TableCell)
                                             Dim item As DataGridItem = DirectCast(c.NamingContainer, DataGridItem)
                                             Dim v As Object = DirectCast(item.DataItem, DataRowView).Row(ordinal)
                                             Dim text As String = If(IsDBNull(v) OrElse v Is Nothing, "", v.ToString())
                                             c.Text = If(text <> "", text, "&nbsp;")
                                         End Sub
            e.Item.Cells.RemoveAt(i)
            e.Item.Cells.AddAt(i, cell)
        Next
    End Sub
End Class
