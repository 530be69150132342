' A popup page that lists assets of one type so the user can pick one and send it back to the
' window that opened it. On the first request, Page_Load restores the filters from a per-login
' cookie and then from the query string, and calls GenGrid. GenGrid builds the SQL, fills a
' two-column Display/Key table through AddRow, and binds it to DataGrid1. Each filter event runs
' GenGrid again, and the target chosen through Tgt is kept in ViewState across postbacks. Clicking
' a row's link button calls registerReturnSelectionScript, which writes the choice into the
' opener's fields and closes the popup.
Imports System.Web
Imports System.Web.UI.WebControls

Public Class AssetPicker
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

    ' Events
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'This forces the control  to use short date format (for input only) 
        Dim ddtfi As New System.Globalization.DateTimeFormatInfo()
        ' A space separator with pattern "d MM yyyy" means typed dates are day, month number and
        ' year separated by spaces.
        ddtfi.DateSeparator = " "
        ddtfi.ShortDatePattern = "d MM yyyy"

        dtFrom.xDateTimeFormatInfo = ddtfi
        dtTo.xDateTimeFormatInfo = ddtfi

        'Set pop window
        IGWebAppSecure.Main.PopUpWindowInit(Me)

        'Set Connection
        SqlConnection1.ConnectionString = ConnStr

        ' On postbacks the controls keep their own values, so settings and query-string values are
        ' applied only once.
        If Not Page.IsPostBack Then
            'Settings
            UserSettings(False)

            'Asset Type drop down
            cmbType.ConnectionString = ConnStr
            ' The list is filled before the query-string Type is selected, so that value can match
            ' an entry. It also overrides any type restored from the cookie.
            cmbType.Populate(False)

            If Len(Request.QueryString("Type")) > 0 Then cmbType.SelectedValue = Request.QueryString("Type")

            'Target (1 - asset, 2 - admin)
            If Len(Request.QueryString("Tgt")) > 0 Then
                ' Tgt is stored as the raw query-string text. GenGrid's Select Case compares it
                ' with 1 and 2, and any other value adds no recipient filter.
                ViewState("Tgt") = Request.QueryString("Tgt")
            Else
                ViewState("Tgt") = 1
            End If

            'Load date & time
            If Len(Request.QueryString("DTFR")) > 0 And Len(Request.QueryString("DTTO")) > 0 Then
                dtTimeFrom.xDateTime = Request.QueryString("DTFR")
                dtTimeTo.xDateTime = Request.QueryString("DTTO")
                chkAvail.Checked = True
            End If

            'Populate grid
            GenGrid()
        End If

        ' Runs on every request so the enabled state of the date controls always follows the
        ' checkbox.
        UpdateUI()
    End Sub

    ' Subs
    Private Sub GenGrid()
        Dim objSqlCommand As SqlClient.SqlCommand
        Dim objSqlDataReader As SqlClient.SqlDataReader
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim SQLString As String

        ' Create display columns
        sqlFAMgmtFunctions.AddColumn("Display", "", dt)
        ' Column order matters, because AddRow fills Item(0) as Display and Item(1) as Key.
        sqlFAMgmtFunctions.AddColumn("Key", "", dt)

        ' Run query
        SQLString = "SELECT tblFAAssets.AssetID, tblFAAssets.Asset " & _
                               "FROM tblFAAssets WHERE (tblFAAssets.AssetType=" & SQLQuotes(CStr(cmbType.SelectedValue), DBType.DBStringN) & ")" & _
                               IIf(Len(cmbAlpha.SelectedValue) = 1, " AND (tblFAAssets.Asset LIKE @Alpha + '%')", "")

        If chkAvail.Checked And Not (dtTimeFrom.xIsEmpty) And Not (dtTimeTo.xIsEmpty) Then
            ' Excludes assets with an approved booking that overlaps the window, meaning the
            ' booking starts before the window ends and ends after it starts. For a 10:00–12:00
            ' window, a booking from 11:00 to 13:00 is excluded, but one from 12:00 to 13:00 is
            ' kept because touching edges do not count.
            SQLString &= " AND (AssetID NOT IN (SELECT DISTINCT AssetID FROM tblFAAssetBooking WHERE (ApprovalStatus = 'A') " & _
                         "AND (DateFrom<'" & Format(dtTimeTo.xDateTime, "d MMM yyyy hh:mm tt") & "') " & _
                         "AND (DateTo>'" & Format(dtTimeFrom.xDateTime, "d MMM yyyy hh:mm tt") & "')))"
        End If

        Select Case ViewState("Tgt")
            Case 1
                SQLString &= " AND " & HttpContext.Current.Session("RecipientString")

            Case 2
                ' For admin targets, every "Target LIKE '%{" fragment in the session filter
                ' becomes "AdminTarget LIKE '%{", matched without regard to case.
                SQLString &= " AND " & Replace(CStr(HttpContext.Current.Session("RecipientString")), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text)
        End Select


        SQLString &= " ORDER BY tblFAAssets.Asset"

        objSqlCommand = New SqlClient.SqlCommand(SQLString, SqlConnection1)
        ' Uses the same single-character condition as the SQL text, so @Alpha exists exactly when
        ' the query refers to it.
        If Len(cmbAlpha.SelectedValue) = 1 Then objSqlCommand.Parameters.AddWithValue("@Alpha", cmbAlpha.SelectedValue)
        SqlConnection1.Open()
        ' Finally closes both the reader and the connection even if reading throws.
        Try
            objSqlDataReader = objSqlCommand.ExecuteReader()

            lblNoRecords.Visible = Not objSqlDataReader.HasRows

            While objSqlDataReader.Read()
                AddRow(objSqlDataReader("Asset"), objSqlDataReader("AssetID"), dt)
            End While
        Finally
            If Not objSqlDataReader Is Nothing Then objSqlDataReader.Close()
            SqlConnection1.Close()
        End Try

        ' Bind data
        ds.Tables.Add(dt)
        DataGrid1.DataSource = ds
        ' DataKeys then holds each row's AssetID, which ItemCommand reads by item index.
        DataGrid1.DataKeyField = "Key"
        DataGrid1.DataBind()
    End Sub

    Private Sub AddRow(ByVal Display As String, ByVal Key As String, ByRef dt As DataTable)
        Dim dr As DataRow

        dr = dt.NewRow
        dr.Item(0) = Display
        dr.Item(1) = Key

        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Fills the template link button of data rows only: the text shows the asset name and the
    ''' tooltip its ID. Header and footer rows are skipped.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim lnkBtn As LinkButton = CType(e.Item.FindControl("lnkBtn"), LinkButton)

                If Not lnkBtn Is Nothing Then
                    lnkBtn.ToolTip = e.Item.DataItem("Key")
                    lnkBtn.Text = e.Item.DataItem("Display")
                End If
        End Select
    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
        If e.CommandName = "Select" Then
            ' The key comes from DataKeys rather than the tooltip, and it is converted to an
            ' Integer for the script.
            Call registerReturnSelectionScript(CType(e.CommandSource, LinkButton).Text, DataGrid1.DataKeys(e.Item.ItemIndex))
        End If
    End Sub

    Private Sub cmbAlpha_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAlpha.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub lnkDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDefault.Click
        ' Saves the current filter state to the user's cookie.
        UserSettings(True)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes the popup without sending anything back to the opener.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub chkAvail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAvail.CheckedChanged
        ' The enabled state is updated before querying so the controls match the new checkbox
        ' value.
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
        ' Date
        If chkAvail.Checked Then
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
    ''' With Save True it writes the filters to a cookie; with False it restores them. On Error
    ''' Resume Next makes any failing step, such as a stored value missing from a list, be skipped
    ''' while the rest continue.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)

        On Error Resume Next

        Dim encodedCk As HttpCookie
        If Save = True Then
            ' The cookie name includes the login ID, so each login keeps separate settings. An
            ' existing cookie is reused so that its other keys are kept.
            encodedCk = Request.Cookies("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID())


            If (encodedCk Is Nothing) Then
                encodedCk = New HttpCookie("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID())
            End If

            encodedCk.Values("AType") = cmbType.SelectedValue
            encodedCk.Values("Achk") = IIf(chkAvail.Checked, "T", "F")
            encodedCk.Values("AdtFrom") = Format(dtTimeFrom.xDateTime, "d MMM yyyy hh:mm tt")
            encodedCk.Values("AdtTo") = Format(dtTimeTo.xDateTime, "d MMM yyyy hh:mm tt")
            encodedCk.Values("APckAlpha") = cmbAlpha.SelectedValue
            ' The cookie is kept for 50 years so the settings last across sessions.
            encodedCk.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(encodedCk)


        Else
            ' Both times default to now, and they stay that way when no cookie exists.
            dtTimeFrom.xDateTime = Now
            dtTimeTo.xDateTime = Now

            encodedCk = Request.Cookies("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID())
            If Not encodedCk Is Nothing Then
                cmbType.SelectedValue = encodedCk.Values("AType")

                Select Case encodedCk.Values("Achk")
                    ' Only the exact value "T" restores the checkbox as checked.
                    Case "T" : chkAvail.Checked = True
                    Case Else : chkAvail.Checked = False
                End Select

                dtTimeFrom.xDateTime = encodedCk.Values("AdtFrom")
                dtTimeTo.xDateTime = encodedCk.Values("AdtTo")
                cmbAlpha.SelectedValue = encodedCk.Values("APckAlpha")
            End If

        End If

        encodedCk = Nothing
    End Sub


    ''' <summary>
    ''' Builds a script that sets the opener field named by tid to the text and the field named by
    ''' hid to the ID. It optionally posts back the opener when PostBack=y, then closes the popup.
    ''' The field names and text are JavaScript-encoded, and the ID is an Integer, so it is inserted
    ''' directly.
    ''' </summary>
    Private Sub registerReturnSelectionScript(ByVal sText As String, ByVal id As Integer)
        'Construct a string that can be used to return the selected item to the original page.
        Dim str As String = "<script>"
        str = str & "window.opener.document.forms[0]['" & HttpUtility.JavaScriptStringEncode(Request.QueryString("tid")) & "'].value = '" & _
              HttpUtility.JavaScriptStringEncode(sText) & "';"

        str = str & "window.opener.document.forms[0]['" & HttpUtility.JavaScriptStringEncode(Request.QueryString("hid")) & "'].value = '" & _
          id & "';"


        If Request.QueryString("PostBack") = "y" Then
            str = str & " window.opener.__doPostBack('','');"
        End If

        str = str & " self.close();"
        str = str & "</script>"

        ' The fixed key "returnVal" means only one return script is registered per request.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", str)

    End Sub

End Class
