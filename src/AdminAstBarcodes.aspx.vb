' Shows every asset with a barcode print quantity above zero in a sortable grid, with an edit
' popup link and a formatted barcode ID on each row. On first load, Page_Load reads the sort field
' and direction from the query string, checks them, keeps them in ViewState and calls GenGrid.
' GenGrid builds its query from those ViewState values. Header clicks, Refresh and Clear all
' change or reuse that state and then call GenGrid again. Print passes the same sort on to the
' report page.
Imports System.Data.SqlClient

Public Class AdminAstBarcodes
    Inherits System.Web.UI.Page
    
    ''' <summary>
    ''' Holds triples of key, header text and SQL column; the third item of each triple is what
    ''' sorting uses.
    ''' </summary>
    Dim FieldData() As String = {"Asset ID", "Asset ID", "tblFAAssets.AssetID", _
                "Asset", "Asset", "tblFAAssets.Asset", _
                "Facility", "Facility", "tblFAFacilities.Facility", _
                "BarcodePrintQty", "Print Qty", "tblFAAssets.BarcodePrintQty"}

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SqlConnection1.ConnectionString = ConnStr

        If Not IsPostBack Then
            SaveReferrer(ViewState)
            ' Only a column listed in FieldData is accepted, because this value is later joined
            ' into the ORDER BY text; anything else falls back to AssetID.
            If Len(Request.QueryString("SF")) > 0 AndAlso IsSortField(Request.QueryString("SF")) Then
                ViewState("SF") = Request.QueryString("SF")
            Else
                ViewState("SF") = "tblFAAssets.AssetID"
            End If
            ' The direction is accepted in any letter case but stored uppercased, which is the
            ' form the header arrows and the toggle compare against.
            If Len(Request.QueryString("SD")) > 0 AndAlso (UCase(Request.QueryString("SD")) = "ASC" OrElse UCase(Request.QueryString("SD")) = "DESC") Then
                ViewState("SD") = UCase(Request.QueryString("SD"))
            Else
                ViewState("SD") = "ASC"
            End If
            GenGrid()
        End If
    End Sub

    Private Function IsSortField(ByVal Field As String) As Boolean
        Dim i As Integer
        ' Steps over indexes 2, 5, 8 and 11, the SQL-column entry of each triple.
        For i = 2 To UBound(FieldData) Step 3
            If FieldData(i) = Field Then Return True
        Next
        Return False
    End Function

    Private Sub GenGrid()
        Dim DS As New DataSet
        Dim DA As SqlDataAdapter
        Dim sql As String
        Dim i As Integer
        Dim CMD As SqlCommand

        sql = "SELECT tblFAAssets.AssetID, tblFAAssets.Asset, tblFAFacilities.Facility, tblFAAssets.BarcodePrintQty " _
            & "FROM tblFAAssets " _
            & "LEFT OUTER JOIN tblFAFacilities ON tblFAAssets.FacilityID = tblFAFacilities.FacilityID " _
            & "WHERE tblFAAssets.BarcodePrintQty>0 " _
            & "ORDER BY " & ViewState("SF") & " " & ViewState("SD")

        CMD = New SqlCommand(sql, SqlConnection1)
        DA = New SqlDataAdapter(CMD)
        DS.Tables.Add(New DataTable("tblFAAssets"))
        ' These columns are added before Fill so they come first in the grid, ahead of the columns
        ' Fill appends from the query.
        DS.Tables(0).Columns.Add(New DataColumn(" "))  'Edit link column
        DS.Tables(0).Columns.Add(New DataColumn("Asset ID"))
        DA.Fill(DS.Tables(0))

        For i = 0 To DS.Tables(0).Rows.Count - 1
            DS.Tables(0).Rows(i).Item(0) = JSPopupWindowHTML("AssetEdit.aspx?AstID=" & DS.Tables(0).Rows(i).Item("AssetID"), "AstEdit" & DS.Tables(0).Rows(i).Item("AssetID"), "Edit", 700, 600, True, True)
            ' For example, AssetID 42 becomes "A000042" followed by the GenAstChkSum result.
            DS.Tables(0).Rows(i).Item("Asset ID") = "A" & Format(CInt(DS.Tables(0).Rows(i).Item("AssetID")), "000000") & _
                    GenAstChkSum(CInt(DS.Tables(0).Rows(i).Item("AssetID")))
        Next
        ' The raw AssetID column is removed after use, so the grid shows only the formatted ID.
        DS.Tables(0).Columns.Remove("AssetID")
        DataGrid1.DataSource = DS
        DataGrid1.DataBind()
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim Z As Integer
        Dim Title As String
        Dim LB As LinkButton
        Dim SortField As String
        SortField = ViewState("SF")

        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' Starts at 1, skipping the edit-link column.
                For Z = 1 To e.Item.Cells.Count - 1
                    LB = CType(e.Item.Cells(Z).Controls(0), LinkButton)
                    Title = ConvField2Search(LB.Text, FieldData)
                    LB.Text = ConvField2Display(LB.Text, FieldData)
                    ' Only the currently sorted column gets an arrow; Replace strips the opposite
                    ' arrow before the current one is appended.
                    If Title = SortField Then
                        If ViewState("SD") = "DESC" Then
                            LB.Text = Replace(LB.Text, imgAsc, "") & imgDesc
                        Else
                            LB.Text = Replace(LB.Text, imgDesc, "") & imgAsc
                        End If
                    End If
                Next
            Case ListItemType.Item, ListItemType.AlternatingItem
                'Look to see if first cell starts with span all command
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    'If starts with SPANALL, remove it, do colspan
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    ' Mid from position 8 drops the seven SPANALL characters. RemoveAt(1) is
                    ' called Count-1 times because each removal shifts the next cell into index 1.
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    'Remove other cells
                    For Z = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim sort As String = e.SortExpression
        If sort = "Cmd" Then Exit Sub  'Add new link
        sort = ConvField2Search(sort, FieldData)
        ' A newly chosen column starts ascending, while clicking the current column again flips
        ' its direction.
        If sort <> ViewState("SF") Then
            ViewState("SF") = sort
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
        ' Carries the current sort so the report lists rows in the same order as the grid.
        Response.Redirect("AdminAstBarcodeReport.aspx?SF=" & ViewState("SF") & "&SD=" & ViewState("SD"), True)
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' The grid is rebuilt afterwards, and its WHERE clause then hides any row whose quantity
        ' is no longer above zero.
        ClearAllAstBarcodePrintQty()
        GenGrid()
    End Sub
End Class
