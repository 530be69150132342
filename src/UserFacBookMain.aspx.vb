Imports FacAssetKeyGen
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Drawing

Public Class UserFacBookMain
    Inherits System.Web.UI.Page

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


    'colColor() is an array that holds "O" or "E" for each column, marking odd or even periods so alternate periods are shaded
    Private colColor() As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dtfmt As New System.Globalization.DateTimeFormatInfo
        ' This format is set on every request, before the postback check, so posted dates parse
        ' the same way as the first load.
        dtfmt.DateSeparator = " "
        dtfmt.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = dtfmt

        If Not Page.IsPostBack Then
            cmbFacType.ConnectionString = modData.ConnStr
            ' The list is populated before FT is applied, so the selected value can match an
            ' existing item.
            cmbFacType.Populate(False, "", "")
            ' Links from the edit page return the view state through DF, SF, FT, VWH, VWR and VWT.
            If (Len(Request.QueryString("DF")) > 0) And IsDate(Request.QueryString("DF")) Then
                dtFrom.xDate = CDate(Request.QueryString("DF"))
            Else
                dtFrom.xDate = Today
            End If
            If Len(Request.QueryString("SF")) > 0 Then
                cmbSort.SelectedValue = Request.QueryString("SF")
            End If
            If Len(Request.QueryString("FT")) > 0 Then
                cmbFacType.SelectedValue = Request.QueryString("FT")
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
        ' This checks the typed text. Empty or unparseable text leaves the grid as it was.
        If Not IsDate(Me.dtFrom.Text) Then Exit Sub
        Dim ds As DataSet, dtEnd As Date
        Dim dtFrom As Date = Me.dtFrom.xDate
        Dim Res As String = rblResolution.SelectedValue
        Dim dt As New DataTable
        ds = New DataSet
        'Since we enforce that Hour resolutions go over one day
        'Day resolutions one month
        'And Month resolutions one year
        'We adjust the dtEnd to be those amounts from the dtFrom date
        'So all date come back and the nav links work correctly
        GenColumns(dtFrom, dtEnd, Res, dt)
        ' GenColumns must run first. It sets dtEnd and colColor, and AddRow clamps to the column
        ' count it creates.
        GenRows(dtFrom, dtEnd, Res, dt, cmbStatus.SelectedValue)
        ds.Tables.Add(dt)
        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub

    Private Sub GenColumns(ByVal dtStart As Date, ByRef dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable)
        'The first column is always the facility name, so we add that in the first and blank column
        'We also need to parse the array of Dates to add the date headers as required.
        'While parsing we also want to change the array colColor()
        'colColor() marks each column "O" or "E" by whether its period number is odd or even,
        ' so that the columns of alternate periods are coloured differently
        'Lastly, we need to show a new GI (make new reguest) regardless of sort, hence a straight asp link, not at the grid creation

        Dim i As Integer, NextDate As Date, iColCount As Integer, strHotlinkText As String

        Select Case Res
            Case "H"
                dtEnd = dtStart.AddDays(1)
            Case "D"
                dtEnd = dtStart.AddMonths(1)
            Case "WW"
                dtEnd = dtStart.AddMonths(1)
            Case "M"
                dtEnd = dtStart.AddYears(1)
            Case Else
        End Select

        'Add first column showing a new request link
        sqlFAMgmtFunctions.AddColumn("<a href='UserFacBookEdit.aspx?DF=" & Format(dtStart, "d MMM yyyy") & "&SF=" & cmbSort.SelectedValue & "&FT=" & cmbFacType.SelectedValue & "&VWH=" & Res & "&VWR=" & rblViewRecords.SelectedValue & "&VWT=" & cmbStatus.SelectedValue & "'><img src=../images/addbooking.gif border=0>Make new booking request</a>", "", tbl)

        iColCount = DateDiff(Res, dtStart, dtEnd, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ' Slot 0 matches the first column and stays empty. Period i goes in slot i + 1, so the
        ' slots line up with the cell indexes in DataGrid1_ItemDataBound.
        ReDim colColor(iColCount + 1)

        ' The loop runs 0 To iColCount inclusive, so the end date gets its own column. For "D"
        ' from 1 Mar to 1 Apr, iColCount is 31 and 32 period columns follow the link column.
        For i = 0 To iColCount
            NextDate = DateAdd(Res, i, dtStart)
            strHotlinkText = WeekdayName(Weekday(NextDate), True, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) & vbCrLf & Format(NextDate, "d MMM") & IIf(Res = "H", vbCrLf & Format(NextDate, "HH:mm"), "")

            ' Parity decides shading, so adjacent periods alternate colour. For "D" the week of
            ' year is used instead of the day, so whole weeks of days alternate rather than single
            ' days.
            colColor(i + 1) = IIf((DatePart(IIf(Res = "D", DateInterval.WeekOfYear, Res), NextDate) Mod 2) > 0, "O", "E")

            sqlFAMgmtFunctions.AddColumn(strHotlinkText, Format(NextDate, "d MMM yyyy"), tbl)
        Next


    End Sub


    Private Sub GenRows(ByVal dtStart As Date, ByVal dtEnd As Date, ByVal Res As String, ByRef tbl As DataTable, Optional ByVal StatusFilter As String = "")
        'Now we need to add the bookings
        'First we connect and select recordset
        Dim sqlstr As String, FacBookConnection As New SqlClient.SqlConnection(modData.ConnStr)
        Dim FacBookCommand As SqlClient.SqlCommand, FacBookDReader As SqlClient.SqlDataReader
        Dim SQLFromDate As String, sqlToDate As String, strMeFirst As Object
        SQLFromDate = Format(dtStart, "d MMM yyyy HH:mm:ss")
        sqlToDate = Format(dtEnd, "d MMM yyyy HH:mm:ss")

        ' "A" widens the filter to rows matching the session's RecipientString condition, plus the
        ' user's own requests. Any other value shows only the user's own requests.
        If rblViewRecords.SelectedValue = "A" Then
            strMeFirst = "(" & HttpContext.Current.Session("RecipientString") & " OR (RequestedBy=" & IGWebAppSecure.Main.GetCurrentLoginID & ")) "
            'Join with tblSecLoginsRecipients to show records where giID is a recipint
        Else
            strMeFirst = "(RequestedBy=" & IGWebAppSecure.Main.GetCurrentLoginID & ") "
            'Only show the GI's requested.
        End If

        sqlstr = "SELECT tblFAFacilityBooking.FacilityID, tblFAFacilities.Facility, tblFAFacilityBooking.FacilityBookingID, tblFAFacilityBooking.DateFrom, tblFAFacilityBooking.DateTo, tblFAFacilityBooking.ApprovalStatus, tblSecLogins.DispName, tblSecLogins.LoginID " &
                    "FROM tblFAFacilityBooking LEFT OUTER JOIN tblSecLogins ON tblFAFacilityBooking.RequestedBy = tblSecLogins.LoginID RIGHT OUTER JOIN tblFAFacilities ON tblFAFacilityBooking.FacilityID = tblFAFacilities.FacilityID " &
                    "WHERE " & strMeFirst & "AND (tblFAFacilities.FacilityType=@FacilityType) " &
                    "AND (((tblFAFacilityBooking.DateTo>='" & SQLFromDate & "') AND (tblFAFacilityBooking.DateTo<='" & sqlToDate & "')) OR " &
                    "((tblFAFacilityBooking.DateFrom>='" & SQLFromDate & "') AND (tblFAFacilityBooking.DateFrom<='" & sqlToDate & "')) OR " &
                    "((tblFAFacilityBooking.DateFrom<@PeriodStart) AND (tblFAFacilityBooking.DateTo>@PeriodEnd))) " &
                    IIf(Len(StatusFilter) = 1, "AND (tblFAFacilityBooking.ApprovalStatus=" & modData.SQLQuotes(StatusFilter, modData.DBType.DBStringN) & ") ", "")

        Select Case cmbSort.SelectedValue
            Case "B"
                sqlstr &= "ORDER BY tblFAFacilities.Facility, tblFAFacilityBooking.DateFrom, tblFAFacilityBooking.FacilityBookingID"
            Case "R"
                sqlstr &= "ORDER BY tblFAFacilities.Facility, tblFAFacilityBooking.RequestDate, tblFAFacilityBooking.DateFrom, tblFAFacilityBooking.FacilityBookingID"
            Case "I"
                sqlstr &= "ORDER BY tblFAFacilities.Facility, tblFAFacilityBooking.FacilityBookingID"
        End Select
        FacBookCommand = New SqlClient.SqlCommand(sqlstr, FacBookConnection)
        FacBookCommand.Parameters.AddWithValue("@FacilityType", cmbFacType.SelectedValue)
        FacBookCommand.Parameters.AddWithValue("@PeriodStart", dtStart)
        FacBookCommand.Parameters.AddWithValue("@PeriodEnd", dtEnd)

        FacBookConnection.Open()
        Dim i As Integer
        FacBookDReader = FacBookCommand.ExecuteReader()
        Do While FacBookDReader.Read()
            AddRow(FacBookDReader.Item("Facility"), CInt(FacBookDReader.Item("FacilityID")), CInt(FacBookDReader.Item("FacilityBookingID")), NZStr(FacBookDReader.Item("DispName"), ""), NZInt(FacBookDReader.Item("LoginID"), 0), CDate(FacBookDReader.Item("DateFrom")), CDate(FacBookDReader.Item("DateTo")), CStr(FacBookDReader.Item("ApprovalStatus")), Res, dtStart, tbl)
        Loop
        FacBookDReader.Close()
        FacBookConnection.Close()
        FacBookDReader = Nothing
        FacBookCommand = Nothing
        FacBookConnection = Nothing
    End Sub

    Private Sub AddRow(ByVal FacilityName As String, ByVal FacilityID As Integer, ByVal FacBookID As Integer, ByVal DispName As String, ByVal LoginID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal AppStatus As String, ByVal Res As String, ByVal dtStart As Date, ByRef dt As DataTable)
        'First see if we create a new group or not to follow the Facility Name
        'The the columns, as calculated by the difference in dates.. Note that this only works well because 
        ' we guarantee that any bokings retrieved form the SQL routine DO have SOME part in the date range

        Static cSec As String
        Dim c As String = ""
        ' Headings are added only when the facility name changes, so rows must arrive with each
        ' facility together. Every ORDER BY in GenRows sorts by Facility first. cSec is Static, so
        ' it keeps its value between calls on this page instance.
        If dt.Rows.Count = 0 Then cSec = Nothing
        If StrComp(cSec, FacilityName, CompareMethod.Text) <> 0 Then
            cSec = FacilityName
            sqlFAMgmtFunctions.AddNewGroup(FacilityName, dt)
        End If

        Dim iColFrom As Integer, iColTo As Integer, dr As DataRow

        ' Columns are counted in whole periods from dtStart, plus 1 to skip the name column. A
        ' booking starting before dtStart gives a value below 1 and is pinned to the first period.
        iColFrom = DateDiff(Res, dtStart, dtFrom, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
        'The calc above will pin any bookings after the first dtCol from jumping to later columns, simply by rounding
        If iColFrom < 1 Then iColFrom = 1
        iColTo = DateDiff(Res, dtStart, dtTo, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
        ' A booking ending after the last column is cut off at the last column. For "D" from 1
        ' Mar, a booking from 27 Feb to 3 Mar spans columns 1 to 3.
        If iColTo > (dt.Columns.Count - 1) Then iColTo = (dt.Columns.Count - 1)

        dr = dt.NewRow()

        ' The edit link is shown only on the current user's own bookings. It carries the same
        ' query keys that Page_Load reads back.
        If LoginID = IGWebAppSecure.Main.GetCurrentLoginID() Then
            c = "<a href='UserFacBookEdit.aspx?FBID=" & FacBookID & "&DF=" & Format(dtStart, "d MMM yyyy") & "&SF=" & cmbSort.SelectedValue & "&FT=" & cmbFacType.SelectedValue & "&VWH=" & Res & "&VWR=" & rblViewRecords.SelectedValue & "&VWT=" & cmbStatus.SelectedValue & "'><img src=../images/edit.gif border=0></a>"
        End If
        dr(0) = c & HttpUtility.HtmlEncode(DispName) & " (" & FacBookID & ")"
        ' This marker is split on "|" in DataGrid1_ItemDataBound. The field order must match:
        ' marker, status, first column, last column.
        dr(1) = "[SPAN]" & "|" & AppStatus & "|" & iColFrom & "|" & iColTo
        dt.Rows.Add(dr)

    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim iIdx As Integer
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(0).Width = Unit.Pixel(170)
            For iIdx = 1 To (e.Item.Cells.Count - 1)
                If colColor(iIdx).Equals("O") Then
                    e.Item.Cells(iIdx).BackColor = Color.PaleGoldenrod
                ElseIf colColor(iIdx).Equals("E") Then
                    e.Item.Cells(iIdx).BackColor = Color.LightBlue
                End If
            Next
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If InStr(e.Item.Cells(0).Text, "[NewGroup]") = 1 Then
                e.Item.Cells(0).Text = Replace(e.Item.Cells(0).Text, "[NewGroup]", "")
                ' The span is set before removing cells, so the heading fills the full width.
                e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                For iIdx = 1 To (e.Item.Cells.Count - 1)
                    e.Item.Cells.RemoveAt(1)
                Next
                e.Item.Cells(0).HorizontalAlign = HorizontalAlign.Left
                e.Item.Cells(0).Font.Bold = True
                e.Item.BackColor = Color.LightCyan
            Else
                e.Item.Cells(0).Width = Unit.Pixel(170)

                ' Shading is applied before cells are merged, while each cell index still equals
                ' its column.
                For iIdx = 1 To (e.Item.Cells.Count - 1) 'Shade the cells by period
                    If colColor(iIdx).Equals("O") Then
                        e.Item.Cells(iIdx).BackColor = Color.PaleGoldenrod
                    ElseIf colColor(iIdx).Equals("E") Then
                        e.Item.Cells(iIdx).BackColor = Color.LightBlue
                    End If
                Next


                If InStr(e.Item.Cells(1).Text, "[SPAN]|") = 1 Then
                    Dim id() As String, iColFrom As Integer, iColTo As Integer
                    id = Split(e.Item.Cells(1).Text, "|")
                    iColFrom = CInt(id(2))
                    iColTo = CInt(id(3))
                    ' Cells shift left as they are removed, so index iColFrom + 1 is removed
                    ' repeatedly. For columns 3 to 5 the span is 3, and cell 4 is removed twice.
                    e.Item.Cells(iColFrom).ColumnSpan = iColTo - iColFrom + 1

                    For iIdx = (iColFrom + 1) To iColTo
                        e.Item.Cells.RemoveAt(iColFrom + 1)
                    Next

                    Select Case id(1)
                        Case "P"
                            e.Item.Cells(iColFrom).BackColor = Color.Orange
                        Case "A"
                            e.Item.Cells(iColFrom).BackColor = Color.Green
                        Case "D", "C"
                            e.Item.Cells(iColFrom).BackColor = Color.Red
                    End Select
                    ' The marker cell's text is cleared. When iColFrom is 1 this is the merged
                    ' cell itself.
                    e.Item.Cells(1).Text = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The grid is built in Page_Load only on the first request, so every control change rebuilds
    ''' it here.
    ''' </summary>
    Private Sub dtFrom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    Private Sub rblResolution_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblResolution.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStatus.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbSort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSort.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    Private Sub cmbFacType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFacType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub rblViewRecords_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblViewRecords.SelectedIndexChanged
        GenGrid()
    End Sub
End Class
