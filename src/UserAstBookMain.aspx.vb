' Shows a grid of asset bookings for a chosen period, with one column per hour, day, week or month
' and one bar per booking, grouped under each asset. On the first request Page_Load restores the
' filter controls from the query string; after that, every filter event calls GenGrid. GenGrid
' runs GenColumns to fix the period end and the column colors, then GenRows, which queries
' bookings and adds one row each through AddRow. AddRow encodes each bar's status and column range
' as text in the second cell. DataGrid1_ItemDataBound reads that text and the colColor array to
' build merged, colored cells. The links to the edit page carry the same query-string keys, so the
' view can be restored.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PeterBlum.PetersDatePackage

Public Class UserAstBookMain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Parity code per grid column, "O" or "E", indexed by cell position, so index 0 (the name
    ''' column) stays unset. GenColumns rebuilds it on each grid build, and it is read only while
    ''' DataGrid1 binds.
    ''' </summary>
    Dim colColor() As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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
        ' Makes the from-date control use day, two-digit month and four-digit year separated by
        ' spaces. This runs on every request, before any handler reads dtFrom.
        Dim xDTFI As New Globalization.DateTimeFormatInfo

        xDTFI.DateSeparator = " "
        xDTFI.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = xDTFI

        ' Only the first request restores filters and builds the grid here; on postbacks the
        ' change handlers below call GenGrid instead.
        If Page.IsPostBack = False Then
            cmbAstType.ConnectionString = ConnStr
            cmbAstType.Populate(False, "", "")

            ' The links this page builds write DF as d MMM yyyy; an absent or unparsable value
            ' falls back to today.
            If Len(Request.QueryString("DF")) > 0 And IsDate(Request.QueryString("DF")) = True Then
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

            If Len(Request.QueryString("VWR")) > 0 Then
                rblViewRecords.SelectedValue = Request.QueryString("VWR")
            End If

            If Len(Request.QueryString("VWT")) > 0 Then
                cmbStatus.SelectedValue = Request.QueryString("VWT")
            End If

            GenGrid()
        End If
    End Sub

    Private Sub GenGrid()
        Dim dtEnd As Date
        Dim dtStart As Date
        Dim Res As String
        Dim dt As DataTable
        Dim ds As DataSet

        ' Checks the control's text rather than xDate, so an empty or invalid entry returns
        ' without binding anything.
        If IsDate(dtFrom.Text) = False Then
            Exit Sub
        End If

        dtStart = dtFrom.xDate
        Res = rblResolution.SelectedValue
        dt = New DataTable()
        ds = New DataSet()

        ' GenColumns must run first: it sets dtEnd through its ByRef argument and creates the
        ' columns whose count AddRow uses to clamp bars.
        GenColumns(dtStart, dtEnd, Res, dt)
        GenRows(dtStart, dtEnd, Res, dt, cmbStatus.SelectedValue)

        ds.Tables.Add(dt)
        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub

    Private Sub GenColumns(ByVal dtStart As Date, ByRef dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable)
        Dim dtDisp As Date
        Dim i As Integer, TotalColumns As Integer
        Dim ColHead As String

        ' Res is also the interval string passed to DateDiff, DateAdd and DatePart. The window is
        ' one day of hours, a month of days or weeks, or a year of months, and dtEnd is set only
        ' for these four codes.
        Select Case Res
            Case "H"
                dtEnd = dtStart.AddDays(1)
            Case "D"
                dtEnd = dtStart.AddMonths(1)
            Case "WW"
                dtEnd = dtStart.AddMonths(1)
            Case "M"
                dtEnd = dtStart.AddYears(1)
        End Select

        ' The first column's heading links to the edit page with the current filters under the
        ' same keys Page_Load reads, so the view comes back after editing.
        AddColumn("<a href='UserAstBookEdit.aspx?DF=" & Format(dtStart, "d MMM yyyy") & _
                    "&SF=" & cmbSort.SelectedValue & _
                    "&FT=" & cmbAstType.SelectedValue & _
                    "&VWH=" & Res & _
                    "&VWR=" & rblViewRecords.SelectedValue & _
                    "&VWT=" & cmbStatus.SelectedValue & _
                    "'><img src=../images/addbooking.gif border=0>Make new booking request</a>", "", tbl)

        ' The loop from 0 to TotalColumns includes both ends: with H the window is 24 hours, so 25
        ' time columns follow the name column. colColor gets upper bound TotalColumns + 1 so that
        ' index i + 1 matches each column's cell position.
        TotalColumns = DateDiff(Res, dtStart, dtEnd, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ReDim colColor(TotalColumns + 1)
        For i = 0 To TotalColumns
            dtDisp = DateAdd(Res, i, dtStart)
            ColHead = WeekdayName(Weekday(dtDisp, Microsoft.VisualBasic.FirstDayOfWeek.System), True, Microsoft.VisualBasic.FirstDayOfWeek.System) + vbNewLine + Format(dtDisp, "d MMM") + IIf(Res = "H", vbNewLine + Format(dtDisp, "HH:mm"), "")
            ' Alternates background by the parity of the interval's own number. Daily columns
            ' instead alternate by week of year, so each week's days share one color; an odd
            ' number gives O, shown as pale goldenrod.
            colColor(i + 1) = IIf(DatePart(IIf(Res = "D", DateInterval.WeekOfYear, Res), dtDisp) Mod 2 > 0, "O", "E")
            AddColumn(ColHead, Format(dtDisp, "d MMM yyyy"), tbl)
        Next
    End Sub

    Private Sub GenRows(ByVal dtStart As Date, ByVal dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable, Optional ByVal StatusFilter As String = "")
        Dim sqlConn As New SqlClient.SqlConnection(ConnStr)
        Dim sqlComm As SqlClient.SqlCommand
        Dim sqlDR As SqlClient.SqlDataReader
        Dim sDateFrom As String
        Dim sDateTo As String
        Dim sUserString As Object
        Dim strSQL As String

        sDateFrom = Format(dtStart, "d MMM yyyy HH:mm:ss")
        sDateTo = Format(dtEnd, "d MMM yyyy HH:mm:ss")

        ' A shows bookings matching the session's recipient filter fragment as well as the user's
        ' own requests; any other value limits the grid to bookings the current login requested.
        If rblViewRecords.SelectedValue = "A" Then
            sUserString = "(" & HttpContext.Current.Session("RecipientString") & _
                            " OR (RequestedBy=" & IGWebAppSecure.Main.GetCurrentLoginID() & ")) "
        Else
            sUserString = "(RequestedBy=" & IGWebAppSecure.Main.GetCurrentLoginID() & ") "
        End If

        ' A booking overlaps the window when its end or its start falls inside it, or when it
        ' starts before and ends after it. The status filter is added only for one-character
        ' values, so a longer or empty choice shows every status.
        strSQL = "SELECT tblFAAssetBooking.AssetID, tblFAAssets.Asset, tblFAAssetBooking.AssetBookingID, tblFAAssetBooking.DateFrom, tblFAAssetBooking.DateTo, tblFAAssetBooking.ApprovalStatus, tblSecLogins.DispName, tblSecLogins.LoginID " & _
                    "FROM tblFAAssetBooking LEFT OUTER JOIN tblSecLogins ON tblFAAssetBooking.RequestedBy = tblSecLogins.LoginID RIGHT OUTER JOIN tblFAAssets ON tblFAAssetBooking.AssetID = tblFAAssets.AssetID " & _
                    "WHERE " & sUserString & _
                    "AND (tblFAAssets.AssetType=@AssetType) " & _
                    "AND (((tblFAAssetBooking.DateTo>='" & sDateFrom & "') AND (tblFAAssetBooking.DateTo<='" & sDateTo & "')) " & _
                    "OR ((tblFAAssetBooking.DateFrom>='" & sDateFrom & "') AND (tblFAAssetBooking.DateFrom<='" & sDateTo & "')) " & _
                    "OR ((tblFAAssetBooking.DateFrom<@PeriodStart) AND (tblFAAssetBooking.DateTo>@PeriodEnd))) " & _
                    IIf(Len(StatusFilter) = 1, "AND (tblFAAssetBooking.ApprovalStatus=" & SQLQuotes(StatusFilter, DBType.DBStringN) & ") ", "")

        ' Every order starts with the asset name, which AddRow relies on to keep each asset's
        ' bookings together under one group row.
        Select Case cmbSort.SelectedValue
            Case "B"
                strSQL = strSQL & "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.DateFrom, tblFAAssetBooking.AssetBookingID"
            Case "R"
                strSQL = strSQL & "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.RequestDate, tblFAAssetBooking.DateFrom, tblFAAssetBooking.AssetBookingID"
            Case "I"
                strSQL = strSQL & "ORDER BY tblFAAssets.Asset, tblFAAssetBooking.AssetBookingID"
        End Select

        sqlComm = New SqlClient.SqlCommand(strSQL, sqlConn)
        sqlComm.Parameters.AddWithValue("@AssetType", cmbAstType.SelectedValue)
        sqlComm.Parameters.AddWithValue("@PeriodStart", dtStart)
        sqlComm.Parameters.AddWithValue("@PeriodEnd", dtEnd)
        sqlConn.Open()
        sqlDR = sqlComm.ExecuteReader()

        Do While sqlDR.Read
            ' DispName and LoginID come from the outer-joined login table and may be null, so a
            ' booking without a login gets an empty name and LoginID 0.
            AddRow(sqlDR("Asset"), sqlDR("AssetID"), sqlDR("AssetBookingID"), NZStr(sqlDR("DispName"), ""), NZInt(sqlDR("LoginID"), 0), sqlDR("DateFrom"), sqlDR("DateTo"), sqlDR("ApprovalStatus"), Res, dtStart, tbl)
        Loop
        sqlDR.Close()
        sqlConn.Close()

        sqlDR = Nothing
        sqlComm = Nothing
        sqlConn = Nothing
    End Sub

    Private Sub AddRow(ByVal AssetName As String, ByVal AssetID As Integer, ByVal AstBookID As Integer, ByVal DispName As String, ByVal LoginID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal AppStatus As String, ByVal Res As String, ByVal dtStart As Date, ByRef dt As DataTable)
        ' Keeps the last asset name between calls. It is cleared when the table has no rows, so
        ' each build starts a new group at its first booking.
        Static sLastGroup As String
        Dim sEditLink As String = String.Empty
        Dim row As DataRow
        Dim Col1 As Integer      'First column to be merged
        Dim ColLast As Integer       'Last column to be merged

        If dt.Rows.Count = 0 Then sLastGroup = Nothing
        ' Asset names are compared ignoring case, so names that differ only in case share a group.
        If StrComp(sLastGroup, AssetName, CompareMethod.Text) <> 0 Then
            sLastGroup = AssetName
            AddNewGroup(AssetName, dt)
        End If

        ' With Res D, a booking starting one day before dtStart gives -1 + 1 = 0, clamped to 1. If
        ' it ends two days after dtStart, ColLast is 3, so the bar covers the first three day
        ' columns.
        Col1 = DateDiff(Res, dtStart, dtFrom, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1     '+1 removes the column showing the names
        If Col1 < 1 Then Col1 = 1    '0 represents the name column, so dates must start at 1 position to right

        ColLast = DateDiff(Res, dtStart, dtTo, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
        ' Bars ending past the window are cut at the last column. For a month with 31 day
        ' intervals there are 33 columns, so ColLast is capped at 32.
        If ColLast > dt.Columns.Count - 1 Then ColLast = dt.Columns.Count - 1

        row = dt.NewRow
        ' Only the requester's own bookings get an edit link, which repeats the current filters
        ' plus the booking ID.
        If LoginID = IGWebAppSecure.Main.GetCurrentLoginID() Then
            sEditLink = "<a href='UserAstBookEdit.aspx?ABID=" & AstBookID & _
                            "&DF=" & Format(dtStart, "d MMM yyyy") & _
                            "&SF=" & cmbSort.SelectedValue & _
                            "&FT=" & cmbAstType.SelectedValue & _
                            "&VWH=" & Res & _
                            "&VWR=" & rblViewRecords.SelectedValue & _
                            "&VWT=" & cmbStatus.SelectedValue & _
                            "'><img src=../images/edit.gif border=0></a>"
        End If
        row(0) = sEditLink & HttpUtility.HtmlEncode(DispName) & " (" & AstBookID & ")"
        ' Marker read back in DataGrid1_ItemDataBound: status, first column index and last column
        ' index, separated by pipes. All other date cells are left empty.
        row(1) = "[SPAN]|" & AppStatus & "|" & Col1 & "|" & ColLast

        dt.Rows.Add(row)
    End Sub


    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim i As Integer

        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(0).Width = Unit.Pixel(170)

            For i = 1 To e.Item.Cells.Count - 1
                ' Header cells are colored from colColor by position, so the array must come from
                ' the same GenGrid call that bound this data.
                If colColor(i).Equals("O") Then
                    e.Item.Cells(i).BackColor = Drawing.Color.PaleGoldenrod
                ElseIf colColor(i).Equals("E") Then
                    e.Item.Cells(i).BackColor = Drawing.Color.LightBlue
                End If
            Next
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Rows whose first cell starts with [NewGroup] are asset headers: the marker is
            ' stripped and the first cell spans the full row.
            If InStr(e.Item.Cells(0).Text, "[NewGroup]") = 1 Then
                e.Item.Cells(0).Text = Replace(e.Item.Cells(0).Text, "[NewGroup]", "")
                e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count

                ' The For bound is evaluated once, before any removal. This removes every cell
                ' after the first, always at index 1, as the rest shift left.
                For i = 1 To e.Item.Cells.Count - 1
                    e.Item.Cells.RemoveAt(1)
                Next

                e.Item.Cells(0).HorizontalAlign = HorizontalAlign.Left
                e.Item.Cells(0).Font.Bold = True
                e.Item.BackColor = Drawing.Color.LightCyan
            Else
                Dim sStatus() As String
                Dim Col1 As Integer, ColLast As Integer

                e.Item.Cells(0).Width = Unit.Pixel(170)

                ' Parity colors are applied before merging, so a merged bar keeps its first
                ' column's color unless its status below overrides it.
                For i = 1 To e.Item.Cells.Count - 1
                    If colColor(i).Equals("O") Then
                        e.Item.Cells(i).BackColor = Drawing.Color.PaleGoldenrod
                    ElseIf colColor(i).Equals("E") Then
                        e.Item.Cells(i).BackColor = Drawing.Color.LightBlue
                    End If
                Next

                If InStr(e.Item.Cells(1).Text, "[SPAN]|") = 1 Then
                    sStatus = Split(e.Item.Cells(1).Text, "|")
                    Col1 = CInt(sStatus(2))
                    ColLast = CInt(sStatus(3))
                    ' Example: Col1 3 and ColLast 5 give a span of 3, and removing at index 4
                    ' twice drops the original cells 4 and 5 as later cells shift left.
                    e.Item.Cells(Col1).ColumnSpan = ColLast - Col1 + 1
                    For i = Col1 + 1 To ColLast
                        e.Item.Cells.RemoveAt(Col1 + 1)
                    Next
                    ' P is orange, A is green, and D or C is red; any other status keeps the
                    ' parity color.
                    Select Case sStatus(1)
                        Case "P"
                            e.Item.Cells(Col1).BackColor = Drawing.Color.Orange
                        Case "A"
                            e.Item.Cells(Col1).BackColor = Drawing.Color.Green
                        Case "D", "C"
                            e.Item.Cells(Col1).BackColor = Drawing.Color.Red
                    End Select

                    ' Clears the marker text. When Col1 is 1, this also blanks the merged bar
                    ' itself, which then shows only its color.
                    e.Item.Cells(1).Text = ""

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each filter change rebuilds the grid from scratch, including colColor, because that field is
    ''' not kept between requests.
    ''' </summary>
    Private Sub dtFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    Private Sub rblResolution_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rblResolution.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbStatus.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbSort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSort.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    Private Sub cmbAstType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAstType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub rblViewRecords_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rblViewRecords.SelectedIndexChanged
        GenGrid()
    End Sub
End Class
