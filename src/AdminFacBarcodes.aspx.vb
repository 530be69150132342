' Lists the facilities whose barcode print quantity is above zero in a sortable grid, each row
' with an Edit link and its formatted facility ID. The sort field and direction live in ViewState
' under "SF" and "SD". They are seeded from the query string on first load and changed by header
' clicks. Both are carried into the edit links and the print redirect so those pages use the same
' order. GenGrid re-queries and rebinds after every sort, refresh or clear, and the item-bound
' handler marks the active sort column in the header.
Imports System.Web.UI.WebControls
Public Class AdminFacBarcodes
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents btnClear As System.Web.UI.WebControls.Button
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Entries come in threes; the third entry of each is a column expression that can go into
    ''' ORDER BY, and the first triple's matches the default sort field so the header check can
    ''' recognise it.
    ''' </summary>
    Private FieldData() As String = _
            {"Facility ID", "Facility ID", "tblFAFacilities.FacilityID", _
             "BarcodePrintQty", "Print Qty", "BarcodePrintQty"}
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SqlConnection1.ConnectionString = ConnStr
        If Not IsPostBack Then
            sqlFAMgmtFunctions.SaveReferrer(ViewState)
            If Len(Request.QueryString("SF")) > 0 Then
                ViewState("SF") = Request.QueryString("SF")
            Else
                ViewState("SF") = "tblFAFacilities.FacilityID"
            End If
            If Len(Request.QueryString("SD")) > 0 Then
                ' Upper-casing here lets the handlers' comparisons with "DESC" and "ASC" work
                ' whatever case the query string used.
                ViewState("SD") = UCase(Request.QueryString("SD"))
            Else
                ViewState("SD") = "ASC"
            End If
            GenGrid()
        End If
    End Sub

    Private Sub GenGrid()
        Dim MyDataSet As New DataSet
        Dim RowNdx As Integer
        Dim SortFld As String = CStr(ViewState("SF"))
        ' The sort field is spliced into the SQL text, so only identifier-like values such as
        ' "tblFAFacilities.FacilityID" pass; anything else falls back to the facility ID, and the
        ' direction can only be ASC or DESC.
        If SortFld Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(SortFld, "^[A-Za-z_][A-Za-z0-9_.]*$") Then
            SortFld = "tblFAFacilities.FacilityID"
        End If
        Dim SortDir As String = "ASC"
        If UCase(CStr(ViewState("SD"))) = "DESC" Then SortDir = "DESC"
        Dim SQLCommand As String = "SELECT FacilityID, Facility, Location, BarcodePrintQty FROM tblFAFacilities WHERE BarcodePrintQty > 0 " & _
                    "ORDER BY " & SortFld & " " & SortDir
        Dim myCommand As New System.Data.SqlClient.SqlCommand(SQLCommand, SqlConnection1)
        Dim MyDA As New System.Data.SqlClient.SqlDataAdapter(myCommand)
        MyDataSet.Tables.Add(New DataTable("tblFAFacilities"))
        ' Adding these two columns before Fill puts them first in the grid, because Fill appends
        ' the query's columns after them; the blank-named column holds the Edit link.
        MyDataSet.Tables(0).Columns.Add(New DataColumn(" "))
        MyDataSet.Tables(0).Columns.Add(New DataColumn("Facility ID"))
        MyDA.Fill(MyDataSet.Tables(0))
        For RowNdx = 0 To MyDataSet.Tables(0).Rows.Count - 1
            ' Each query value is URL-encoded, then the whole URL is attribute-encoded for the
            ' href, carrying the current sort to the edit page.
            MyDataSet.Tables(0).Rows(RowNdx).Item(0) = "<A HREF='" & System.Web.HttpUtility.HtmlAttributeEncode("AdminFacilityEdit.aspx?FID=" & _
                        System.Web.HttpUtility.UrlEncode(CStr(MyDataSet.Tables(0).Rows(RowNdx).Item("FacilityID"))) & _
                        "&SF=" & System.Web.HttpUtility.UrlEncode(CStr(ViewState("SF"))) & _
                        "&SD=" & System.Web.HttpUtility.UrlEncode(CStr(ViewState("SD")))) & "'>Edit</A>"
            ' FacilityID 42 gives "F000042" followed by its check characters; IDs above 999999
            ' keep all their digits.
            MyDataSet.Tables(0).Rows(RowNdx).Item("Facility ID") = "F" & Format(CInt(MyDataSet.Tables(0).Rows(RowNdx).Item("FacilityID")), "000000") & sqlFAMgmtFunctions.GenFacChkSum(CInt(MyDataSet.Tables(0).Rows(RowNdx).Item("FacilityID")))
        Next
        ' The raw ID is needed inside the loop, so it is removed only afterwards, leaving just the
        ' formatted column visible.
        MyDataSet.Tables(0).Columns.Remove("FacilityID")
        DataGrid1.DataSource = MyDataSet
        DataGrid1.DataBind()
    End Sub

    Private Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim Ndx As Integer
        Dim FldHdr As String
        Dim FldCur As String = ViewState("SF")
        Dim l As LinkButton
        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' Starting at 1 skips the Edit column; the cast requires each header cell's first
                ' control to be the sort LinkButton.
                For Ndx = 1 To e.Item.Cells.Count - 1
                    l = CType(e.Item.Cells(Ndx).Controls(0), LinkButton)
                    FldHdr = ConvField2Search(l.Text, FieldData)
                    l.Text = ConvField2Display(l.Text, FieldData)
                    If FldHdr = FldCur Then
                        If ViewState("SD") = "DESC" Then
                            ' Stripping the opposite arrow before appending keeps only one arrow
                            ' on the active column.
                            l.Text = Replace(l.Text, imgAsc, "") & imgDesc
                        Else
                            l.Text = Replace(l.Text, imgDesc, "") & imgAsc
                        End If
                    End If
                Next
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' A first cell starting with "SPANALL" marks a full-width row: Mid from 8 drops
                ' the seven-character marker, and RemoveAt(1) repeated Count-1 times (the bound is
                ' read once) leaves only that cell.
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For Ndx = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim NewFld As String = e.SortExpression
        If NewFld = "Cmd" Then Exit Sub
        NewFld = ConvField2Search(NewFld, FieldData)
        ' A different column starts ascending; clicking the current column again flips the
        ' direction.
        If NewFld <> ViewState("SF") Then
            ViewState("SF") = NewFld
            ViewState("SD") = "ASC"
        Else
            If ViewState("SD") = "ASC" Then
                ViewState("SD") = "DESC"
            Else
                ViewState("SD") = "ASC"
            End If
        End If
        GenGrid()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Passing the sort lets the report list barcodes in the same order; True ends this
        ' response at once.
        Response.Redirect("AdminFacBarcodeReport.aspx?SF=" & System.Web.HttpUtility.UrlEncode(CStr(ViewState("SF"))) & _
            "&SD=" & System.Web.HttpUtility.UrlEncode(CStr(ViewState("SD"))), True)
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ClearAllFacBarcodePrintQty()
        ' Rebinding after the clear re-reads the table, so the grid shows whichever facilities
        ' still have a quantity above zero.
        GenGrid()
    End Sub

End Class
