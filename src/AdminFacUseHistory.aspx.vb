' Shows a paged, sortable grid of facility-use records from vwFAFacUse, filtered by a date window,
' an optional facility or user, and a mode chosen in rbShow. Page_Load sets the date-picker format
' on every request. On the first request it also sets the starting sort and a one-month range,
' then takes the filter from the query string or from a per-login cookie. ShowData turns the
' current control values and the sort held in ViewState into query text for a DGPaging object. The
' sort, paging and generate handlers all call ShowData again, each with a different paging mode.
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.DataGrid
Imports System.Web.UI
Imports System.Web
Public Class AdminFacUseHistory
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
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

    ''' <summary>
    ''' Created new in each ShowData call and released at its end, so it carries nothing between
    ''' requests.
    ''' </summary>
    Dim DGPager As DGPaging

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Date Formatting
        Dim CreateDateInfo = New System.Globalization.DateTimeFormatInfo
        ' Both pickers share this one format object: day without a leading zero, two-digit month
        ' and four-digit year, separated by spaces.
        CreateDateInfo.DateSeparator = " "
        CreateDateInfo.ShortDatePattern = "d MM yyyy"
        dtFrom.xDateTimeFormatInfo = CType(CreateDateInfo, System.Globalization.DateTimeFormatInfo)
        dtTo.xDateTimeFormatInfo = CType(CreateDateInfo, System.Globalization.DateTimeFormatInfo)

        ' Hidden on each request; ShowData passes this label to DGPaging along with the grid.
        lblNoRecords.Visible = False

        'Put user code to initialize the page here
        SqlConnection1.ConnectionString = modData.ConnStr
        ' Starting state is set only on the first request. On postbacks the controls and ViewState
        ' keep their values, and the event handlers call ShowData.
        If Not IsPostBack Then
            ' Keeps the referring page in ViewState so btnBack_Click can return to it.
            sqlFAMgmtFunctions.SaveReferrer(ViewState)

            ' Initialize Current Sort
            ViewState("SF") = "CheckIn"
            ' Newest check-ins come first by default; DataGrid1_SortCommand changes these two keys
            ' and DataGrid1_ItemDataBound reads them.
            ViewState("SD") = "DESC"

            ' Initialize Range
            dtTo.xDate = Today
            ' Default range runs from one month ago up to today, unless the cookie below overrides
            ' it.
            dtFrom.xDate = DateAdd(DateInterval.Month, -1, Today)

            ' Switch processing
            If Len(Request.QueryString("FID")) > 0 Then
                ' Restores the saved mode and filter but not the dates, so the one-month default
                ' stays. ShowData tests the facility filter before the user filter, so checking
                ' chkFacility is enough to apply the query-string facility.
                UserSettings(False, False)

                chkFacility.Checked = True
                btnBack.Visible = True
                txtFacility.FacilityID = CInt(Request.QueryString("FID"))
                ShowData()
            ElseIf Len(Request.QueryString("UID")) > 0 Then
                ' Same as above, but chkFacility is cleared explicitly, because otherwise a saved
                ' facility filter would take precedence over the user.
                UserSettings(False, False)

                chkUser.Checked = True
                chkFacility.Checked = False
                btnBack.Visible = True
                txtUser.LoginID = CInt(Request.QueryString("UID"))
                ShowData()
            Else
                ' With no target in the query string, all saved criteria including dates are
                ' restored, and nothing is queried until Generate is clicked.
                UserSettings(False, True)

                btnBack.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' PagingFunc is passed straight to GenGrid. Page_Load and Generate use the default
    ''' RegenPaging, while sort and page-combo changes pass RegenGridOnly.
    ''' </summary>
    Private Sub ShowData(Optional ByVal PagingFunc As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        '------------------------------------------------------------------------------------------------------------------------------
        ' Data collection
        '------------------------------------------------------------------------------------------------------------------------------
        ' If Dates missing, don't show data
        If dtFrom.xIsEmpty Or dtTo.xIsEmpty Then Exit Sub
        ' An empty or reversed range returns before any query text is built.
        If dtFrom.xDate > dtTo.xDate Then Exit Sub

        DGPager = New DGPaging(DataGrid1, pnlPaging, lblNoRecords, SqlConnection1)
        DGPager.strFields = "FacilityUseID, FacilityBookingID, Facility, DispName, CheckIn, CheckOut, FacilityDue, Comments"
        DGPager.strFrom = "vwFAFacUse"
        DGPager.strKeyField = "FacilityUseID"
        ' Gives text such as "CheckIn DESC" from the two ViewState keys.
        DGPager.strOrderBy = ViewState("SF") & " " & ViewState("SD")

        ' Where Clause
        Dim tmpWhere As String = String.Empty

        ' The facility filter wins when both boxes are checked. An ID of zero or less adds no
        ' condition, so all facilities or users are shown.
        If chkFacility.Checked And (txtFacility.FacilityID > 0) Then
            tmpWhere &= " AND (FacilityID=" & txtFacility.FacilityID & ")"
        ElseIf chkUser.Checked And (txtUser.LoginID > 0) Then
            tmpWhere &= " AND (UserID=" & txtUser.LoginID & ")"
        End If

        Dim Display As String = rbShow.SelectedValue
        ' Mode "A" keeps a record if either its check-in or its check-out falls in the window. The
        ' upper bound is the day after dtTo, compared with "<", so a check-in at 18:00 on the dtTo
        ' day is included.
        If Display = "A" Then
            ' All Uses in Date Window - including Check-ins before start date
            tmpWhere &= " AND ((CheckIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "') OR (CheckOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "'))"
            tmpWhere &= " AND ((CheckIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "') OR (CheckOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "'))"
        ElseIf Display = "I" Then
            ' Check-Ins only
            tmpWhere &= " AND (CheckIn>='" & Format(dtFrom.xDate, "d MMM yyyy") & "')"
            tmpWhere &= " AND (CheckIn<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "')"
        ElseIf Display = "O" Then
            ' Check-Outs Only
            tmpWhere &= " AND (CheckOut>='" & Format(dtFrom.xDate, "d MMM yyyy") & "')"
            tmpWhere &= " AND (CheckOut<'" & Format(DateAdd(DateInterval.Day, 1, dtTo.xDate), "d MMM yyyy") & "')"
        End If

        ' Each condition begins with " AND", so starting at character 5 drops that first
        ' connector, turning " AND (x)" into " (x)". With no conditions the result is an empty
        ' string.
        DGPager.strWhere = Mid(tmpWhere, 5)

        DGPager.GenGrid(PagingFunc)
        DGPager = Nothing
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim lnk As LinkButton
        Dim sf As String = CStr(ViewState("SF"))

        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' Show Current Sort
                For i As Integer = 2 To e.Item.Cells.Count - 1
                    lnk = CType(e.Item.Cells(i).Controls(0), LinkButton)
                    If lnk.CommandArgument = sf Then
                        If ViewState("SD") = "DESC" Then
                            ' Removes the opposite arrow image before adding this one, so repeated
                            ' toggling never stacks arrows on the header.
                            lnk.Text = Replace(lnk.Text, sqlFAMgmtFunctions.imgAsc, "") & sqlFAMgmtFunctions.imgDesc
                        Else
                            lnk.Text = Replace(lnk.Text, sqlFAMgmtFunctions.imgDesc, "") & sqlFAMgmtFunctions.imgAsc
                        End If
                    End If
                Next

            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim tmpLIT As Literal = CType(e.Item.FindControl("litPopup"), Literal)
                ' Cells(1) supplies the key passed in the details popup URL; the window opens at
                ' 530 by 320.
                tmpLIT.Text = sqlFAMgmtFunctions.JSPopupWindowHTML("AdminFacUseDetails.aspx?FUID=" & e.Item.Cells(1).Text, "Popup", "Details", 530, 320, True, True)

                ' If Check In is late (Due date earlier than Check In date), color Grid
                If IsDate(e.Item.Cells(e.Item.Cells.Count - 2).Text) Then
                    Dim DueDate, CheckInDate As Date
                    DueDate = CType(e.Item.Cells(e.Item.Cells.Count - 2).Text, Date)
                    If IsDate(e.Item.Cells(e.Item.Cells.Count - 3).Text) Then
                        CheckInDate = CType(e.Item.Cells(e.Item.Cells.Count - 3).Text, Date)
                        ' If check-in is later than due, the row is DGLate. If there is no
                        ' check-in date, the row is DGOutLate when the current time is past due,
                        ' otherwise DGOut.
                        If CheckInDate > DueDate Then
                            e.Item.CssClass = "DGLate"
                        End If
                    Else
                        If Now > DueDate Then
                            e.Item.CssClass = "DGOutLate"
                        Else
                            e.Item.CssClass = "DGOut"
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A different column starts ascending, while the same column flips direction. For example,
    ''' from CheckIn DESC, clicking CheckIn gives ASC, and clicking Facility then gives Facility
    ''' ASC.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim NewSortFld As String = e.SortExpression
        If NewSortFld <> ViewState("SF") Then
            ViewState("SF") = NewSortFld
            ViewState("SD") = "ASC"
        ElseIf ViewState("SD") = "ASC" Then
            ViewState("SD") = "DESC"
        Else
            ViewState("SD") = "ASC"
        End If
        ' The query is rebuilt with the new order.
        ShowData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        ShowData()
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ShowData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Each navigation button reruns the full query from the current controls, passing only a
    ''' different paging mode.
    ''' </summary>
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

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        sqlFAMgmtFunctions.BackToReferrer(ViewState)
    End Sub

    ''' <summary>
    ''' Stores the current criteria, dates included, as this login's defaults for later visits.
    ''' </summary>
    Private Sub lnkDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDefault.Click
        UserSettings(True, True)
    End Sub

    Private Sub chkUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUser.CheckedChanged
        ' Keeps the two filters mutually exclusive. Unchecking one leaves both unchecked, and then
        ' ShowData adds neither condition.
        If chkUser.Checked = True Then
            chkFacility.Checked = False
        End If
    End Sub

    Private Sub chkFacility_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFacility.CheckedChanged
        If chkFacility.Checked = True Then
            chkUser.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Save writes the control values to a cookie, and otherwise reads them back. IncludeDates
    ''' decides whether the date range is written or restored.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean, ByVal IncludeDates As Boolean)
        ' A failing statement, such as a cookie value that cannot convert, is skipped and the rest
        ' still runs, so only part of the settings may be restored.
        On Error Resume Next
        Dim FP As HttpCookie
        If Save Then
            ' Save Current Criteria - change attributes as needed
            FP = Request.Cookies("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID)

            If FP Is Nothing Then
                FP = New HttpCookie("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID)
            End If

            FP.Values("FHShow") = rbShow.SelectedValue
            ' When dates are not included, any dates already stored in an existing cookie are left
            ' as they were.
            If IncludeDates Then
                FP.Values("FHFrom") = Format(dtFrom.xDate, "d MMM yyyy")
                FP.Values("FHTo") = Format(dtTo.xDate, "d MMM yyyy")
            End If

            If chkFacility.Checked Then
                FP.Values("FHChk") = "F"
            ElseIf chkUser.Checked Then
                FP.Values("FHChk") = "U"
            Else
                FP.Values("FHChk") = "N"
            End If

            FP.Values("FHFacility") = CStr(txtFacility.FacilityID)
            FP.Values("FHUser") = CStr(txtUser.LoginID)

            ' A fifty-year expiry keeps the cookie effectively permanent in the browser.
            FP.Expires = System.DateTime.Now.AddYears(50)
            Response.Cookies.Add(FP)
        Else
            ' Load Previous Criteria - change attributes as needed
            FP = Request.Cookies("FAMGMT" & IGWebAppSecure.Main.GetCurrentLoginID)

            If Not FP Is Nothing Then
                rbShow.SelectedValue = FP.Values("FHShow")

                If IncludeDates Then
                    dtFrom.xDate = CDate(FP.Values("FHFrom"))
                    dtTo.xDate = CDate(FP.Values("FHTo"))
                End If

                ' Maps the stored letter back to the checkboxes; any value other than "F" or "U"
                ' clears both.
                Select Case FP.Values("FHChk")
                    Case "F"
                        chkFacility.Checked = True
                        chkUser.Checked = False
                    Case "U"
                        chkFacility.Checked = False
                        chkUser.Checked = True
                    Case Else
                        chkFacility.Checked = False
                        chkUser.Checked = False
                End Select

                ' These IDs are restored even when neither box is checked, so checking a box later
                ' filters on the saved selection.
                txtFacility.FacilityID = CInt(FP.Values("FHFacility"))
                txtUser.LoginID = CInt(FP.Values("FHUser"))
            End If
        End If
        FP = Nothing
    End Sub
End Class
