' Counts facility booking requests over a date range, grouped by run, module, class, type,
' required facility type and capacity. The counts are shown in a grid or exported as CSV. The
' chosen dates are kept in the ModPref cookie, which the module scheduling page also uses for its
' module ticks, and are restored on first load. Generate and Export both build their query through
' GenSQL, which checks the dates and saves them before returning the SQL.
Imports System.Web

Public Class ResourceCapacityModules
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        lblError.Text = ""
        txtStartDate.xDateTimeFormatInfo = DTFI
        txtEndDate.xDateTimeFormatInfo = DTFI
        If Not Page.IsPostBack Then
            Dim c As HttpCookie = Request.Cookies("ModPref")
            If Not c Is Nothing Then
                ' Cookie dates are applied only when they parse, so a missing or damaged value
                ' leaves the boxes unchanged.
                Dim dtStr As String = c.Values("ResCapStartDt")
                Dim dtEnd As String = c.Values("ResCapEndDt")
                If IsDate(dtStr) Then txtStartDate.xDate = dtStr
                If IsDate(dtEnd) Then txtEndDate.xDate = dtEnd
            End If
        End If
    End Sub

    Private Sub LoadData()
        Dim sSQL As String = GenSQL(lblError.Text)
        Dim bSuccess As Boolean = False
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


    Private Function GenSQL(ByRef ErrMsg As String) As String
        If Not (Len(txtStartDate.Text) > 0 And txtStartDate.xIsValidDateB And Not (txtStartDate.xIsEmpty)) Then
            ErrMsg = "Please enter a valid Start date."
            Return ""
        End If

        If Not (Len(txtEndDate.Text) > 0 And txtEndDate.xIsValidDateB And Not (txtEndDate.xIsEmpty)) Then
            ErrMsg = "Please enter a valid End date."
            Return ""
        End If

        Dim c As HttpCookie = Request.Cookies("ModPref")
        If c Is Nothing Then
            c = New HttpCookie("ModPref")
        End If
        ' The dates are stored as text and read back through IsDate in Page_Load; other keys
        ' already in the cookie are kept.
        c.Values("ResCapStartDt") = Format(txtStartDate.xDate, "d MMM yyyy")
        c.Values("ResCapEndDt") = Format(txtEndDate.xDate, "d MMM yyyy")
        Response.Cookies.Add(c)


        ' Bookings with ApprovalStatus C or D, or with BookingType M, are left out. The end bound
        ' is the day after the End date, compared with <, so a booking that ends at any time on
        ' the End date itself is still counted.
        Return "SELECT RunCode AS [Run Code], ModuleCode AS [Module], ClassCode AS [Class], [Type], ReqFacType AS [Req. FacType], ReqCapacity AS [Req. Capacity], " _
            & "COUNT(FacilityBookingID) AS [Req. Count] FROM vwFAFacBookDetailsAll WHERE ApprovalStatus NOT IN ('C','D') AND BookingType<>'M' " _
            & "AND StartDateTime>=" & SQLQuotes(txtStartDate.xDate, DBType.DBDate) & " AND EndDateTime<" & SQLQuotes(DateAdd(DateInterval.Day, 1, txtEndDate.xDate), DBType.DBDate) _
            & " GROUP BY RunCode, ModuleCode, ClassCode, [Type], ReqFacType, ReqCapacity ORDER BY RunCode, ModuleCode, ClassCode, [Type], ReqFacType, ReqCapacity"
    End Function

    Protected Sub btnExport_Click(sender As Object, e As System.EventArgs) Handles btnExport.Click
        Dim dt As DataTable = Nothing
        Dim sSQL As String = GenSQL(lblError.Text)
        ' Returning early keeps the validation message that GenSQL put in lblError instead of
        ' replacing it with "Nothing to export!".
        If Len(sSQL) = 0 Then Exit Sub
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            SendCSV(dt, "Resource Capacity by Modules (" & Format(txtStartDate.xDate, "d MMM yy") & " - " & Format(txtEndDate.xDate, "d MMM yy") & ").csv", True)
        Else
            lblError.Text = "Nothing to export!"
        End If
    End Sub

    Protected Sub btnGenerate_Click(sender As Object, e As System.EventArgs) Handles btnGenerate.Click
        LoadData()
    End Sub


End Class
