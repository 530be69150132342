' Lists and exports a module schedule for one run over a date range. On first load the run list is
' filled and the run's module checkboxes are bound, with earlier ticks restored from the ModPref
' cookie. Choosing a run copies its dates into the date boxes and rebinds the modules. Generate
' and Export both use GenSQL, which checks the input, saves the ticks to the cookie and builds the
' fnFA_GenTermTable call. Option Compare Text makes the InStr cookie match case-insensitive.
Option Compare Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ModuleSchedulingOutput
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        lblError.Text = ""
        txtStartDate.xDateTimeFormatInfo = DTFI
        txtEndDate.xDateTimeFormatInfo = DTFI
        If Not IsPostBack Then
            ddlRun.ConnectionString = ConnStr
            ' The placeholder has an empty value, so every Len(SelectedValue) > 0 check treats it
            ' as no run selected.
            ddlRun.Populate(True, "- Select Run -", "")
            BindModulesForRun()
        End If
    End Sub

    Private Sub LoadData()
        ' lblError.Text is passed ByRef, so VB copies any validation message from GenSQL back into
        ' the label when the call returns.
        Dim sSQL As String = GenSQL(lblError.Text)
        Dim bSuccess As Boolean = False
        ' The grid is emptied first so that a failed or empty query never leaves the previous
        ' results on screen.
        GridView1.DataSource = Nothing
        GridView1.DataBind()
        If Len(sSQL) > 0 Then
            Dim dt As DataTable = Nothing
            If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
                GridView1.DataSource = dt
                GridView1.DataBind()
                bSuccess = True
            End If
        End If

        If Len(lblError.Text) = 0 And Not bSuccess Then
            lblError.Text = "No records found. Please check paramters and try again."
        End If
    End Sub

    Private Sub BindModulesForRun()
        chkModules.ClearSelection()
        If Len(ddlRun.SelectedValue) > 0 Then


            Dim dt As DataTable = Nothing
            ' Rebinding replaces the checkbox items, so ticks are restored from the cookie
            ' afterwards rather than carried over from the previous run.
            If ExecSQLDR("SELECT DISTINCT ModuleCode FROM tblFAModulesLookup WHERE RunCode=" & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN), dt, 240, False, "") > 0 Then
                chkModules.DataSource = dt
                chkModules.DataBind()
                '----load cookie
                Dim c As HttpCookie = Request.Cookies("ModPref")
                If Not c Is Nothing Then
                    ' The cookie holds one value per run code, in the form GenSQL writes, for
                    ' example "{A},{B}".
                    Dim Mods As String = NZStr(c.Values(ddlRun.SelectedValue), "")
                    If Len(Mods) > 0 Then
                        For Each itm In chkModules.Items
                            ' The braces stop one code from matching inside another, so "{A}" does
                            ' not match "{AB}".
                            If InStr(Mods, "{" & CType(itm, ListItem).Value & "}") > 0 Then
                                CType(itm, ListItem).Selected = True

                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    Protected Sub ddlRun_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlRun.SelectedIndexChanged
        If Len(ddlRun.SelectedValue) > 0 Then
            ' The xDate properties are passed ByRef, so VB writes the fetched dates straight back
            ' into the date boxes.
            GetRunDates(ddlRun.SelectedValue, txtStartDate.xDate, txtEndDate.xDate)
        End If
        BindModulesForRun()
    End Sub

    Private Sub GetRunDates(ByVal MR As String, ByRef StartDate As Date, ByRef EndDate As Date)
        '----get start and end date for the selected run
        Dim dtRun As DataTable = Nothing
        ' Only the row with the earliest StartDate is used. If there are no rows, the dates stay
        ' as they were, and a null column becomes Date.MinValue.
        If ExecSQLDR("SELECT TOP 1 StartDate, EndDate FROM tblFAModulesLookup WHERE RunCode=" & SQLQuotes(MR, DBType.DBStringN) & " ORDER BY StartDate", dtRun, 240, False, "") > 0 Then
            StartDate = NZDate(dtRun.Rows.Item(0)("StartDate"), Date.MinValue)
            EndDate = NZDate(dtRun.Rows.Item(0)("EndDate"), Date.MinValue)
        End If
    End Sub

    Private Function GenSQL(ByRef ErrMsg As String) As String
        If Not (Len(txtStartDate.Text) > 0 And txtStartDate.xIsValidDateB And Not (txtStartDate.xIsEmpty)) Then
            ErrMsg = "Please enter a valid Start date."
            Return ""
        End If

        If Not (Len(txtEndDate.Text) > 0 And txtEndDate.xIsValidDateB And Not (txtEndDate.xIsEmpty)) Then
            ErrMsg = "Please enter a valid End date."
            Return ""
        End If

        If Not Len(ddlRun.SelectedValue) > 0 Then
            ErrMsg = "Please select a Run."
            Return ""
        End If

        Dim Mods As String = ""
        For Each itm In chkModules.Items
            If CType(itm, ListItem).Selected Then
                ' Ticked modules with codes A and B give "{A},{B}", which is both saved in the
                ' cookie and passed to fnFA_GenTermTable.
                Mods = Mods & IIf(Len(Mods) > 0, ",", "") & "{" & CType(itm, ListItem).Text & "}"

            End If
        Next

        If Len(Mods) <= 0 Then
            ErrMsg = "Please select at least 1 module."
            Return ""
        End If

        '----save query cookie
        Dim c As HttpCookie = Request.Cookies("ModPref")
        If c Is Nothing Then
            c = New HttpCookie("ModPref")
        End If
        c.Values(ddlRun.SelectedValue) = Mods
        Response.Cookies.Add(c)

        Return "SELECT * FROM fnFA_GenTermTable(" & SQLQuotes(txtStartDate.xDate, DBType.DBDate) & ", " &
        SQLQuotes(txtEndDate.xDate, DBType.DBDate) & ", " & SQLQuotes(ddlRun.SelectedValue, DBType.DBStringN) & ", " & SQLQuotes(Mods, DBType.DBStringN) & ",0)"
    End Function

    Protected Sub btnExport_Click(sender As Object, e As System.EventArgs) Handles btnExport.Click
        Dim dt As DataTable = Nothing
        Dim sSQL As String = GenSQL(lblError.Text)
        ' AndAlso skips the query when validation failed, and the ElseIf keeps the validation
        ' message rather than replacing it.
        If Len(sSQL) > 0 AndAlso ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            SendCSV(dt, "Schedule for run " & ddlRun.SelectedValue & ".csv", True)
        ElseIf Len(lblError.Text) = 0 Then
            lblError.Text = "Nothing to export!"
        End If
    End Sub

    Protected Sub btnGenerate_Click(sender As Object, e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub

    Private Sub GridView1_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow
                ' Column 1 is shown as day, short month name and four-digit year when its text
                ' parses as a date; other text is left alone.
                Dim tmp As String = e.Row.Cells.Item(1).Text
                If IsDate(tmp) Then
                    e.Row.Cells.Item(1).Text = Format(CDate(tmp), "d MMM yyyy")
                End If
                For i As Integer = 2 To e.Row.Cells.Count - 1
                    ' From column 2 on, line breaks become <BR> so that multi-line values show on
                    ' separate lines in the HTML grid.
                    e.Row.Cells.Item(i).Text = Replace(e.Row.Cells.Item(i).Text, vbCrLf, "<BR>", 1, -1, CompareMethod.Binary)
                Next
            Case Else
        End Select
    End Sub
End Class
