''' <summary>
''' Shows one page of SQL Server rows at a time in a DataGrid, using a TOP / NOT IN query built from
''' public query fragments instead of loading every row. The constructor takes the grid, a panel
''' holding the navigation controls, a label and a connection. Callers then set the strFields,
''' strFrom, strKeyField, strWhere and strOrderBy fragments and call GenGrid. GenGrid with
''' RegenPaging first counts rows in BindPaging, which fills the page-number list and the total-page
''' label. Every other mode reads that list and label, so a RegenPaging call must come first, and
''' PageLinkUpdate enables the four navigation links from the same shared state.
''' </summary>
Friend Class DGPaging

    Dim DG As System.Web.UI.WebControls.DataGrid
    Dim PC As System.Web.UI.WebControls.Panel
    Dim SqlConnection1 As System.Data.SqlClient.SqlConnection
    Dim lblNR As System.Web.UI.WebControls.Label
    Dim cmbPage As System.Web.UI.WebControls.DropDownList
    Dim FirstPage As System.Web.UI.WebControls.LinkButton
    Dim NextPage As System.Web.UI.WebControls.LinkButton
    Dim PreviousPage As System.Web.UI.WebControls.LinkButton
    Dim LastPage As System.Web.UI.WebControls.LinkButton
    Dim lblTotalPages As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Fragments are joined into the SQL text as given. strKeyField must hold a distinct value per
    ''' row, because each page is chosen by excluding keys already shown.
    ''' </summary>
    Public strFields As String
    Public strFrom As String
    Public strKeyField As String
    Public strWhere As String
    Public strOrderBy As String
    ''' <summary>
    ''' Optional custom count query. When it is empty, BindPaging builds one from strKeyField,
    ''' strFrom and strWhere and stores it here, so later changes to strWhere do not change the
    ''' count until this field is cleared.
    ''' </summary>
    Public strPagingCnt As String

    ''' <summary>
    ''' RegenGridOnly has no case in GenGrid, so it rebinds the grid at the currently selected page.
    ''' </summary>
    Enum Paging
        RegenPaging = 0
        RegenGridOnly = 1
        GotoFirstPage = 2
        GotoPrevPage = 3
        GotoNextPage = 4
        GotoLastPage = 5
    End Enum

    Public Sub New( _
        ByVal DataGrid1 As System.Web.UI.WebControls.DataGrid, _
        ByVal PanelControls As System.Web.UI.WebControls.Panel, _
        ByVal lblNoRecords As System.Web.UI.WebControls.Label, _
        ByVal cnn As System.Data.SqlClient.SqlConnection _
      )
        DG = DataGrid1
        PC = PanelControls
        lblNR = lblNoRecords
        SqlConnection1 = cnn

        ' The panel must contain child controls with exactly these IDs; a missing one leaves its
        ' field Nothing.
        cmbPage = CType(PC.FindControl("cmbPage"), System.Web.UI.WebControls.DropDownList)
        FirstPage = CType(PC.FindControl("FirstPage"), System.Web.UI.WebControls.LinkButton)
        NextPage = CType(PC.FindControl("NextPage"), System.Web.UI.WebControls.LinkButton)
        PreviousPage = CType(PC.FindControl("PreviousPage"), System.Web.UI.WebControls.LinkButton)
        LastPage = CType(PC.FindControl("LastPage"), System.Web.UI.WebControls.LinkButton)
        lblTotalPages = CType(PC.FindControl("lblTotalPages"), System.Web.UI.WebControls.Label)
    End Sub

    Public Sub GenGrid(Optional ByVal PagingFunc As Paging = Paging.RegenPaging)

        Select Case PagingFunc
            Case Paging.RegenPaging
                BindPaging()
            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = "1"
            Case Paging.GotoPrevPage
                ' Previous and Next move one step from the selected page. PageLinkUpdate disables
                ' these links at the first and last page, which keeps the value within the listed
                ' pages.
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) - 1
            Case Paging.GotoNextPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) + 1
            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        ' An empty page list, as after a zero-row count, leaves the grid unbound.
        If Len(cmbPage.SelectedValue) > 0 And IsNumeric(cmbPage.SelectedValue) Then

            PageLinkUpdate()

            Dim strSQL2 As String
            Dim strSQL3 As String

            ' For page n, the inner query skips the first (n-1)*PageSize keys in sort order and
            ' the outer query takes the next PageSize. For example, PageSize 10 and page 3 skip 20
            ' keys and show rows 21 to 30. Both subqueries reuse strWhere and strOrderBy so their
            ' ordering matches the outer query.
            If (NZInt(cmbPage.SelectedValue, 0) * DG.PageSize > 0) Then
                strSQL3 = " WHERE " & IIf(Len(strWhere) > 0, strWhere & " AND ", "") & strKeyField & " IN (SELECT TOP " & DG.PageSize & " " & strKeyField & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere & " AND ", " WHERE ") & strKeyField & " NOT IN (SELECT TOP " & ((NZInt(cmbPage.SelectedValue, 0) - 1) * DG.PageSize) & " " & strKeyField & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "") & ")" & IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "") & ")"
            Else
                ' When the product is not positive, the first PageSize rows matching strWhere are
                ' returned with nothing skipped.
                strSQL3 = IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
            End If

            strSQL2 = "SELECT TOP " & DG.PageSize & " " & strFields & " FROM " & strFrom & strSQL3 & IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "")

            Dim mydData As System.Data.DataSet
            Dim mydCmd As System.Data.SqlClient.SqlCommand
            Dim mydDataAdapter As System.Data.SqlClient.SqlDataAdapter

            mydData = New System.Data.DataSet
            mydCmd = New System.Data.SqlClient.SqlCommand(strSQL2, SqlConnection1)
            mydDataAdapter = New System.Data.SqlClient.SqlDataAdapter(mydCmd)

            mydData.Tables.Add(New System.Data.DataTable("tblData"))
            mydDataAdapter.Fill(mydData.Tables(0))

            DG.DataSource = mydData
            DG.DataBind()

        End If

    End Sub
    Private Sub BindPaging()
        Dim mydCmd As System.Data.SqlClient.SqlCommand
        '*********** Bind Page Number Combobox ************
        ' Bind All PAGE NUMBERS based on Total Records Count
        ' and Bind Page Jumpers too

        On Error GoTo ErrHand

        If Len(strPagingCnt) = 0 Then strPagingCnt = "SELECT Count(" & strKeyField & ") FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
        mydCmd = New System.Data.SqlClient.SqlCommand(strPagingCnt, SqlConnection1)

        Dim cntRecords As Integer
        Dim cntPages As Integer
        Dim cntCntr As Integer

        SqlConnection1.Open()
        cntRecords = mydCmd.ExecuteScalar
        SqlConnection1.Close()

        ' Ceiling division: 25 rows with PageSize 10 gives 24 \ 10 + 1 = 3 pages. Zero rows gives
        ' 1, but the list stays empty and the panel is hidden.
        cntPages = (cntRecords - 1) \ DG.PageSize + 1
        lblTotalPages.Text = cntPages
        cmbPage.Items.Clear()

        If cntRecords > 0 Then
            For cntCntr = 1 To cntPages
                cmbPage.Items.Add(New System.Web.UI.WebControls.ListItem(CStr(cntCntr), CStr(cntCntr)))
            Next
            PC.Visible = True
        Else
            PC.Visible = False
        End If

' Reached both on error and by normal fall-through, so the connection is closed on every path.
' After an error, the list and label may keep their earlier values.
ErrHand:
        If SqlConnection1 IsNot Nothing Then SqlConnection1.Close()
        mydCmd = Nothing

    End Sub

    Private Sub PageLinkUpdate()
        'PageLinkUpdate Sub is used to Enable or Disable 
        'Page Number clicking (First,Last,Next,Previous)
        'depending on the current page selected, although
        'shouldn't be necessary to disable them, less databinding
        'if disabled.

        'if First or Only Page Selected then only allow 'Next' link click
        If CInt(cmbPage.SelectedValue) = 1 Then
            FirstPage.Enabled = False
            PreviousPage.Enabled = False
            ' On page 1, Next and Last are enabled only when more than one page exists.
            NextPage.Enabled = (CInt(lblTotalPages.Text) > 1)
            LastPage.Enabled = NextPage.Enabled
        Else
            FirstPage.Enabled = True
            PreviousPage.Enabled = True
            ' Compares against the total-page label set by BindPaging, so that label must already
            ' hold a number.
            NextPage.Enabled = (CInt(cmbPage.SelectedValue) <> CInt(lblTotalPages.Text))
            LastPage.Enabled = NextPage.Enabled
        End If
    End Sub

End Class
