' Lets a user choose a start and end date, then builds a term table for that range through a
' stored procedure and shows it in a grid or sends it as a CSV file. GenSQL both checks the dates
' and builds the SQL batch, returning an empty string when a check fails. LoadData, GetDT and both
' button handlers call it again rather than passing its result along. Its error text reaches
' lblError through the ByRef argument. The chosen dates are stored per login in tblSecLookup and
' restored on the first load.
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class FacBookingTermSummary
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request so a message shows only for the action that set it.
        lblError.Text = ""

        ' Set on every request, postbacks included, so typed dates are parsed in the same format.
        txtStartDate.xDateTimeFormatInfo = sqlFAMgmtFunctions.DTFI
        txtEndDate.xDateTimeFormatInfo = sqlFAMgmtFunctions.DTFI

        If Not IsPostBack Then
            ' Runs only on the first load, so saved dates never overwrite what the user typed on a
            ' postback.
            LoadSettings()
        End If
    End Sub

    Private Sub LoadData()
        Dim strSQL As String = GenSQL(lblError.Text)
        Dim bOK As Boolean = False

        ' Clearing the grid first keeps old rows from staying visible when validation fails or
        ' nothing is returned.
        GridView1.DataSource = Nothing
        GridView1.DataBind()

        If Len(strSQL) > 0 Then
            Dim dt As DataTable = GetDT()
            If dt.Rows.Count > 0 Then
                GridView1.DataSource = dt
                GridView1.DataBind()
                bOK = True
            End If
        End If

        ' Leaves any validation message from GenSQL in place and adds the no-records text only
        ' when no message was set.
        If Len(lblError.Text) = 0 And bOK = False Then
            lblError.Text = "No records found. Please check parameters and try again."
        End If
    End Sub

    Private Function GenSQL(ByRef ErrMsg As String) As String
        If Not (Len(txtStartDate.Text) > 0 And
                txtStartDate.xIsValidDateB And
                Not txtStartDate.xIsEmpty) Then
            ErrMsg = "Please enter a valid Start date."
            Return ""
        End If

        If Not (Len(txtEndDate.Text) > 0 And
                txtEndDate.xIsValidDateB And
                Not txtEndDate.xIsEmpty) Then
            ErrMsg = "Please enter a valid End date."
            Return ""
        End If

        ' The comparison is strict, so the same date in both boxes is rejected.
        If Not (txtEndDate.xDate > txtStartDate.xDate) Then
            ErrMsg = "Start date must be less than End date."
            Return ""
        End If

        Dim strSQL As String = ""
        ' The batch runs the procedure, which fills the global temp table, and then reads that
        ' table. Converting [Date] to datetime sorts the rows by date rather than as text.
        strSQL = "EXEC dbo.spFA_GenTermTable 'FacBookTermSummary', " &
                                SQLQuotes(txtStartDate.xDate, DBType.DBDate) & ", " &
                                SQLQuotes(txtEndDate.xDate, DBType.DBDate) &
                                ", '09:00-12:00,12:30-15:30,16:00-19:00,19:00-22:00';" & vbCrLf &
                                "SELECT * FROM ##FacBookTermSummary ORDER BY CONVERT(datetime,[Date])"

        Return strSQL

    End Function

    Private Function GetDT() As DataTable
        Dim DT As DataTable = Nothing
        Dim strSQL As String = GenSQL(lblError.Text)
        ' Allows 240 seconds for the query.
        Dim intTimeout As Integer = 240
        Dim bErrorHandle As Boolean = False
        Dim LogID As String = ""

        If ExecSQLDR(strSQL, DT, intTimeout, bErrorHandle, LogID) > 0 Then

        End If

        Return DT

    End Function

    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' Stops before SaveSettings when the dates are invalid, so bad dates are never stored.
        If Len(GenSQL(lblError.Text)) = 0 Then Exit Sub
        SaveSettings()

        Dim DT As DataTable = GetDT()

        If DT.Rows.Count > 0 Then
            SendCSV(DT, "TermSchedule.csv", True)
        Else
            lblError.Text = "Nothing to export!"
        End If
    End Sub

    Protected Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        ' GenSQL is used here only as a check and its message is dropped. LoadData runs it again
        ' and shows the message.
        If Len(GenSQL("")) > 0 Then SaveSettings()

        LoadData()
    End Sub

    Private Sub GridView1_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles GridView1.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.Header
                ' Cells 0 and 1 are skipped. From cell 2 on, CRLF becomes <BR> so multi-line text
                ' breaks in the HTML.
                For i As Integer = 2 To e.Row.Cells.Count - 1
                    e.Row.Cells(i).Text = Replace(e.Row.Cells(i).Text, vbCrLf, "<BR>")
                Next
            Case DataControlRowType.DataRow
                'Format date column to d MMM yyyy
                Dim strTmp As String = e.Row.Cells(1).Text
                ' Cell 1 is reformatted only when its text parses as a date.
                If IsDate(strTmp) Then
                    e.Row.Cells(1).Text = Format(CDate(strTmp), "d MMM yyyy")
                End If

                'Replace CRLF with <BR> for the remaining columns
                For i As Integer = 2 To e.Row.Cells.Count - 1
                    e.Row.Cells(i).Text = Replace(e.Row.Cells(i).Text, vbCrLf, "<BR>")
                Next
        End Select
    End Sub

    Private Sub SaveSettings()
        'Save start and end dates in tblSecLookup

        Dim strSQL As String = "DELETE FROM tblSecLookup WHERE LookupCat='FacBookTermPeriod' AND LookupKey=" &
            SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN) & "; " &
            "INSERT INTO tblSecLookup (LookupCat, LookupKey, LookupValue) VALUES ('FacBookTermPeriod', " &
            SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN) & ", " &
            SQLQuotes(Format(txtStartDate.xDate, "d MMM yyyy") & "|" & Format(txtEndDate.xDate, "d MMM yyyy"), DBType.DBStringN) & ")"
        ExecSQLNonQuery(strSQL, 240, False, "")
    End Sub

    Private Sub LoadSettings()
        Dim strSQL As String = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='FacBookTermPeriod' AND LookupKey=" &
            SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN)
        Dim strValue As String = CStr(ExecSQLScalar(strSQL, 240, False, ""))

        If Len(strValue) > 0 Then
            Dim strarrValue As String() = Split(strValue, "|")
            ' Needs exactly two parts. Today is passed to NZDate as the default for each part.
            If UBound(strarrValue) = 1 Then
                txtStartDate.xDate = NZDate(strarrValue(0), Today)
                txtEndDate.xDate = NZDate(strarrValue(1), Today)
            End If
        End If
    End Sub
End Class
