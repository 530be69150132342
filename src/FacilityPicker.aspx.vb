' A pop-up page that lists facilities of one type, optionally narrowed by first letter and by
' being free over a time range, and hands the chosen facility's name and id back to the window
' that opened it. On the first request Page_Load restores the user's saved choices from a
' per-login cookie, applies query-string overrides and builds the grid. Later filter changes
' rebuild it through GenGrid. Clicking a row makes ItemCommand emit script that fills two opener
' form fields and closes the pop-up.
Imports PeterBlum.DES
Imports PeterBlum.PetersDatePackage
Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Public Class FacilityPicker
    Inherits System.Web.UI.Page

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
        ' Both date pickers show day, two-digit month and four-digit year separated by spaces.
        Dim FromDateInfo As New System.Globalization.DateTimeFormatInfo

        FromDateInfo.DateSeparator = " "
        FromDateInfo.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = FromDateInfo
        dtTo.xDateTimeFormatInfo = FromDateInfo

        PopUpWindowInit(Me)
        ' Set on every request because GenGrid can run from any postback event, not only the first
        ' load.
        SqlConnection1.ConnectionString = ConnStr
        If Not Page.IsPostBack Then
            ' Cookie values are loaded first so the Type and DTFR/DTTO query values below override
            ' them.
            UserSettings()
            cmbType.ConnectionString = ConnStr
            ' The list must be filled before SelectedValue is set, or the query-string type has no
            ' item to match.
            cmbType.Populate(False, "", "")
            If Len(Request.QueryString("Type")) > 0 Then
                cmbType.SelectedValue = Request.QueryString("Type")
            End If
            If Len(Request.QueryString("Tgt")) > 0 Then
                ' Kept in ViewState so GenGrid still knows the target mode on postbacks, when the
                ' query string is no longer read here.
                ViewState("Tgt") = Request.QueryString("Tgt")
            Else
                ViewState("Tgt") = 1
            End If
            ' Both ends of the range are required; supplying them also switches the availability
            ' filter on.
            If Len(Request.QueryString("DTFR")) > 0 And Len(Request.QueryString("DTTO")) > 0 Then
                dtTimeFrom.xDateTime = Request.QueryString("DTFR")
                dtTimeTo.xDateTime = Request.QueryString("DTTO")
                chkAvail.Checked = True
            End If
            GenGrid()
        End If
        ' Runs on every request so the enabled state of the date controls always follows the
        ' checkbox.
        UpdateUI()
    End Sub

    Private Sub GenGrid()
        Dim dt As New DataTable
        Dim ds As DataSet
        Dim cmd As SqlClient.SqlCommand
        Dim rd As SqlClient.SqlDataReader
        ds = New DataSet
        sqlFAMgmtFunctions.AddColumn("Display", "", dt)
        sqlFAMgmtFunctions.AddColumn("Key", "", dt)

        ' The letter filter is added only when cmbAlpha holds exactly one character, and it uses
        ' the @Alpha parameter bound further down.
        Dim strSQL As String = "SELECT tblFAFacilities.FacilityID, tblFAFacilities.Facility FROM tblFAFacilities WHERE (tblFAFacilities.FacilityType=" & SQLQuotes(cmbType.SelectedValue, DBType.DBStringN) & ")" & IIf(Len(cmbAlpha.SelectedValue) = 1, " AND (tblFAFacilities.Facility LIKE @Alpha + '%')", "")
        ' Drops facilities with an approved booking that overlaps the range: a booking overlaps
        ' when it starts before the range ends and ends after it starts. For a 10:00–12:00 range,
        ' an 11:00–13:00 booking is excluded, but a 12:00–13:00 booking is not, because 12:00 <
        ' 12:00 is false.
        If chkAvail.Checked = True And dtTimeFrom.xIsEmpty = False And dtTimeTo.xIsEmpty = False Then
            strSQL = strSQL & " AND (FacilityID NOT IN (SELECT DISTINCT FacilityID FROM tblFAFacilityBooking WHERE (ApprovalStatus = 'A') AND (DateFrom<'" & Format(dtTimeTo.xDateTime, "d MMM yyyy hh:mm tt") & "') AND (DateTo>'" & Format(dtTimeFrom.xDateTime, "d MMM yyyy hh:mm tt") & "')))"
        End If
        ' Mode 1 appends the session recipient condition unchanged. Mode 2 rewrites every "Target
        ' LIKE '%{" in it to "AdminTarget LIKE '%{", ignoring case. Any other value adds no
        ' recipient condition.
        Select Case ViewState("Tgt")
            Case 1
                strSQL = strSQL & " AND " & HttpContext.Current.Session("RecipientString")
            Case 2
                strSQL = strSQL & " AND " & Replace(HttpContext.Current.Session("RecipientString"), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text)
        End Select
        strSQL = strSQL & " ORDER BY tblFAFacilities.Facility"
        cmd = New SqlClient.SqlCommand(strSQL, SqlConnection1)
        ' This test must match the one that added the @Alpha placeholder, or the command will lack
        ' or misuse the parameter.
        If Len(cmbAlpha.SelectedValue) = 1 Then
            cmd.Parameters.AddWithValue("@Alpha", cmbAlpha.SelectedValue)
        End If
        SqlConnection1.Open()
        Try
            rd = cmd.ExecuteReader
            lblNoRecords.Visible = Not rd.HasRows
            While rd.Read
                AddRow(rd("Facility"), rd("FacilityID"), dt)
            End While
        Finally
            ' rd stays Nothing when ExecuteReader throws, so it is closed only if it was opened;
            ' the connection is closed either way.
            If Not rd Is Nothing Then rd.Close()
            SqlConnection1.Close()
        End Try

        ds.Tables.Add(dt)
        DataGrid1.DataSource = ds
        ' Setting the key field lets ItemCommand read a row's facility id through DataKeys.
        DataGrid1.DataKeyField = "Key"
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Values are written by position, so they rely on the Display, Key column order set up in
    ''' GenGrid.
    ''' </summary>
    Private Sub AddRow(ByVal Display As String, ByVal Key As String, ByRef dt As DataTable)
        Dim dr As DataRow
        dr = dt.NewRow
        dr.Item(0) = Display
        dr.Item(1) = Key
        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Only data rows are handled; header and footer rows have no lnkBtn. The link shows the name,
    ''' and its tooltip shows the id.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim lnk As LinkButton
                lnk = e.Item.FindControl("lnkBtn")
                If Not lnk Is Nothing Then
                    lnk.ToolTip = e.Item.DataItem("Key")
                    lnk.Text = e.Item.DataItem("Display")
                End If
        End Select
    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
        If e.CommandName = "Select" Then
            Dim lnk As LinkButton
            lnk = e.CommandSource
            ' The row's key is converted to Integer when passed as the id argument.
            registerReturnSelectionScript(lnk.Text, DataGrid1.DataKeys(e.Item.ItemIndex))

        End If
    End Sub

    Private Sub cmbAlpha_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAlpha.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub lnkDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDefault.Click
        ' The default link saves the current filter choices to the cookie rather than loading
        ' them.
        UserSettings(True)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
    End Sub


    Private Sub cmbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub chkAvail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAvail.CheckedChanged
        ' The controls are enabled or disabled before the grid is rebuilt with or without the
        ' availability filter.
        UpdateUI()
        GenGrid()
    End Sub

    Private Sub dtFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtFrom.TextChanged
        GenGrid()
    End Sub

    Private Sub dtTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtTo.TextChanged
        GenGrid()
    End Sub

    Private Sub UpdateUI()
        If chkAvail.Checked = True Then
            dtFrom.Enabled = True
            dtTo.Enabled = True
            lblFrom.Enabled = True
            lblTo.Enabled = True
            dtTimeFrom.Enabled = True
            dtTimeTo.Enabled = True

        Else
            dtFrom.Enabled = False
            dtTo.Enabled = False
            lblFrom.Enabled = False
            lblTo.Enabled = False
            dtTimeFrom.Enabled = False
            dtTimeTo.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' On Error Resume Next skips any failing step, for example a cookie value that is not in a
    ''' list, and carries on with the remaining settings. Settings are keyed by "FAMGMT" plus the
    ''' login id, so each login has its own cookie.
    ''' </summary>
    Private Sub UserSettings(Optional ByVal Save As Boolean = False)
        On Error Resume Next
        Dim myCookie As HttpCookie
        If Save = True Then
            myCookie = Request.Cookies("FAMGMT" & GetCurrentLoginID())
            If myCookie Is Nothing Then
                myCookie = New HttpCookie("FAMGMT" & GetCurrentLoginID())
            End If
            myCookie.Values("FType") = cmbType.SelectedValue
            myCookie.Values("Fchk") = IIf(chkAvail.Checked = True, "T", "F")
            myCookie.Values("FdtFrom") = Format(dtTimeFrom.xDateTime, "d MMM yyyy hh:mm tt")
            myCookie.Values("FdtTo") = Format(dtTimeTo.xDateTime, "d MMM yyyy hh:mm tt")
            myCookie.Values("FPckAlpha") = cmbAlpha.SelectedValue
            ' A fifty-year expiry keeps the saved settings effectively permanent.
            myCookie.Expires = System.DateTime.Now.AddYears(50)
            Response.Cookies.Add(myCookie)
        Else
            ' The time pickers default to now, so they still hold a value when no cookie exists.
            dtTimeFrom.xDateTime = Now
            dtTimeTo.xDateTime = Now
            myCookie = Request.Cookies("FAMGMT" & GetCurrentLoginID())
            If Not myCookie Is Nothing Then
                cmbType.SelectedValue = myCookie.Values("FType")
                Select Case myCookie.Values("Fchk")
                    Case "T"
                        chkAvail.Checked = True
                    Case Else
                        chkAvail.Checked = False
                End Select
                dtTimeFrom.xDateTime = myCookie.Values("FdtFrom")
                dtTimeTo.xDateTime = myCookie.Values("FdtTo")
                cmbAlpha.SelectedValue = myCookie.Values("FPckAlpha")
            End If
        End If
        myCookie = Nothing
    End Sub

    ''' <summary>
    ''' JavaScriptStringEncode with True wraps each value in quotes. The tid and hid query values
    ''' name the opener form fields that receive the display text and the id.
    ''' </summary>
    Private Sub registerReturnSelectionScript(ByVal sText As String, ByVal id As Integer)
        Dim sr As String = "<script>"
        sr &= "window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("tid"), True) & "].value = " & HttpUtility.JavaScriptStringEncode(sText, True) & ";"
        sr &= "window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("hid"), True) & "].value = '" & id & "';"
        ' With PostBack=y the opener also posts back, so it can react to the new values before
        ' this window closes.
        If Request.QueryString("PostBack") = "y" Then
            sr &= " window.opener.__doPostBack('','');"
        End If
        sr &= " self.close();"
        sr &= "</script>"
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", sr)
    End Sub

End Class
