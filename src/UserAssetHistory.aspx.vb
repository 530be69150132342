' Code-behind for a page that lists the current login's asset bookings in a DataGrid, filtered by
' a from/to date range and sorted by a chosen column. Page_Load sets defaults on first request;
' GenGrid builds and runs the query and binds the grid. The sort field and direction live in
' ViewState under "SF" and "SD", written by Page_Load and DataGrid1_SortCommand and read by
' GenGrid and DataGrid1_ItemDataBound. Refresh and both date controls simply rebuild the grid.
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Public Class UserAssetHistory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Twenty-one strings, read in groups of three and passed to ConvField2Search and
    ''' ConvField2Display to map grid column names for sorting and header text.
    ''' </summary>
    Private FieldData As String() = {"AssetBookingID", "BookingID", "AssetBookingID", "FAUser", "User", "FAUser", "ProcOutBy", "Admin Out", "ProcOutBy", "DateOut", "Date Out", "tblFAAssetUse.DateOut", "ProcInBy", "Admin In", "ProcInBy", "DateIn", "Date In", "tblFAAssetUse.DateIn", "AssetDue", "Due Date", "AssetDue"}
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Dates are shown as day, month number and year separated by spaces; this runs on every
        ' request so postbacks parse dates the same way.
        Dim timeFrmt As New System.Globalization.DateTimeFormatInfo
        timeFrmt.DateSeparator = " "
        timeFrmt.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = timeFrmt
        dtTo.xDateTimeFormatInfo = timeFrmt


        SqlConnection1.ConnectionString = ConnStr
        If Not IsPostBack Then
            ' The referrer is kept only on the first request, since a postback's referrer is this
            ' page itself.
            If System.Web.HttpContext.Current.Request.UrlReferrer IsNot Nothing Then
                ViewState("referrer") = System.Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(UriPartial.Path)
            End If

            dtTo.xDate = Today
            ' The default range covers the month up to today.
            dtFrom.xDate = DateAdd(DateInterval.Month, -1, Today)
            ' The query string may override the sort; SD is upper-cased so later comparisons
            ' against "ASC" and "DESC" match.
            ViewState("SF") = IIf(Len(Request.QueryString("SF")) > 0, Request.QueryString("SF"), "tblFAAssetUse.DateOut")
            ViewState("SD") = UCase(CStr(IIf(Len(Request.QueryString("SD")) > 0, Request.QueryString("SD"), "DESC")))
            GenGrid()
        End If

    End Sub


    Private Sub GenGrid()
        DataGrid1.Visible = False
        ' Without a from date there is no query and the grid stays hidden.
        If Len(dtFrom.Text) = 0 Then
            Exit Sub

        End If


        Dim strSQL As String = "SELECT tblFAAssetUse.AssetBookingID, tblFAAssets.Asset, " _
                & "tblSecLogins.DispName AS ProcOutBy, tblFAAssetUse.DateOut, " _
        & "tblSecLogins_1.DispName AS ProcInBy, tblFAAssetUse.DateIn, tblFAAssetUse.AssetDue, tblFAAssetUse.Comments" _
& " FROM tblFAAssetUse LEFT OUTER JOIN" _
& " tblFAAssets ON tblFAAssetUse.AssetID = tblFAAssets.AssetID LEFT OUTER JOIN" _
& " tblSecLogins tblSecLogins_1 ON " _
& "tblFAAssetUse.ProcessedInBy = tblSecLogins_1.LoginID LEFT OUTER JOIN" _
& " tblSecLogins ON tblFAAssetUse.ProcessedOutBy = tblSecLogins.LoginID" _
& " WHERE (tblFAAssetUse.UserID=" & IGWebAppSecure.Main.GetCurrentLoginID & ")"

        ' A booking qualifies if it went out or came back on or after the from date, so one taken
        ' out earlier but returned in range still shows.
        strSQL &= " AND ((tblFAAssetUse.DateOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "') OR (tblFAAssetUse.DateIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "'))"
        If Len(dtTo.Text) > 0 Then
            ' One day is added to the to date and compared with less-than so the whole last day
            ' counts: a to date of day 5 becomes a bound of midnight starting day 6.
            strSQL &= " AND ((tblFAAssetUse.DateOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "') OR (tblFAAssetUse.DateIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "'))"

        End If
        Dim sortField As String = CStr(ViewState("SF"))
        ' A sort field containing anything other than letters, digits, underscore or dot falls
        ' back to the default date-out order.
        If sortField Is Nothing OrElse Not Regex.IsMatch(sortField, "^[A-Za-z0-9_.]+$") Then
            sortField = "tblFAAssetUse.DateOut"
        End If
        Dim sortDir As String = UCase(CStr(ViewState("SD")))
        ' Any direction other than ASC, including empty, becomes DESC.
        If sortDir <> "ASC" Then
            sortDir = "DESC"
        End If
        strSQL &= " ORDER BY " & sortField & " " & sortDir

        Dim thisData As New System.Data.DataSet()
        Dim MyCommand As New System.Data.SqlClient.SqlCommand(strSQL, SqlConnection1)
        Dim thisAdapter As New System.Data.SqlClient.SqlDataAdapter(MyCommand)
        ' The table is created before Fill so the results land in a table with this name.
        thisData.Tables.Add("tblFAAssets")
        thisAdapter.Fill(thisData.Tables(0))
        DataGrid1.DataSource = thisData
        DataGrid1.DataBind()
        DataGrid1.Visible = True
    End Sub


    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim i As Integer
        Dim SF As String
        SF = ViewState("SF")
        Dim FieldSearch As String
        Select Case e.Item.ItemType

            Case ListItemType.Header
                For i = 0 To e.Item.Cells.Count - 1
                    ' Each header cell's first control must be a LinkButton, which holds only when
                    ' every column is sortable.
                    Dim mylnk As LinkButton = CType(e.Item.Cells(i).Controls(0), LinkButton)
                    FieldSearch = sqlFAMgmtFunctions.ConvField2Search(mylnk.Text, FieldData)
                    mylnk.Text = sqlFAMgmtFunctions.ConvField2Display(mylnk.Text, FieldData)
                    ' Only the column matching the current sort gets an arrow; any opposite arrow
                    ' is removed first so repeated binds never stack both.
                    If FieldSearch = SF Then
                        If ViewState("SD") = "DESC" Then
                            mylnk.Text = Replace(mylnk.Text, sqlFAMgmtFunctions.imgAsc, "") & sqlFAMgmtFunctions.imgDesc
                        Else
                            mylnk.Text = Replace(mylnk.Text, sqlFAMgmtFunctions.imgDesc, "") & sqlFAMgmtFunctions.imgAsc
                        End If
                    End If
                Next
            Case ListItemType.AlternatingItem, ListItemType.Item
                ' A first cell starting with the seven-character marker SPANALL has it stripped
                ' (Mid from position 8) and stretches across the row; removing index 1 Count-1
                ' times deletes every other cell.
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For i = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim SortFld As String
        SortFld = e.SortExpression
        SortFld = sqlFAMgmtFunctions.ConvField2Search(SortFld, FieldData)
        ' Choosing a new column starts ascending; choosing the same column again flips the
        ' direction.
        If SortFld <> ViewState("SF") Then
            ViewState("SF") = SortFld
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


    ''' <summary>
    ''' Either date changing re-runs the query with the new range.
    ''' </summary>
    Private Sub dtFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub


    Private Sub dtTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtTo.TextChanged
        GenGrid()
    End Sub
End Class
