' Shows the signed-in user's facility bookings in a sortable grid, filtered by a From/To date
' range. Page_Load sets up the date pickers and, on the first request only, the default range,
' sort column and direction. GenGrid builds and runs the query, then binds the grid. The sort
' column and direction are kept in ViewState between postbacks; the sort, refresh and date-change
' handlers update that state or read it, then call GenGrid again.
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataAdapter
Imports System.Data.SqlClient
Imports PeterBlum.PetersDatePackage
Imports System.Web.UI.WebControls.DataGridItem
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class UserFacilityHistory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Entries sit in groups of three and are passed whole to the sqlFAMgmtFunctions converters.
    ''' The third entry of each group matches the form stored in ViewState("SF"), such as
    ''' "tblFAFacilityUse.CheckIn" for the CheckIn column.
    ''' </summary>
    Dim FieldData() As String = {"FacilityBookingID", "BookingID", "FacilityBookingID", _
                                  "FAUser", "User", "FAUser", _
                                  "ProcChkInBy", "Admin check-in", "ProcChkInBy", _
                                  "CheckIn", "Check-in", "tblFAFacilityUse.CheckIn", _
                                  "ProcChkOutBy", "Admin check-out", "ProcChkOutBy", _
                                  "CheckOut", "Check-out", "tblFAFacilityUse.CheckOut", _
                                  "FacilityDue", "Due Date", "FacilityDue"}

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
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
        ' Runs on every request, postbacks included, so both pickers read and show dates as day,
        ' month number and four-digit year, separated by spaces.
        Dim objDateFormat As New System.Globalization.DateTimeFormatInfo
        objDateFormat.DateSeparator = " "
        objDateFormat.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = objDateFormat
        dtTo.xDateTimeFormatInfo = objDateFormat

        SqlConnection1.ConnectionString = modData.ConnStr

        If (Not IsPostBack) Then
            ' Only the scheme, host and path of the referring page are kept; its query string is
            ' dropped.
            If Web.HttpContext.Current.Request.UrlReferrer IsNot Nothing Then
                Me.ViewState("referrer") = Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(UriPartial.Path)
            End If
            dtTo.xDate = Date.Today
            dtFrom.xDate = DateAdd(DateInterval.Month, -1, Date.Today)
            ' Query-string values are used when present. Otherwise the grid opens sorted by
            ' check-in, newest first, and the direction is upper-cased so later comparisons with
            ' "ASC" and "DESC" match.
            Me.ViewState("SF") = IIf(Len(Request.QueryString("SF")) > 0, Request.QueryString("SF"), "tblFAFacilityUse.CheckIn")
            Me.ViewState("SD") = UCase(CStr(IIf(Len(Request.QueryString("SD")) > 0, Request.QueryString("SD"), "DESC")))
            GenGrid()
        End If

    End Sub

    Private Sub GenGrid()
        DataGrid1.Visible = False
        ' With no From date the grid stays hidden and no query runs. The To date is optional.
        If Len(dtFrom.Text) = 0 Then Exit Sub

        Dim SQLstring As String = "SELECT tblFAFacilityUse.FacilityBookingID, tblFAFacilities.Facility, " & _
                                  "tblSecLogins.DispName AS ProcChkInBy, tblFAFacilityUse.CheckIn, " & _
                                  "tblSecLogins_1.DispName AS ProcChkOutBy, tblFAFacilityUse.CheckOut, tblFAFacilityUse.FacilityDue, tblFAFacilityUse.Comments " & _
                                  "FROM tblFAFacilityUse LEFT OUTER JOIN tblFAFacilities ON tblFAFacilityUse.FacilityID = tblFAFacilities.FacilityID LEFT OUTER JOIN " & _
                                  "tblSecLogins tblSecLogins_1 ON tblFAFacilityUse.ProcessedChkOutBy = tblSecLogins_1.LoginID LEFT OUTER JOIN " & _
                                  "tblSecLogins ON tblFAFacilityUse.ProcessedChkInBy = tblSecLogins.LoginID " & _
                                  "WHERE (tblFAFacilityUse.UserID=" & IGWebAppSecure.Main.GetCurrentLoginID() & ")"
        ' A booking passes if either its check-in or its check-out is on or after From. A booking
        ' that starts before From and ends after To therefore still passes both filters. A null
        ' CheckOut makes its comparison unknown, so CheckIn alone decides.
        SQLstring &= " AND ((tblFAFacilityUse.CheckIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "') OR " & _
                    "(tblFAFacilityUse.CheckOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "'))"
        If Len(dtTo.Text) > 0 Then
            ' One day is added and compared with "<", so the bound is midnight at the start of the
            ' day after To. Times anywhere on the To day are included.
            SQLstring &= " AND ((tblFAFacilityUse.CheckIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "') OR " & _
                        "(tblFAFacilityUse.CheckOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "'))"
        End If
        ' Sort field and direction come from the query string, so only safe values reach the SQL text
        Dim SortField As String = CStr(ViewState("SF"))
        Dim SortDir As String = CStr(ViewState("SD"))
        ' Any name holding a space, bracket or quote fails the pattern, and the grid falls back to
        ' check-in order.
        If SortField Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(SortField, "^[A-Za-z0-9_.]+$") Then SortField = "tblFAFacilityUse.CheckIn"
        If UCase(SortDir) <> "ASC" Then SortDir = "DESC"
        SQLstring &= " ORDER BY " & SortField & " " & SortDir
        Dim datFA As New DataSet
        Dim cmdDetail As New SqlClient.SqlCommand(SQLstring, SqlConnection1)
        Dim daFA As New SqlClient.SqlDataAdapter(cmdDetail)
        ' The grid is given the whole DataSet with no DataMember, so it binds the single table
        ' filled here.
        datFA.Tables.Add(New DataTable("tblFAFacilities"))
        daFA.Fill(datFA.Tables(0))

        DataGrid1.DataSource = datFA
        DataGrid1.DataBind()
        DataGrid1.Visible = True
    End Sub

#Region " Grid Formatting "
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim i As Integer, s As String, SelField As String = ViewState("SF")
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim hLink As LinkButton
                For i = 0 To e.Item.Cells.Count - 1
                    ' Each header cell's first control is taken as a LinkButton, which the grid
                    ' renders for headers when sorting is on.
                    hLink = e.Item.Cells(i).Controls(0)
                    s = sqlFAMgmtFunctions.ConvField2Search(hLink.Text, FieldData)
                    hLink.Text = sqlFAMgmtFunctions.ConvField2Display(hLink.Text, FieldData)
                    ' Only the active sort column gets a direction marker. The opposite marker is
                    ' removed first so that repeated binds do not stack markers.
                    If s = SelField Then
                        If ViewState("SD") = "DESC" Then
                            hLink.Text = Replace(hLink.Text, sqlFAMgmtFunctions.imgAsc, "") & sqlFAMgmtFunctions.imgDesc
                        Else
                            hLink.Text = Replace(hLink.Text, sqlFAMgmtFunctions.imgDesc, "") & sqlFAMgmtFunctions.imgAsc
                        End If
                    End If
                Next
            Case ListItemType.Item, ListItemType.AlternatingItem
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    ' Mid from position 8 drops the seven-character "SPANALL" prefix.
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    ' Index 1 is removed on every pass because the remaining cells shift left.
                    ' With 8 cells, 7 removals leave one cell spanning all 8 columns.
                    For i = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub
#End Region

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim SortField As String = e.SortExpression
        ' The sort expression is converted to the same form stored in ViewState("SF"), so a click
        ' on the current column is recognised for toggling.
        SortField = sqlFAMgmtFunctions.ConvField2Search(SortField, FieldData)
        If SortField <> ViewState("SF") Then ' new column
            ViewState("SF") = SortField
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

    ''' <summary>
    ''' Reruns the query with the current dates; the sort order is still held in ViewState.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenGrid()
    End Sub

    ''' <summary>
    ''' Each date change rebuilds the grid at once, using the stored sort.
    ''' </summary>
    Private Sub dtFrom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    Private Sub dtTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtTo.TextChanged
        GenGrid()
    End Sub
End Class
