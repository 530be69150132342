' Lists fixed assets in a sortable, filterable grid for administrators, with links to add, edit or
' view each asset's loan history. Page_Load fills the type and status dropdowns and reads the
' starting sort from the query string once; after that, ViewState keys SF (sort column) and SD
' (direction) persist across postbacks. Every path, whether first load, sort, refresh or filter
' change, ends in GenGrid, which queries, reshapes and binds the rows. DataGrid1_ItemDataBound
' then merges the add row across the grid and marks the sorted header.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class AdminAssetMain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fifteen strings read as five triples, the third of each naming a tblFAAssets column; the
    ''' array is passed to ConvField2Search and ConvField2Display to map header text.
    ''' </summary>
    Dim FieldData() As String = {"Description", "Type", "tblFAAssets.AssetType", "AssetQty", "Qty", "tblFAAssets.AssetQty", "Status", "Status", "tblFAAssets.AssetStatus", "Details", "Details", "tblFAAssets.Details", "Asset ID", "Asset ID", "tblFAAssets.AssetID"}

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' InitializeComponent creates a fresh connection on every request, so its string must be
        ' set on postbacks too.
        SqlConnection1.ConnectionString = ConnStr
        If Not Page.IsPostBack Then
            cmbAstStatus.ConnectionString = ConnStr
            cmbAstStatus.Populate(True, "All", "")
            cmbAstType.ConnectionString = ConnStr
            cmbAstType.Populate(True, "All", "")
            ViewState("SF") = IIf(Len(Request.QueryString("SF")) > 0, Request.QueryString("SF"), "Asset")
            ViewState("SD") = IIf(Len(Request.QueryString("SD")) > 0, Request.QueryString("SD"), "ASC")
            ' SF is joined into the ORDER BY text, so only letters, digits, underscores and dots
            ' pass; anything else falls back to Asset. SD is forced to exactly ASC or DESC.
            If Not Regex.IsMatch(CStr(ViewState("SF")), "^[A-Za-z0-9_.]+$") Then ViewState("SF") = "Asset"
            ViewState("SD") = IIf(UCase(CStr(ViewState("SD"))) = "DESC", "DESC", "ASC")
            GenGrid()
        End If
    End Sub

    Private Sub GenGrid()
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet
        Dim DR As DataRow
        Dim intRow As Integer
        Dim cmd As SqlCommand
        Dim SQL As String
        Dim strFilter

        ' GenGrid treats an empty SelectedValue as no filter, so each clause is added only when
        ' its dropdown has a value.
        strFilter = IIf(Len(cmbAstType.SelectedValue) > 0, "AND (tblFAAssets.AssetType=@AssetType) ", "") &
                    IIf(Len(cmbAstStatus.SelectedValue) > 0, "AND (tblFAAssets.AssetStatus=@AssetStatus) ", "")

        ' Drops the leading "AND " (four characters). With both filters set, the text becomes
        ' "(…AssetType…) AND (…AssetStatus…) ".
        strFilter = Mid(strFilter, 5)

        SQL = "SELECT tblFAAssets.AssetID, tblFAAssets.Asset, vwFAAstTypes.Description, tblFAFacilities.Facility, tblFAAssets.AssetQty, vwFAAstStatus.Description AS Status, tblFAAssets.Details FROM tblFAAssets LEFT OUTER JOIN vwFAAstStatus ON tblFAAssets.AssetStatus = vwFAAstStatus.LookupKey LEFT OUTER JOIN tblFAFacilities ON tblFAAssets.FacilityID = tblFAFacilities.FacilityID LEFT OUTER JOIN vwFAAstTypes ON tblFAAssets.AssetType = vwFAAstTypes.LookupKey " &
              IIf(Len(strFilter) > 0, "WHERE " & strFilter, "") &
              "ORDER BY " & ViewState("SF") & " " & ViewState("SD")
        cmd = New SqlCommand(SQL, SqlConnection1)
        ' Both parameters are added whichever clauses strFilter holds.
        cmd.Parameters.AddWithValue("@AssetType", cmbAstType.SelectedValue)
        cmd.Parameters.AddWithValue("@AssetStatus", cmbAstStatus.SelectedValue)

        DA = New SqlDataAdapter(cmd)

        DS.Tables.Add(New DataTable("tblFAAssets"))
        DS.Tables(0).Columns.Add(New DataColumn(" "))
        DS.Tables(0).Columns.Add(New DataColumn("Asset ID"))

        ' A row is inserted before Fill, so it stays at index 0. Its SPANALL prefix tells
        ' ItemDataBound to spread it across the grid.
        DR = DS.Tables(0).NewRow()
        ' AssetEdit opens in a popup that closes itself after saving, so the list stays open.
        DR(0) = "SPANALL<IMG SRC='../images/plus.gif'>" & JSPopupWindowHTML("AssetEdit.aspx", "AstEdit", "Add New Asset", 700, 600, True, True)
        DS.Tables(0).Rows.Add(DR)
        DR = Nothing

        DA.Fill(DS.Tables(0))

        ' Starts at 1 to skip the add row, which has no AssetID.
        For intRow = 1 To DS.Tables(0).Rows.Count - 1
            DS.Tables(0).Rows(intRow)(0) = JSPopupWindowHTML("AssetEdit.aspx?AstID=" & DS.Tables(0).Rows(intRow)("AssetID"), "AstEdit" & DS.Tables(0).Rows(intRow)("AssetID"), "Edit", 700, 600, True, True) &
                      "&nbsp/&nbsp<A HREF='AdminAstLoanHistory.aspx?AID=" & DS.Tables(0).Rows(intRow)("AssetID") & "&SF=" & ViewState("SF") & "&SD=" & ViewState("SD") & "'>History</A>"
            ' AssetID 1234 becomes "A001234" followed by GenAstChkSum(1234).
            DS.Tables(0).Rows(intRow)("Asset ID") = "A" & Format(CInt(DS.Tables(0).Rows(intRow)("AssetID")), "000000") & GenAstChkSum(CInt(DS.Tables(0).Rows(intRow)("AssetID")))
        Next

        ' Removed only after the loop, because the loop reads it.
        DS.Tables(0).Columns.Remove("AssetID") 'Do not show ID 

        DataGrid1.DataSource = DS
        DataGrid1.DataBind()
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim ctr As Integer
        Dim lnkButton As LinkButton
        Dim field As String
        Dim SF As String = ViewState("SF")

        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    ' Mid from 8 strips the seven-character SPANALL marker.
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For ctr = 1 To e.Item.Cells.Count - 1
                        ' Each removal shifts the next cell into index 1, so the same index is
                        ' removed repeatedly.
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
            Case ListItemType.Header
                ' Cell 0 is the unlabelled command column, so it is skipped. The other headers are
                ' sort links whose first control is the LinkButton.
                For ctr = 1 To e.Item.Cells.Count - 1
                    lnkButton = e.Item.Cells(ctr).Controls(0)
                    field = ConvField2Search(lnkButton.Text, FieldData)
                    lnkButton.Text = ConvField2Display(lnkButton.Text, FieldData)
                    If field = SF Then
                        If ViewState("SD") = "DESC" Then
                            ' The opposite arrow is stripped first, so a header never shows both.
                            lnkButton.Text = Replace(lnkButton.Text, imgAsc, "") & imgDesc
                        Else
                            lnkButton.Text = Replace(lnkButton.Text, imgDesc, "") & imgAsc
                        End If
                    End If
                Next
        End Select
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim fld As String

        fld = e.SortExpression
        ' "Cmd" is ignored, so no sort or rebind happens for that column.
        If fld = "Cmd" Then Exit Sub

        fld = ConvField2Search(fld, FieldData)

        ' A new column starts ascending. Clicking the current column again flips the direction.
        If fld <> ViewState("SF") Then
            ViewState("SF") = fld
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
        ' Rebinds with the current filters and the sort stored in ViewState.
        GenGrid()
    End Sub

    Private Sub cmbAstType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAstType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbAstStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAstStatus.SelectedIndexChanged
        GenGrid()
    End Sub

End Class
