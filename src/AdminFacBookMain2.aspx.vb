Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Partial Public Class AdminFacBookMain2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    'Alternating week column shading
    Dim colColor() As String 'array stall coluor E (= even) / O (= Odd)
    ''' <summary>
    ''' dtStart and dtEnd are not kept between requests, so GenGrid must set them in the same
    ''' request before DataBind, because ItemDataBound reads them for every row.
    ''' </summary>
    Dim dtStart As Date 'period's start (1st day)
    Dim dtEnd As Date 'period's end (last day)

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dfi As New Globalization.DateTimeFormatInfo
        'Adjust the datetimeformat for the dtDateFrom / dtDateTo
        dfi.DateSeparator = " "
        ' The date box shows and parses dates such as "5 03 2024", using a space as the separator.
        dfi.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = dfi

        If Page.IsPostBack = False Then  'First page load.
            'Populate the facility type list.
            cmbFacType.ConnectionString = ConnStr
            cmbFacType.Populate(False, "", "")

            'Initialize screen values.
            If Len(Request.QueryString("DF")) > 0 And IsDate(Request.QueryString("DF")) Then
                ' The DF query value is used only when it parses as a date. Otherwise the grid
                ' opens at today.
                dtFrom.xDate = CDate(Request.QueryString("DF"))
            Else
                dtFrom.xDate = Today
            End If
            If Len(Request.QueryString("FT")) > 0 Then cmbFacType.SelectedValue = Request.QueryString("FT")
            
            ' The grid is built here only on the first load. Postbacks rebuild it through the
            ' change and refresh handlers.
            GenGrid()
        End If  'IsPostBack

    End Sub

    Private Sub GenGrid()
        Dim ds As DataSet
        Dim tbl As DataTable

        'Ensure the start date is ok.
        If IsDate(dtFrom.Text) = False Then Exit Sub
        ' If the date text does not parse, the grid is left as it was and is not rebound.
        dtStart = dtFrom.xDate

        'Generate dataset with columns (called by GenColumns()
        tbl = New DataTable
        ds = New DataSet
        Call GenColumns(tbl)
        Call GenRows(tbl)
        ds.Tables.Add(tbl)

        'Databind
        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub

    Private Sub GenColumns(ByRef tbl As DataTable)
        Dim dt As DateTime
        Dim I As Integer
        Dim intNum As Integer
        Dim strName As String

        'Generate dataset with columns
        dtEnd = dtStart.AddMonths(1)
        'Number of days in the period
        intNum = CInt(DateDiff(DateInterval.Day, dtStart, dtEnd))
        'Add first column holding the facility names
        sqlFAMgmtFunctions.AddColumn("Facility", "", tbl)

        ' Index 0 stays unused so that colColor(I) lines up with grid cell I. The loop below fills
        ' 1 to intNum+1, one entry per day from dtStart through dtEnd inclusive. For example, 1
        ' Mar to 1 Apr gives intNum 31 and 32 day columns.
        ReDim colColor(intNum + 1) 'initial 1 position for name column, the the number of dates
        For I = 0 To intNum
            dt = DateAdd(DateInterval.Day, I, dtStart)
            strName = WeekdayName(Weekday(dt, Microsoft.VisualBasic.FirstDayOfWeek.System), True, Microsoft.VisualBasic.FirstDayOfWeek.System) & vbCrLf & Format(dt, "d MMM")
            ' The parity of the week-of-year number sets the shading, so the colour flips each
            ' time a new week begins.
            colColor(I + 1) = CStr(IIf(DatePart(DateInterval.WeekOfYear, dt) Mod 2 > 0, "O", "E"))
            Call sqlFAMgmtFunctions.AddColumn(strName, Format(dt, "d MMM yyyy"), tbl)
        Next I
    End Sub

    Private Sub GenRows(ByRef tbl As DataTable)
        Dim SQL As String
        Dim Conn As New SqlConnection(ConnStr)
        Dim Cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim Incl As Integer
        Dim Row As DataRow

        'Facilities details
        SQL = "SELECT FacilityID, Facility FROM tblFAFacilities " &
            "WHERE FacilityType=" & SQLQuotes(cmbFacType.SelectedValue, DBType.DBStringN) &
            " ORDER BY Facility"
        Cmd = New SqlCommand(SQL, Conn)
        Conn.Open()
        dr = Cmd.ExecuteReader

        'The facility name to strip out
        Incl = Len(cmbFacType.SelectedItem.Text) + 2

        'Add rows - using the facility name to row names
        Do Until dr.Read = False
            Row = tbl.NewRow
            ' Mid from Incl skips the type name plus one separator character. For example, type
            ' "Hall" gives Incl 6, so "Hall A1" becomes "A1".
            Row(0) = NZStr(dr.Item("FacilityID"), "") & "|" & Mid(NZStr(dr.Item("Facility"), ""), Incl)
            tbl.Rows.Add(Row)
        Loop
        Row = Nothing

        dr.Close()
        Conn.Close()
        dr = Nothing
        Cmd = Nothing
        Conn = Nothing
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim I As Integer
        Dim intFac As Integer
        Dim intStart As Integer
        Dim intEnd As Integer
        Dim aiBktCol As Integer
        Dim strFrom As String
        Dim strTo As String
        Dim SQL As String
        Dim Conn As New SqlConnection(ConnStr)
        Dim Cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim Row As DataRow
        Dim str As String

        strFrom = Format(dtStart, "d MMM yyyy")
        ' dtEnd is the last column shown, so the exclusive upper bound is the day after it.
        strTo = Format(DateAdd(DateInterval.Day, 1, dtEnd), "d MMM yyyy")

        'Prepare the facilities column formatting
        e.Item.Cells(0).Width = System.Web.UI.WebControls.Unit.Pixel(170)

        ' Prepare to table column formatting/content
        If e.Item.ItemType = ListItemType.Header Then  'Header
            'Table Header formatting
            'Table first column header (facilities name) has no reservations date
            'thus will not have any background shading; only table date headers will proceed shading
            For I = 1 To e.Item.Cells.Count - 1
                If colColor(I).Equals("O") Then
                    e.Item.Cells(I).BackColor = System.Drawing.Color.PaleGoldenrod
                ElseIf colColor(I).Equals("E") Then
                    e.Item.Cells(I).BackColor = System.Drawing.Color.LightBlue
                End If
            Next I

        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then 'Content
            'Table body formatting 
            'Table first column (facilities name) has no reservations date
            'thus will not have any background shading; only table date columns will proceed shading
            For I = 1 To e.Item.Cells.Count - 1
                If colColor(I).Equals("O") Then
                    e.Item.Cells(I).BackColor = System.Drawing.Color.PaleGoldenrod
                ElseIf colColor(I).Equals("E") Then
                    e.Item.Cells(I).BackColor = System.Drawing.Color.LightBlue
                End If
            Next I

            'For  Facility bookings
            str = e.Item.Cells(0).Text
            ' Cell 0 arrives as "ID|name" from GenRows. The ID is split off here before the cell
            ' shows only the name, so both sides must keep the "|" format.
            intFac = CInt(Left(str, InStr(str, "|") - 1)) ' extract the facility ID
            e.Item.Cells(0).Text = Mid(str, InStr(str, "|") + 1) ' extract the facility name

            'Selects the facility booking records for the facility
            SQL = "SELECT FacilityID, DateFrom, DateTo, ApprovalStatus FROM tblFAFacilityBooking " &
            "WHERE (FacilityID=@FacilityID) " &
            "AND (ApprovalStatus='A') AND (((DateTo>=@StartDate) AND (DateTo<@EndDate)) " &
            "OR ((DateFrom>=@StartDate) AND (DateFrom<@EndDate)) " &
            "OR ((DateFrom<@StartDate) AND (DateTo>=@EndDate)))"
            Cmd = New SqlCommand(SQL, Conn)
            Cmd.Parameters.AddWithValue("@FacilityID", intFac)
            Cmd.Parameters.AddWithValue("@StartDate", strFrom)
            Cmd.Parameters.AddWithValue("@EndDate", strTo)
            Conn.Open()
            dr = Cmd.ExecuteReader
            Do Until dr.Read = False
                'Setting up the date start - end for the bookings
                aiBktCol = CInt(DateDiff(DateInterval.Day, dtStart, CDate(dr.Item("DateFrom")), _
                    Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
                ' Bookings that began before the period are clipped to the first date column.
                If aiBktCol < 1 Then aiBktCol = 1
                intStart = aiBktCol

                aiBktCol = CInt(DateDiff(DateInterval.Day, dtStart, CDate(dr.Item("DateTo")), _
                    Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
                ' Bookings running past the period are clipped to the last date column.
                If aiBktCol > e.Item.Cells.Count - 1 Then aiBktCol = e.Item.Cells.Count - 1
                intEnd = aiBktCol

                For I = 1 To e.Item.Cells.Count - 1
                    If I >= intStart And I <= intEnd Then
                        e.Item.Cells(I).BackColor = System.Drawing.Color.Green
                    End If
                Next I

            Loop
            dr.Close()
            Conn.Close()

            'This is to merged/remove a series of table cells with green background
            I = 1
            Dim tdStart As Integer = -1
            Dim tdEnd As Integer = e.Item.Cells.Count - 1
            Dim mycolor As System.Drawing.Color

            Do While I <= tdEnd
                mycolor = e.Item.Cells(I).BackColor
                If mycolor.ToArgb = System.Drawing.Color.Green.ToArgb Then
                    If tdStart > 0 Then ' the cell is Green and already has a started cell
                        e.Item.Cells(tdStart).ColumnSpan = e.Item.Cells(tdStart).ColumnSpan + 1
                        e.Item.Cells.RemoveAt(I)
                        tdEnd -= 1
                    Else 'the cell is Green and does not has a started  cell (- thus starts the merge)
                        e.Item.Cells(I).ColumnSpan = 1
                        tdStart = I
                        I += 1
                    End If
                Else 'the cell is not Green (i.e. no need to merge)
                    tdStart = -1
                    I += 1
                End If

            Loop
        End If

        'Clean up
        Row = Nothing
        dr = Nothing
        Cmd = Nothing
        Conn = Nothing
    End Sub

    'Redraw the table when date is changed
    Private Sub dtFrom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    'Redraw the table when the REFRESH button is clicked
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Call GenGrid()
    End Sub

    'Redraw the table when the Facility type is changed
    Private Sub cmbFacType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFacType.SelectedIndexChanged
        Call GenGrid()
    End Sub

End Class
