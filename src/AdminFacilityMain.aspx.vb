' Lists facilities in a sortable DataGrid that can be filtered by facility type and status. Each
' row gets Edit and History links. The sort field and direction live in ViewState as SF and SD and
' are seeded from the query string on first load. Every handler rebuilds the grid through GenGrid,
' which reads the two dropdowns, builds a parameterised filter and places an "Add New Facility"
' row first. ItemDataBound then turns that row into a single spanning cell and marks the sorted
' header. SF and SD are also passed through the Add and Edit links.
Option Explicit On

Imports IGWebAppSecure
Imports System.Data
Imports System.Data.SqlClient
Imports PetersDatePackage
Imports iControls
Imports FacAssetKeyGen
Imports FacAssetMgmt2.sqlFAMgmtFunctions
Imports FacAssetMgmt2.modData

Public Class AdminFacilityMain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

    End Sub
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmbFacType As iControls.iDropDownList
    Protected WithEvents cmbFacStatus As iControls.iDropDownList

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Laid out in groups of three strings per sortable column, the third being a qualified SQL
    ''' column. ConvField2Search and ConvField2Display map header and sort text through this array.
    ''' </summary>
    Private FieldData() As String = {"Description", "Type", "tblFAFacilities.FacilityType", _
                                     "Status", "Status", "tblFAFacilities.FacilityStatus", _
                                     "Details", "Details", "tblFAFacilities.Details", _
                                     "Facility ID", "Facility ID", "tblFAFacilities.FacilityID"}

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        SqlConnection1.ConnectionString = ConnStr

        If (Not Page.IsPostBack) Then
            'Generate Facility Status
            cmbFacStatus.ConnectionString = ConnStr
            ' Populate is given "All" with an empty string. An empty SelectedValue is what GenGrid
            ' treats as no filter for that dropdown.
            cmbFacStatus.Populate(True, "All", "")

            'Generate Facility Types
            cmbFacType.ConnectionString = ConnStr
            cmbFacType.Populate(True, "All", "")

            ' SF defaults to Facility and SD to ASC when the query string does not supply them.
            ViewState("SF") = IIf(Len(Request.QueryString("SF")) > 0, Request.QueryString("SF"), "Facility")
            ViewState("SD") = UCase(CStr(IIf(Len(Request.QueryString("SD")) > 0, Request.QueryString("SD"), "ASC")))
            ' SF is concatenated into ORDER BY, so anything other than letters, digits,
            ' underscores and dots reverts to Facility. Any SD other than DESC becomes ASC.
            If Not System.Text.RegularExpressions.Regex.IsMatch(CStr(ViewState("SF")), "^[A-Za-z0-9_.]+$") Then ViewState("SF") = "Facility"
            If UCase(CStr(ViewState("SD"))) <> "DESC" Then ViewState("SD") = "ASC"
            GenGrid()

        End If
    End Sub

    ''' <summary>
    ''' Builds and binds the whole grid from the current dropdown values and the SF/SD sort state.
    ''' </summary>
    Private Sub GenGrid()
        Dim da As SqlDataAdapter
        Dim ds As New DataSet
        Dim i As Integer
        Dim r As DataRow
        Dim cmd As SqlCommand
        Dim Query As String
        Dim Filter As Object

        ' Each fragment begins with "AND " and ends with a space. When both dropdowns are empty,
        ' Filter is empty and no WHERE clause is added.
        Filter = IIf(Len(cmbFacType.SelectedValue) > 0, "AND (tblFAFacilities.FacilityType=@FacType) ", "") & _
                 IIf(Len(cmbFacStatus.SelectedValue) > 0, "AND (tblFAFacilities.FacilityStatus=@FacStatus) ", "")
        ' Drops the first four characters, "AND ", so the fragment can follow WHERE. For example,
        ' a type-only filter becomes "(tblFAFacilities.FacilityType=@FacType) ".
        Filter = Mid(Filter, 5)
        Query = "SELECT tblFAFacilities.FacilityID, tblFAFacilities.Facility, vwFAFacTypes.Description, " & _
                "tblFAFacilities.Location, vwFAFacStatus.Description AS Status, " & _
                "tblFAFacilities.Details " & _
                "FROM tblFAFacilities LEFT OUTER JOIN " & _
                "vwFAFacStatus ON tblFAFacilities.FacilityStatus = vwFAFacStatus.LookupKey LEFT OUTER JOIN " & _
                "vwFAFacTypes ON tblFAFacilities.FacilityType = vwFAFacTypes.LookupKey " & _
                IIf(Len(Filter) > 0, "WHERE " & Filter, "") & _
                "ORDER BY " & ViewState("SF") & " " & ViewState("SD")


        cmd = New SqlCommand(Query, SqlConnection1)
        ' Parameters are added under the same conditions as their fragments, so every placeholder
        ' in the query has a value.
        If Len(cmbFacType.SelectedValue) > 0 Then cmd.Parameters.AddWithValue("@FacType", cmbFacType.SelectedValue)
        If Len(cmbFacStatus.SelectedValue) > 0 Then cmd.Parameters.AddWithValue("@FacStatus", cmbFacStatus.SelectedValue)
        da = New SqlDataAdapter(cmd)

        ' The table is created with a blank command column and a "Facility ID" column before Fill.
        ' This lets the add row sit at index 0, and Fill appends the query's columns to the
        ' existing table.
        ds.Tables.Add(New DataTable("tblFAFacilities"))
        ds.Tables(0).Columns.Add(New DataColumn(" "))
        ds.Tables(0).Columns.Add(New DataColumn("Facility ID"))

        r = ds.Tables(0).NewRow
        ' The SPANALL prefix marks this row for ItemDataBound to collapse into one cell.
        r(0) = "SPANALL<IMG SRC='../images/plus.gif'><A HREF='AdminFacilityEdit.aspx?SF=" & ViewState("SF") & "&SD=" & ViewState("SD") & "'>Add New Facility</A>"
        ds.Tables(0).Rows.Add(r)
        r = Nothing

        da.Fill(ds.Tables(0))

        ' Starts at 1 to skip the add row, which has no FacilityID.
        For i = 1 To ds.Tables(0).Rows.Count - 1
            ds.Tables(0).Rows(i)(0) = "<A HREF='AdminFacilityEdit.aspx?FID=" & ds.Tables(0).Rows(i)("FacilityID") & "&SF=" & ViewState("SF") & "&SD=" & ViewState("SD") & "'>Edit</A>" & _
                                    "&nbsp/&nbsp" & _
                                    "<A HREF='AdminFacUseHistory.aspx?FID=" & ds.Tables(0).Rows(i)("FacilityID") & "&SF=" & ViewState("SF") & "&SD=" & ViewState("SD") & "'>History</A>"

            ' Builds the displayed ID as "F", the ID zero-padded to six digits, and the
            ' GenFacChkSum result. For example, ID 42 gives "F000042" followed by its checksum.
            ds.Tables(0).Rows(i)("Facility ID") = "F" & Format(CInt(ds.Tables(0).Rows(i)("FacilityID")), "000000") & GenFacChkSum(CInt(ds.Tables(0).Rows(i)("FacilityID")))
        Next

        ' The raw ID column is removed only after the links and display IDs have been built from
        ' it.
        ds.Tables(0).Columns.Remove("FacilityID")

        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Runs per grid item: it relabels headers and marks the sorted one, and it collapses the
    ''' SPANALL row.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim i As Integer
        Dim LinkButton1 As LinkButton
        Dim backStr, imgStr As String

        '*** Shade the header item up if ncessary
        imgStr = ViewState("SF")
        Select Case e.Item.ItemType
            '*** Header items
            Case ListItemType.Header
                ' Starts at 1 to leave the command column header alone. Each other header cell is
                ' expected to hold a sort LinkButton as its first control.
                For i = 1 To e.Item.Cells.Count - 1
                    LinkButton1 = CType(e.Item.Cells(i).Controls(0), LinkButton)

                    backStr = ConvField2Search(LinkButton1.Text, FieldData)
                    LinkButton1.Text = ConvField2Display(LinkButton1.Text, FieldData)

                    ' Any existing arrow is removed before the one for the current direction is
                    ' appended, so only one arrow shows.
                    If backStr = imgStr Then
                        If ViewState("SD") = "DESC" Then
                            LinkButton1.Text = Replace(LinkButton1.Text, imgAsc, "") & imgDesc
                        Else
                            LinkButton1.Text = Replace(LinkButton1.Text, imgDesc, "") & imgAsc
                        End If
                    End If
                Next
            Case ListItemType.Item, ListItemType.AlternatingItem
                '*** If we have a span pattern then format this row
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    ' Strips the seven-character "SPANALL" marker.
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    ' The first cell spans every column, and the rest are removed by repeatedly
                    ' deleting index 1. With 6 cells, the span is 6 and 5 removals leave one cell.
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For i = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Maps the clicked header to its SQL column and updates SF and SD, then rebuilds the grid.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim column As String

        column = e.SortExpression

        '*** If the user clicks the cmd column then don't re-sort
        If column = "Cmd" Then Exit Sub

        '*** Convert the display column to the sql column
        column = ConvField2Search(column, FieldData)

        ' A new column always starts ascending; clicking the same column again toggles direction.
        ' For example, Status ASC clicked again gives DESC, and a third click gives ASC.
        If column <> ViewState("SF") Then
            ViewState("SF") = column
            ViewState("SD") = "ASC"
        ElseIf ViewState("SD") = "ASC" Then
            ViewState("SD") = "DESC"
        Else
            ViewState("SD") = "ASC"
        End If
        GenGrid()
    End Sub

    ''' <summary>
    ''' Refresh and both dropdown changes simply rebuild the grid, keeping the sort in ViewState.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    Private Sub cmbFacType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFacType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbFacStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFacStatus.SelectedIndexChanged
        GenGrid()
    End Sub
End Class
