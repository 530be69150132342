' On the first request, streams a download named as an Excel sheet whose body is the HTML
' rendering of the asset grid. Page_Load sets the response headers and calls LoadData, which
' builds and runs a filtered, sorted asset query and binds the result to dgBookings. Page_Load
' then renders that grid to a string, writes it with its byte length and ends the response.
' Filters come from the AST, FID, ASTTYPE and ASTSTAT query values, and the sort order comes from
' S and O.
Imports System.Text.RegularExpressions

Public Class AMLDownload
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Response.Clear()
            Response.Buffer = True
            Response.ContentEncoding = System.Text.Encoding.UTF8
            Response.Charset = ""
            ' The file name carries the current date in yyyyMMdd form.
            Response.AddHeader("Content-Disposition", "attachment; filename=AssetMasterList_" & Format(Now, "yyyyMMdd") & ".xls")
            Response.ContentType = "application/vnd.ms-excel"

            LoadData()

            Dim sw As New System.IO.StringWriter()
            Dim hw As New System.Web.UI.HtmlTextWriter(sw)
            dgBookings.RenderControl(hw)
            ' The length is counted in UTF-8 bytes rather than characters, so text outside ASCII
            ' still gives a matching Content-Length.
            Response.AddHeader("Content-Length", CStr(Response.ContentEncoding.GetByteCount(sw.ToString)))
            Response.Write(sw.ToString())
            ' Ending here stops the rest of the page from being rendered after the grid HTML.
            Response.End()

        End If
    End Sub

    Private Sub LoadData()
        Dim StrFilter As String = Nothing
        ' Every condition, including the first, is added with a leading " AND ". The LIKE filters
        ' wrap the value in % so that they match it anywhere in the field.
        If Len(Request.QueryString("AST")) > 0 Then StrFilter &= " AND Asset LIKE " & SQLQuotes("%" & Request.QueryString("AST") & "%", DBType.DBStringN)
        If Len(Request.QueryString("FID")) > 0 Then StrFilter &= " AND F.Facility LIKE " & SQLQuotes("%" & Request.QueryString("FID") & "%", DBType.DBStringN)
        If Len(Request.QueryString("ASTTYPE")) > 0 Then StrFilter &= " AND AssetType = " & SQLQuotes(Request.QueryString("ASTTYPE"), DBType.DBStringN)
        If Len(Request.QueryString("ASTSTAT")) > 0 Then StrFilter &= " AND AssetStatus = " & SQLQuotes(Request.QueryString("ASTSTAT"), DBType.DBStringN)
        ' Mid from position 6 drops the leading " AND " (five characters), so " AND AssetType = x"
        ' becomes "WHERE AssetType = x". With no filters StrFilter stays Nothing and no WHERE is
        ' added.
        If Len(StrFilter) > 5 Then StrFilter = "WHERE " & Mid(StrFilter, 6)

        Dim SortCol As String = Request.QueryString("S")
        ' The sort column is joined straight into ORDER BY, so only identifier-like text
        ' (optionally dotted) is accepted. Anything else falls back to Asset.
        If SortCol Is Nothing OrElse Not Regex.IsMatch(SortCol, "^[A-Za-z_][A-Za-z0-9_.]*$") Then SortCol = "Asset"
        Dim SortDir As String = Trim(Request.QueryString("O"))
        ' Only "DESC", in any case, gives a descending sort. Every other value sorts ascending.
        If StrComp(SortDir, "DESC", CompareMethod.Text) = 0 Then SortDir = " DESC" Else SortDir = ""

        ' The inner joins drop assets that have no matching status, type or login row. When a
        ' column other than Asset is chosen, Asset is added as a tiebreaker, so S=Facility and
        ' O=DESC give "ORDER BY Facility DESC, Asset".
        Dim StrSQL As String = "SELECT AssetID, Asset, Item, A.Details, " & _
            "A.FacilityID, Facility, LKT.Description AS AType, LKS.Description AS AStatus, " & _
            "SL.DispName, A.ModifiedDate, DateIn, UnitCost, SPR.DisplayName, A.Remarks " & _
            "FROM tblFAAssets A LEFT OUTER JOIN tblFAFacilities F ON A.FacilityID = F.FacilityID " & _
            "INNER JOIN tblFALookup LKS ON A.AssetStatus = LKS.LookupKey AND LKS.LookupCat = 'ASTSTAT' " & _
            "INNER JOIN tblFALookup LKT ON A.AssetType = LKT.LookupKey and LKT.LookupCat = 'ASTTYPE' " & _
            "INNER JOIN vwFASecLogins SL ON ISNULL(A.ModifiedBy,A.CreatedBy) = SL.LoginID " & _
            "LEFT OUTER JOIN vwCtcPRoles SPR ON A.SupplierRoleID = SPR.RoleID " & StrFilter & _
            " ORDER BY " & SortCol & SortDir & IIf(StrComp(SortCol, "Asset") <> 0, ", Asset", "")
        Dim oDT As New DataTable
        ' The grid is bound only when the call returns a positive count. Otherwise it is rendered
        ' without a data source.
        If ExecSQLDR(StrSQL, oDT, 240, False, "") > 0 Then
            dgBookings.DataSource = oDT
            dgBookings.DataBind()
        End If
    End Sub

End Class
