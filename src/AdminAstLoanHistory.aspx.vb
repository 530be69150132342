' Shows a paged, sortable history of asset loans read from vwFAAstUse, filtered by one asset or
' one user and by a date range applied to loan dates, return dates, or either. Page_Load restores
' filter settings from a per-login cookie and may preselect an asset or user from the query
' string, then ShowData turns the current filter into a WHERE string for a DGPaging object that
' fills DataGrid1. The sort field and direction live in ViewState ("SF" and "SD") and are shared
' by ShowData, the header decoration in ItemDataBound and SortCommand. Paging buttons and the page
' list call ShowData again with different paging modes.
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure
Imports System.Web
Imports System.Web.UI.WebControls

Public Class AdminAstLoanHistory
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
    End Sub

    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtUser As IGWebAppSecure.PersonPickerTextBox
    Protected WithEvents dtFrom As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents dtTo As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents rbShow As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents txtAsset As AssetPickerTextBox
    Protected WithEvents lnkDefault As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnGenerate As System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As System.Web.UI.WebControls.Button
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents lblNoRecords As System.Web.UI.WebControls.Label
    Protected WithEvents chkUser As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAsset As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LastPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PreviousPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents FirstPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlPaging As System.Web.UI.WebControls.Panel
    Protected WithEvents cmbPage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalPages As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Created fresh in each ShowData call and released at its end, so no pager state is kept
    ''' between requests.
    ''' </summary>
    Private DGPager As DGPaging

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The date format is set on every request, before any restore or query, so the date boxes
        ' parse and show dates as day, month and year separated by spaces.
        Dim dfi As New System.Globalization.DateTimeFormatInfo

        dfi.DateSeparator = " "
        dfi.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = dfi
        dtTo.xDateTimeFormatInfo = dfi

        lblNoRecords.Visible = False

        SqlConnection1.ConnectionString = ConnStr

        ' First load only: the default sort is DateOut descending and the default range is one
        ' month back to today, though the cookie restore below may replace these dates.
        If Not IsPostBack Then
            SaveReferrer(ViewState)
            ViewState("SF") = "DateOut"
            ViewState("SD") = "DESC"

            dtTo.xDate = Today
            dtFrom.xDate = DateAdd(DateInterval.Month, -1, Today)

            If Len(Request.QueryString("AID")) > 0 Then
                ' Cookie settings are restored without dates, and the asset checkbox is then
                ' forced on. chkUser is not cleared here, but ShowData tests the asset filter
                ' first, so the asset wins whenever its ID is above zero.
                UserSettings(False)
                chkAsset.Checked = True
                btnBack.Visible = True
                txtAsset.AssetID = Request.QueryString("AID")
                ShowData()
            ElseIf Len(Request.QueryString("UID")) > 0 Then
                UserSettings(False)
                chkUser.Checked = True
                ' Cleared explicitly because the cookie restore above may have checked it, and an
                ' asset filter would take priority over the user.
                chkAsset.Checked = False
                btnBack.Visible = True
                txtUser.LoginID = Request.QueryString("UID")
                ShowData()
            Else
                ' With no ID in the query string the saved dates are restored too, but no data is
                ' loaded until Generate is clicked.
                UserSettings(False, True)
                btnBack.Visible = False
            End If
        End If
    End Sub

    Private Sub ShowData(Optional PagingFunc As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        ' With an empty or reversed range the method returns without building a pager, so the grid
        ' keeps whatever it showed before.
        If dtFrom.xIsEmpty Or dtTo.xIsEmpty Then Exit Sub
        If dtFrom.xDate > dtTo.xDate Then Exit Sub

        DGPager = New DGPaging(DataGrid1, pnlPaging, lblNoRecords, SqlConnection1)

        'Set extra information
        DGPager.strFields = "AssetUseID, AssetBookingID, Asset, DispName, DateOut, DateIn, AssetDue, Comments"
        DGPager.strFrom = "vwFAAstUse"
        DGPager.strKeyField = "AssetUseID"
        ' Example: a column clicked once gives the order "Comments ASC".
        DGPager.strOrderBy = ViewState("SF") & " " & ViewState("SD")

        Dim strWhere As String = String.Empty

        ' Only one of asset or user filters, with asset first, and an ID of zero or less adds no
        ' filter.
        If chkAsset.Checked And txtAsset.AssetID > 0 Then
            strWhere = " AND (AssetID=" & txtAsset.AssetID & ")"
        ElseIf chkUser.Checked And txtUser.LoginID > 0 Then
            strWhere = " AND (UserID=" & txtUser.LoginID & ")"
        End If

        Select Case rbShow.SelectedValue
            Case "A"
                ' "A" keeps rows where either date is on or after From, and either date is before
                ' the day after To. A loan out before From but returned inside the range is
                ' therefore kept.
                strWhere &= " AND ((DateOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "')" & _
                        " OR (DateIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "'))"
                ' Adding one day and using "<" makes the To date inclusive for values that carry a
                ' time of day.
                strWhere &= " AND ((DateOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "')" & _
                        " OR (DateIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "'))"

            Case "L"
                strWhere &= " AND (DateOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "')"
                strWhere &= " AND (DateOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "')"

            Case "R"
                strWhere &= " AND (DateIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "')"
                strWhere &= " AND (DateIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "')"
        End Select

        ' Every clause starts with " AND ", and Mid from position 5 drops the leading " AND" so
        ' the string can stand alone as a WHERE body. With no filters it stays empty.
        DGPager.strWhere = Mid(strWhere, 5)

        ' PagingFunc picks the paging mode: RegenPaging by default, RegenGridOnly after sorting or
        ' picking a page, or one of the first, previous, next or last moves.
        DGPager.GenGrid(PagingFunc)
        DGPager = Nothing
    End Sub

    Private Sub DataGrid1_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) _
        Handles DataGrid1.ItemDataBound
        Dim strSort As String = ViewState("SF")
        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' Starts at index 2, so the first two columns never get a sort marker. Every later
                ' header cell is cast as a LinkButton in its first control. Both markers are
                ' removed before one is appended, so repeated binds do not stack them.
                For intLoop As Int32 = 2 To e.Item.Cells.Count - 1
                    Dim lnkSort As LinkButton = CType(e.Item.Cells(intLoop).Controls(0), LinkButton)
                    If lnkSort.CommandArgument = strSort Then
                        If ViewState("SD") = "DESC" Then
                            lnkSort.Text = Replace(lnkSort.Text, imgAsc, "") & imgDesc
                        Else
                            lnkSort.Text = Replace(lnkSort.Text, imgDesc, "") & imgAsc
                        End If
                    End If
                Next
                Exit Sub

            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim litPopup As Literal = CType(e.Item.FindControl("litPopup"), Literal)
                ' The second cell holds the use ID passed to the details popup.
                litPopup.Text = JSPopupWindowHTML("AdminAstUseDetails.aspx?AUID=" & e.Item.Cells(1).Text, "Popup", "Details", 530, 320, True, True)

                ' The second-to-last cell is read as dd and the third-to-last as di. A row whose
                ' dd does not parse as a date keeps its default style.
                If IsDate(e.Item.Cells(e.Item.Cells.Count - 2).Text) Then
                    Dim dd As Date = e.Item.Cells(e.Item.Cells.Count - 2).Text

                    If IsDate(e.Item.Cells(e.Item.Cells.Count - 3).Text) Then
                        Dim di As Date = e.Item.Cells(e.Item.Cells.Count - 3).Text

                        ' A row with di later than dd is marked DGLate. With no di, the row is
                        ' DGOutLate once the current time passes dd and DGOut before that.
                        If di > dd Then
                            e.Item.CssClass = "DGLate"
                        End If
                    Else
                        If Now() > dd Then
                            e.Item.CssClass = "DGOutLate"
                        Else
                            e.Item.CssClass = "DGOut"
                        End If
                    End If
                End If

        End Select
    End Sub

    Private Sub DataGrid1_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
        Handles DataGrid1.SortCommand
        Dim strData As String = e.SortExpression
        ' A new column always starts ascending, and clicking the same column again toggles the
        ' direction.
        If strData <> ViewState("SF") Then
            ViewState("SF") = strData
            ViewState("SD") = "ASC"
        Else
            If ViewState("SD") = "ASC" Then
                ViewState("SD") = "DESC"
            Else
                ViewState("SD") = "ASC"
            End If
        End If

        ' Only the grid is regenerated, so the sorted grid is built with RegenGridOnly rather than
        ' RegenPaging.
        ShowData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(sender As System.Object, e As System.EventArgs) Handles btnGenerate.Click
        ShowData()
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ShowData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ShowData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviousPage.Click
        ShowData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        ShowData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        ShowData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub btnBack_Click(sender As System.Object, e As System.EventArgs) Handles btnBack.Click
        BackToReferrer(ViewState)
    End Sub

    Private Sub lnkDefault_Click(sender As System.Object, e As System.EventArgs) Handles lnkDefault.Click
        ' Saves the current filter including dates. Page_Load restores these values on later
        ' visits.
        UserSettings(True, True)
    End Sub

    Private Sub chkUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkUser.CheckedChanged
        ' Checking one box on postback unchecks the other, so at most one filter is checked when
        ' the pair is saved or used.
        If chkUser.Checked Then chkAsset.Checked = False
    End Sub

    Private Sub chkAsset_CheckedChanged(sender As Object, e As EventArgs) Handles chkAsset.CheckedChanged
        If chkAsset.Checked Then chkUser.Checked = False
    End Sub

    ''' <summary>
    ''' Save writes the current controls into a cookie named from "FAMGMT" and the login ID.
    ''' Otherwise the values are read back from that cookie, which does nothing when the cookie is
    ''' absent. IncludeDates controls whether From and To are saved or restored.
    ''' </summary>
    Private Sub UserSettings(Save As Boolean, Optional IncludeDates As Boolean = False)
        Dim cook As HttpCookie
        ' Any failing statement, such as a missing or unparsable cookie value, is skipped and the
        ' next statement runs, so a partial restore can leave some controls at their earlier
        ' values.
        On Error Resume Next
        If Save Then
            cook = Request.Cookies("FAMGMT" & GetCurrentLoginID)
            If cook Is Nothing Then
                cook = New HttpCookie("FAMGMT" & GetCurrentLoginID)
            End If
            cook.Values("AHShow") = rbShow.SelectedValue
            If IncludeDates Then
                cook.Values("AHFrom") = Format(dtFrom.xDate, "d MMM yyyy")
                cook.Values("AHTo") = Format(dtTo.xDate, "d MMM yyyy")
            End If
            If chkAsset.Checked Then
                cook.Values("AHChk") = "A"
            ElseIf chkUser.Checked Then
                cook.Values("AHChk") = "U"
            Else
                cook.Values("AHChk") = "N"
            End If
            cook.Values("AHAsset") = txtAsset.AssetID
            cook.Values("AHUser") = txtUser.LoginID
            ' Expires 50 years ahead, so the settings persist across browser sessions.
            cook.Expires = Date.Now.AddYears(50)
            Response.Cookies.Add(cook)
        Else
            cook = Request.Cookies("FAMGMT" & GetCurrentLoginID)
            If Not (cook Is Nothing) Then
                rbShow.SelectedValue = cook.Values("AHShow")
                If IncludeDates Then
                    dtFrom.xDate = cook.Values("AHFrom")
                    dtTo.xDate = cook.Values("AHTo")
                End If
                ' "A" and "U" check exactly one box, and any other or missing value unchecks both.
                Select Case cook.Values("AHChk")
                    Case "A"
                        chkAsset.Checked = True
                        chkUser.Checked = False
                    Case "U"
                        chkAsset.Checked = False
                        chkUser.Checked = True
                    Case Else
                        chkAsset.Checked = False
                        chkUser.Checked = False
                End Select
                txtAsset.AssetID = cook.Values("AHAsset")
                txtUser.LoginID = cook.Values("AHUser")
            End If
        End If
        cook = Nothing
    End Sub

End Class
