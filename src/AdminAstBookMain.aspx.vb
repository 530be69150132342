Imports PeterBlum.PetersDatePackage
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' Shows a booking timeline for assets of one type: columns are time slots from a start date at the
''' chosen resolution, and rows are bookings grouped under asset headings. Page_Load restores the
''' filters from the query string, approves a booking when APP is given, and calls GenGrid. GenGrid
''' has GenColumns build the slot columns and fill colColor, then has GenRows query the bookings and
''' pass each one to AddRow. AddRow writes marker strings into the row cells, which
''' DataGrid1_ItemDataBound later parses, with colColor, to merge and colour cells. Every filter
''' control's change event rebuilds the grid, because Page_Load builds it only on the first request.
''' </summary>
Public Class AdminAstBookMain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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

    ''' <summary>
    ''' Band code per grid column, "O" or "E", with index 0 (the label column) unused. GenColumns
    ''' fills it and ItemDataBound reads it in the same request, so it must be filled before
    ''' DataBind.
    ''' </summary>
    Private colColor() As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Makes the date picker show and parse dates as space-separated "d MM yyyy", for example
        ' "5 03 2024".
        Dim dateformat1 As New DateTimeFormatInfo
        dateformat1.DateSeparator = " "
        dateformat1.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = dateformat1

        If Not Page.IsPostBack Then
            cmbAstType.ConnectionString = ConnStr
            cmbAstType.Populate(False, "", "")
            ' On failure, whatever text the label holds after the status call is shown as the
            ' reason. On success that text is replaced.
            If IsNumeric(Request.QueryString("APP")) Then
                'Approve selected booking item
                If sqlFAMgmtFunctions.AdminUpdateAstBookStatus(CInt(Request.QueryString("APP")), "A", "", lblResultMsg.Text) Then
                    lblResultMsg.Text = "BookingID " & Request.QueryString("APP") & " successfully approved"
                Else
                    lblResultMsg.Text = "Booking not approved because" & vbNewLine & lblResultMsg.Text
                End If
                ' Converts newlines to <br> so that a multi-line reason renders in HTML.
                lblResultMsg.Text = Replace(lblResultMsg.Text, vbNewLine, "<br>")
            End If

            ' DF, SF, FT, VWH and VWT are the keys that GenColumns and AddRow write into their
            ' links, so coming back through those links restores the same view.
            If Len(Request.QueryString("DF")) > 0 And IsDate(Request.QueryString("DF")) Then
                dtFrom.xDate = CDate(Request.QueryString("DF"))
            Else
                dtFrom.xDate = Today
            End If

            If Len(Request.QueryString("SF")) > 0 Then
                cmbSort.SelectedValue = Request.QueryString("SF")
            End If

            If Len(Request.QueryString("FT")) > 0 Then
                cmbAstType.SelectedValue = Request.QueryString("FT")
            End If

            If Len(Request.QueryString("VWH")) > 0 Then
                rblResolution.SelectedValue = Request.QueryString("VWH")
            End If

            If Len(Request.QueryString("VWT")) > 0 Then
                cmbStatus.SelectedValue = Request.QueryString("VWT")
            End If

            GenGrid()
        End If
    End Sub
    Private Sub GenGrid()
        Dim dtEnd As Date
        ' If the picker text is not a valid date, the grid is left unbound.
        If Not IsDate(dtFrom.Text) Then Exit Sub
        Dim dtStart As Date = dtFrom.xDate, sRes As String = rblResolution.SelectedValue

        ' Create the Main table and get the Columns | Rows

        Dim dt As New DataTable
        Dim ds As New DataSet

        ' dtEnd is set ByRef here and then used as the query window end, so GenColumns must run
        ' before GenRows.
        GenColumns(dtStart, dtEnd, sRes, dt)
        GenRows(dtStart, dtEnd, sRes, dt, cmbStatus.SelectedValue)
        ds.Tables.Add(dt)
        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub
    Private Sub GenColumns(ByVal dtStart As Date, ByRef dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable)
        Dim i As Integer, nCols As Integer, dtNow As Date, strWeek As String

        ' The resolution code is also used as the DateDiff, DateAdd and DatePart interval. For any
        ' value not listed, dtEnd keeps the default Date value.
        Select Case Res
            Case "H" : dtEnd = dtStart.AddDays(1)
            Case "D" : dtEnd = dtStart.AddMonths(1)
            Case "WW" : dtEnd = dtStart.AddMonths(1)
            Case "M" : dtEnd = dtStart.AddYears(1)
        End Select
        ' Column 0 holds the row labels. Its header is a new-booking link that carries the current
        ' filters.
        sqlFAMgmtFunctions.AddColumn("<a href='UserAstBookEdit.aspx?DF=" & Format(dtStart, "d MMM yyyy") & "&SF=" & cmbSort.SelectedValue & "&FT=" & cmbAstType.SelectedValue & "&VWH=" & Res & "&VWT=" & cmbStatus.SelectedValue & "'><img src=../images/addbooking.gif border=0>Make new booking</a>", "", tbl)
        ' Columns run from slot 0 to slot nCols inclusive. For example, in the hourly view
        ' DateDiff("H") over one day is 24, which gives 25 slot columns (00:00 through the next
        ' day's 00:00).
        nCols = CInt(DateDiff(Res, dtStart, dtEnd))
        ' The upper bound nCols+1 matches the grid's column indexes: 0 for the label column, then
        ' 1 to nCols+1 for the slots.
        ReDim colColor(nCols + 1)

        For i = 0 To nCols
            dtNow = DateAdd(Res, i, dtStart)

            strWeek = WeekdayName(Weekday(dtNow, Microsoft.VisualBasic.FirstDayOfWeek.System), True, Microsoft.VisualBasic.FirstDayOfWeek.System) & vbNewLine & Format(dtNow, "d MMM") & IIf(Res = "H", vbNewLine & Format(dtNow, "HH:mm"), "")
            ' Odd period numbers give "O" and even ones give "E". The daily view bands by week of
            ' year, so a day in week 3 is "O" and a day in week 4 is "E". Other views alternate by
            ' hour, week or month number.
            colColor(i + 1) = IIf(DatePart(IIf(Res = "D", DateInterval.WeekOfYear, Res), dtNow) Mod 2 > 0, "O", "E")

            sqlFAMgmtFunctions.AddColumn(strWeek, Format(dtNow, "d MMM yyyy"), tbl)
        Next
    End Sub

    Private Sub GenRows(ByVal dtStart As Date, ByVal dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable, Optional ByVal StatusFilter As String = "")
        Dim Conn As New SqlClient.SqlConnection(ConnStr)
        Dim Cmmd As SqlClient.SqlCommand, Rdr As SqlClient.SqlDataReader
        Dim sDatFrom As String = Format(dtStart, "d MMM yyyy HH:mm:ss"), sDatTo As String = Format(dtEnd, "d MMM yyyy HH:mm:ss")

        ' The WHERE clause starts with the session's RecipientString, with every "Target LIKE '%{"
        ' turned into "AdminTarget LIKE '%{" (case-insensitive). A booking matches if it ends
        ' inside the window, starts inside it, or spans all of it. The status filter applies only
        ' to one-character values, so an empty value lists every status.
        Dim strSql As String = "SELECT tblFAAssetBooking.AssetID, tblFAAssets.Asset, tblFAAssetBooking.AssetBookingID, tblFAAssetBooking.DateFrom, " & _
                                "tblFAAssetBooking.DateTo, tblFAAssetBooking.ApprovalStatus, tblSecLogins.DispName, tblSecLogins.LoginID " & _
                                "FROM tblFAAssetBooking " & _
                                "LEFT OUTER JOIN tblSecLogins ON tblFAAssetBooking.RequestedBy = tblSecLogins.LoginID " & _
                                "RIGHT OUTER JOIN tblFAAssets ON tblFAAssetBooking.AssetID = tblFAAssets.AssetID " & _
                                "WHERE " & Replace(CStr(HttpContext.Current.Session("RecipientString")), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text) & " AND (tblFAAssets.AssetType=@AssetType) AND " & _
                                "(((tblFAAssetBooking.DateTo>='" & sDatFrom & "') AND (tblFAAssetBooking.DateTo<='" & sDatTo & "')) OR " & _
                                "((tblFAAssetBooking.DateFrom>='" & sDatFrom & "') AND (tblFAAssetBooking.DateFrom<='" & sDatTo & "')) OR " & _
                                "((tblFAAssetBooking.DateFrom<@PeriodStart) AND (tblFAAssetBooking.DateTo>@PeriodEnd))) " & _
                                IIf(Len(StatusFilter) = 1, "AND (tblFAAssetBooking.ApprovalStatus=" & SQLQuotes(StatusFilter, DBType.DBStringN) & ") ", "")
        ' Every sort order starts with Asset because AddRow opens a new group whenever the asset
        ' name changes. For any other value no ORDER BY is added, so the same asset could be split
        ' into several groups.
        Select Case cmbSort.SelectedValue
            Case "B" : strSql &= "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.DateFrom, tblFAAssetBooking.AssetBookingID"
            Case "R" : strSql &= "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.RequestDate, tblFAAssetBooking.DateFrom, tblFAAssetBooking.AssetBookingID"
            Case "I" : strSql &= "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.AssetBookingID"
        End Select

        Cmmd = New SqlClient.SqlCommand(strSql, Conn)
        Cmmd.Parameters.AddWithValue("@AssetType", cmbAstType.SelectedValue)
        Cmmd.Parameters.AddWithValue("@PeriodStart", dtStart)
        Cmmd.Parameters.AddWithValue("@PeriodEnd", dtEnd)
        Conn.Open()

        Rdr = Cmmd.ExecuteReader()

        While Rdr.Read
            ' Only the login columns, which come from the left join, are null-guarded. The booking
            ' columns are converted directly.
            AddRow(CStr(Rdr("Asset")), CInt(Rdr("AssetID")), CInt(Rdr("AssetBookingID")), NZStr(Rdr("DispName"), ""), NZInt(Rdr("LoginID"), 0), CDate(Rdr("DateFrom")), CDate(Rdr("DateTo")), CStr(Rdr("ApprovalStatus")), Res, dtStart, tbl)
        End While

        Rdr.Close()
        Conn.Close()

        Rdr = Nothing
        Cmmd = Nothing
        Conn = Nothing
    End Sub

    Private Sub AddRow(ByVal AssetName As String, ByVal AssetID As Integer, ByVal AstBookID As Integer, ByVal DispName As String, ByVal LoginID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal AppStatus As String, ByVal Res As String, ByVal dtStart As Date, ByRef dt As DataTable)
        ' Remembers the previous row's asset name between calls, so that a group row is added only
        ' when the name changes.
        Static TempAstName As String
        Dim dr As DataRow, colStart As Integer, colEnd As Integer, strSpan As String = String.Empty

        ' An empty table means a new grid is being built, so the name left over from an earlier
        ' build is cleared.
        If dt.Rows.Count = 0 Then TempAstName = Nothing
        If StrComp(TempAstName, AssetName, CompareMethod.Text) <> 0 Then
            TempAstName = AssetName
            sqlFAMgmtFunctions.AddNewGroup(AssetName, dt)
        End If

        'Find the Start Column | Allocate dr for Start and End
        colStart = CInt(DateDiff(Res, dtStart, dtFrom) + 1)
        ' The slot offset is one more than DateDiff because column 0 is the label column. A
        ' booking that starts before the window is clamped to the first slot. For example, in the
        ' hourly view from midnight, a booking from 09:00 to 11:00 gives colStart 10 and colEnd
        ' 12.
        If colStart < 1 Then colStart = 1
        colEnd = CInt(DateDiff(Res, dtStart, dtTo) + 1)
        ' A booking that ends after the window is clamped to the last slot column, which is the
        ' column count minus one.
        If colEnd > dt.Columns.Count - 1 Then colEnd = dt.Columns.Count - 1

        dr = dt.NewRow

        ' The approve link appears only for pending bookings that haven't ended yet. It reloads
        ' this page with APP set.
        If AppStatus = "P" And dtTo > Now Then strSpan = "<a href='AdminAstBookMain.aspx?APP=" & AstBookID & "&DF=" & Format(dtStart, "d MMM yyyy") & "&SF=" & cmbSort.SelectedValue & "&VWH=" & Res & "&VWT=" & cmbStatus.SelectedValue & "'><img src=../images/check.gif border=0></a>"

        strSpan &= "<a href='UserAstBookEdit.aspx?ABID=" & AstBookID & "&DF=" & Format(dtStart, "d MMM yyyy") & "&SF=" & cmbSort.SelectedValue & "&FT=" & cmbAstType.SelectedValue & "&VWH=" & Res & "&VWT=" & cmbStatus.SelectedValue & "'><img src=../images/edit.gif border=0></a>" & HttpUtility.HtmlEncode(DispName) & " (" & AstBookID & ")"
        dr(0) = strSpan
        ' Cell 1 carries "[SPAN]|status|start|end". ItemDataBound splits it on "|", so none of the
        ' fields may contain "|".
        dr(1) = "[SPAN]|" & AppStatus & "|" & colStart & "|" & colEnd
        dt.Rows.Add(dr)
    End Sub

    Private Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim i As Integer, nStart As Integer, nEnd As Integer, strTemp() As String

        ' The header gets the same per-column band colours that the booking rows get below.
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(0).Width = Unit.Pixel(170)
            For i = 1 To e.Item.Cells.Count - 1
                If colColor(i).Equals("O") Then
                    e.Item.Cells(i).BackColor = System.Drawing.Color.PaleGoldenrod
                ElseIf colColor(i).Equals("E") Then
                    e.Item.Cells(i).BackColor = System.Drawing.Color.LightBlue
                End If
            Next
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Group rows are recognised by a leading "[NewGroup]" in cell 0. Their marker is
            ' stripped, and the row is collapsed into one bold cell across the whole width.
            If InStr(e.Item.Cells(0).Text, "[NewGroup]") = 1 Then
                e.Item.Cells(0).Text = Replace(e.Item.Cells(0).Text, "[NewGroup]", "")
                e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                ' The loop bound is fixed when the loop starts, so index 1 is removed Count-1
                ' times and only cell 0 remains.
                For i = 1 To e.Item.Cells.Count - 1
                    e.Item.Cells.RemoveAt(1)
                Next
                e.Item.Cells(0).HorizontalAlign = HorizontalAlign.Left
                e.Item.Cells(0).Font.Bold = True
                e.Item.BackColor = System.Drawing.Color.LightCyan
            Else
                e.Item.Cells(0).Width = Unit.Pixel(170)
                ' The band colours are applied before the cells are merged. The merged booking
                ' cell is then recoloured by status.
                For i = 1 To e.Item.Cells.Count - 1
                    If colColor(i).Equals("O") Then
                        e.Item.Cells(i).BackColor = System.Drawing.Color.PaleGoldenrod
                    ElseIf colColor(i).Equals("E") Then
                        e.Item.Cells(i).BackColor = System.Drawing.Color.LightBlue
                    End If
                Next
                If InStr(e.Item.Cells(1).Text, "[SPAN]|") = 1 Then
                    strTemp = Split(e.Item.Cells(1).Text, "|")
                    nStart = CInt(strTemp(2))
                    nEnd = CInt(strTemp(3))

                    ' For example, if start is 10 and end is 12, cell 10 spans 3 columns and cells
                    ' 11 and 12 are removed. Removing at nStart+1 each time works because the
                    ' later cells shift left after each removal.
                    e.Item.Cells(nStart).ColumnSpan = nEnd - nStart + 1
                    For i = nStart + 1 To nEnd
                        e.Item.Cells.RemoveAt(nStart + 1)
                    Next

                    ' P (pending) is orange, A (approved) is green, and D and C are red. Any other
                    ' status keeps its band colour.
                    Select Case strTemp(1)
                        Case "P" : e.Item.Cells(nStart).BackColor = System.Drawing.Color.Orange
                        Case "A" : e.Item.Cells(nStart).BackColor = System.Drawing.Color.Green
                        Case "D", "C" : e.Item.Cells(nStart).BackColor = System.Drawing.Color.Red
                    End Select
                    ' This clears the marker. When nStart is 1, this cell is the merged booking
                    ' cell itself.
                    e.Item.Cells(1).Text = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each filter change or refresh posts back. Page_Load skips building on postbacks, so each
    ''' handler rebuilds the grid.
    ''' </summary>
    Private Sub dtFrom_TextChanged(sender As Object, e As EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    Private Sub rblResolution_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblResolution.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStatus.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbSort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSort.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    Private Sub cmbAstType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAstType.SelectedIndexChanged
        GenGrid()
    End Sub
End Class
