' Builds a menu landing page with four link groups: facility admin, facility user, asset admin and
' asset user. Each group appears only when the current user passes at least one page-access check.
' On the first request, Page_Load sets the connection string on SqlConnection1 and then runs the
' four Gen routines in a fixed order. Each routine fills its numbered literal slots from left to
' right with links to the pages the user may open. It then hides its panel when nothing was
' granted, or otherwise fills the panel's label with a booking-status summary from a grouped COUNT
' query. All four summary queries share SqlConnection1 and open and close it themselves, so they
' run one after another.
Imports System.Data.SqlClient
Imports System.Web
Imports Telerik.Web.UI
Public Class Main
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Init runs before Load, so SqlConnection1 already exists when Page_Load assigns its
    ''' connection string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Menu building and the summary queries run only on the first request, never on a
        ' postback.
        If Not IsPostBack Then

            ' This must come before the Gen calls, because each summary function opens
            ' SqlConnection1 and needs the string already set.
            SqlConnection1.ConnectionString = ConnStr

            'FACILITIES
            'admin
            GenAdminFac()
            'user
            GenUserFac()

            'ASSETS
            'admin
            GenAdminAst()
            'user
            GenUserAst()

        End If 'ifnotpostback
    End Sub

    'FACILITIES
    'admin
    Private Sub GenAdminFac()
        ' The counter starts at 0, and each granted page increments it. The new value picks the
        ' literal slot, so granted links fill the lowest slots with no gaps. For example, if a
        ' user lacks AdminFacilityMain but may open the booking and tracking pages, booking takes
        ' 1 and goes to litFM1, tracking takes 2 and goes to litFM2, and litFM3 and litFM4 stay
        ' untouched.
        Dim AdminFacAccess As Integer

        ' As the first check, the counter can only be 1 here, so a single Case is enough.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Facility/AdminFacilityMain.aspx", True) Then
            AdminFacAccess += 1
            Select Case AdminFacAccess
                Case 1
                    litFM1.Text = GenHTML("AF1", "Facility/AdminFacilityMain.aspx", "Setup / Manage Facilities", "Create and modify your facility listings here!", "images/facility.gif")
            End Select
        End If
        ' The Case list grows with each check's position, since the counter can never exceed the
        ' number of checks made so far.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Facility/AdminFacBookMain3.aspx", True) Then
            AdminFacAccess += 1
            Select Case AdminFacAccess
                Case 1
                    litFM1.Text = GenHTML("AF2", "Facility/AdminFacBookMain3.aspx", "Manage Facility Bookings", "Administer user facility bookings here!", "images/facbook.gif")
                Case 2
                    litFM2.Text = GenHTML("AF2", "Facility/AdminFacBookMain3.aspx", "Manage Facility Bookings", "Administer user facility bookings here!", "images/facbook.gif")
            End Select
        End If
        ' The same FATracking access check also feeds the asset admin group, with different link
        ' text and IDs.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/FATracking.aspx", True) Then
            AdminFacAccess += 1
            Select Case AdminFacAccess
                Case 1
                    litFM1.Text = GenHTML("AF3", "FATracking.aspx", "Manage Facility Usage", "Manage the check-in and check-out of facilities here!", "images/tracking.gif")
                Case 2
                    litFM2.Text = GenHTML("AF3", "FATracking.aspx", "Manage Facility Usage", "Manage the check-in and check-out of facilities here!", "images/tracking.gif")
                Case 3
                    litFM3.Text = GenHTML("AF3", "FATracking.aspx", "Manage Facility Usage", "Manage the check-in and check-out of facilities here!", "images/tracking.gif")
            End Select
        End If
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Facility/AdminFacUseHistory.aspx", True) Then
            AdminFacAccess += 1
            Select Case AdminFacAccess
                Case 1
                    litFM1.Text = GenHTML("AF4", "Facility/AdminFacUseHistory.aspx", "View Facility Usage History", "View facility usage history here!", "images/facusage.gif")
                Case 2
                    litFM2.Text = GenHTML("AF4", "Facility/AdminFacUseHistory.aspx", "View Facility Usage History", "View facility usage history here!", "images/facusage.gif")
                Case 3
                    litFM3.Text = GenHTML("AF4", "Facility/AdminFacUseHistory.aspx", "View Facility Usage History", "View facility usage history here!", "images/facusage.gif")
                Case 4
                    litFM4.Text = GenHTML("AF4", "Facility/AdminFacUseHistory.aspx", "View Facility Usage History", "View facility usage history here!", "images/facusage.gif")
            End Select
        End If

        'If no access then remove panel, else show panel
        If AdminFacAccess = 0 Then
            ' With no granted admin page, the panel is hidden and the summary query is skipped
            ' entirely.
            pnlAdminFac.Visible = False
        Else
            pnlAdminFac.Visible = True
            ' The summary is only queried for users who got at least one admin facility link.
            lblAdminFac.Text = GenAdminFacStr()
        End If
    End Sub
    ''' <summary>
    ''' Counts facility bookings whose DateTo is later than the database server's current time,
    ''' grouped by ApprovalStatus, and limited by the condition held in session RecipientString.
    ''' Rows P=3 and A=1 yield "You currently have 3 pending, 1 approved facility booking
    ''' applications in progress". When no row matches a known status, the result is "".
    ''' </summary>
    Private Function GenAdminFacStr() As String
        Dim cmdFacBookStats As SqlCommand
        Dim drFacBookStats As SqlDataReader
        Dim sSQL As String
        Dim sResult As String = ""
        Dim sResultA As String

        'FACILITAIES
        'get the count of facility bookings that are current and have not expired
        sSQL = "SELECT COUNT(FacilityBookingID) AS StatusCount, ApprovalStatus " _
                & "FROM (SELECT tblFAFacilityBooking.FacilityBookingID, tblFAFacilityBooking.ApprovalStatus " _
                & "FROM tblFAFacilities INNER JOIN tblFAFacilityBooking ON tblFAFacilities.FacilityID = tblFAFacilityBooking.FacilityID " _
                & "WHERE (tblFAFacilityBooking.DateTo > GETDATE()) AND " _
                & Replace(CStr(HttpContext.Current.Session("RecipientString")), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text) _
                & ") ResultA GROUP BY ApprovalStatus ORDER BY ApprovalStatus DESC"
        sResultA = String.Empty
        ' The WHERE tail is Session("RecipientString") spliced directly after AND, so that session
        ' value must already hold a SQL condition. Replace, starting at position 1 with count -1
        ' and CompareMethod.Text, rewrites every case-insensitive "Target LIKE '%{" into
        ' "AdminTarget LIKE '%{", pointing the same filter at the admin column.
        cmdFacBookStats = New SqlCommand(sSQL, SqlConnection1)
        ' Finally closes the reader and the shared connection even if Open or the query throws.
        ' Without it, the next Gen routine would call Open on a connection that is still open,
        ' which raises an exception.
        Try
        SqlConnection1.Open()
        drFacBookStats = cmdFacBookStats.ExecuteReader
        While drFacBookStats.Read
            ' ORDER BY ApprovalStatus DESC returns rows in the order P, D, C, A, so the text reads
            ' pending, denied, cancelled, approved. A status other than these four is counted by
            ' SQL but never written out here.
            Select Case drFacBookStats.Item("ApprovalStatus")
                Case "P"
                    ' A ", " separator is added only when text already exists, so the first item
                    ' has none. Rows P=3 then A=2 give "3 pending" and then "3 pending, 2
                    ' approved".
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " pending"
                Case "C"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " cancelled"
                Case "D"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " denied"
                Case "A"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " approved"
            End Select
        End While
        Finally
            ' The reader is still Nothing if Open or ExecuteReader threw before it was assigned,
            ' hence the check.
            If drFacBookStats IsNot Nothing Then drFacBookStats.Close()
            SqlConnection1.Close()
        End Try
        drFacBookStats = Nothing
        cmdFacBookStats = Nothing

        'construct string
        If Len(sResultA) > 0 Then
            ' When sResultA stays empty, sResult remains "" and the label shows nothing.
            sResult = "You currently have " & sResultA & " facility booking applications in progress"
        End If

        Return sResult
    End Function
    'user
    Private Sub GenUserFac()
        ' Same slot-packing counter as the admin facility group, over two checks and the litFU1
        ' and litFU2 slots.
        Dim UserFacAccess As Integer

        ' As the first check, only Case 1 is reachable.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Facility/UserFacBookMain.aspx", True) Then
            UserFacAccess += 1
            Select Case UserFacAccess
                Case 1
                    litFU1.Text = GenHTML("UF1", "Facility/UserFacBookMain.aspx", "My Facility Bookings", "View your facility booking and approval status here!", "images/facbookuser.gif")
            End Select
        End If
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Facility/UserFacilityHistory.aspx", True) Then
            UserFacAccess += 1
            Select Case UserFacAccess
                Case 1
                    litFU1.Text = GenHTML("UF2", "Facility/UserFacilityHistory.aspx", "My Facility Usage History", "View your facility usage history here!", "images/facusageuser.gif")
                Case 2
                    litFU2.Text = GenHTML("UF2", "Facility/UserFacilityHistory.aspx", "My Facility Usage History", "View your facility usage history here!", "images/facusageuser.gif")
            End Select
        End If

        'if no access then remove panel
        If UserFacAccess = 0 Then
            pnlUserFac.Visible = False
        Else
            pnlUserFac.Visible = True
            ' The per-user summary runs only when the user panel is shown.
            lblUserFac.Text = GenUserFacStr()
        End If
    End Sub
    ''' <summary>
    ''' Same grouped status count as the admin version, but restricted to bookings the current login
    ''' requested rather than the session recipient filter. The closing wording also omits "in
    ''' progress".
    ''' </summary>
    Private Function GenUserFacStr() As String
        Dim cmdFacBookStats As SqlCommand
        Dim drFacBookStats As SqlDataReader
        Dim sSQL As String
        Dim sResult As String = ""
        Dim sResultA As String

        sSQL = "SELECT COUNT(FacilityBookingID) AS StatusCount, ApprovalStatus " _
                & "FROM (SELECT tblFAFacilityBooking.FacilityBookingID, tblFAFacilityBooking.ApprovalStatus " _
                & "FROM tblFAFacilityBooking " _
                & "WHERE (tblFAFacilityBooking.DateTo > GETDATE()) " _
                & "AND tblFAFacilityBooking.RequestedBy = @LoginID" _
                & ") ResultA GROUP BY ApprovalStatus ORDER BY ApprovalStatus DESC"
        sResultA = String.Empty
        cmdFacBookStats = New SqlCommand(sSQL, SqlConnection1)
        ' The login ID is passed as a string parameter and compared against RequestedBy, rather
        ' than being concatenated into the SQL text.
        cmdFacBookStats.Parameters.AddWithValue("@LoginID", CStr(IGWebAppSecure.Main.GetCurrentLoginID()))
        ' The connection is opened here and closed below within this one function, so the asset
        ' routines that follow can open it again.
        SqlConnection1.Open()
        drFacBookStats = cmdFacBookStats.ExecuteReader
        While drFacBookStats.Read
            ' Status ordering and text assembly match the admin facility summary: DESC order gives
            ' pending first and approved last.
            Select Case drFacBookStats.Item("ApprovalStatus")
                Case "P"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " pending"
                Case "C"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " cancelled"
                Case "D"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " denied"
                Case "A"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drFacBookStats.Item("StatusCount"), 0) & " approved"
            End Select
        End While
        ' The reader is closed before the connection that it reads from.
        drFacBookStats.Close()
        SqlConnection1.Close()
        drFacBookStats = Nothing
        cmdFacBookStats = Nothing

        'construct string
        If Len(sResultA) > 0 Then
            ' An empty result leaves the user facility label blank.
            sResult = "You currently have " & sResultA & " facility booking applications"
        End If

        Return sResult
    End Function
    'ASSETS
    'admin
    Private Sub GenAdminAst()
        ' The counter picks among litAM1 to litAM4 in grant order, the same scheme as the admin
        ' facility group.
        Dim AdminAstAccess As Integer

        ' The first check can only produce count 1.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Asset/AdminAssetMain.aspx", True) Then
            AdminAstAccess += 1
            Select Case AdminAstAccess
                Case 1
                    litAM1.Text = GenHTML("AA1", "Asset/AdminAssetMain.aspx", "Setup / Manage Assets", "Create and modify your available assets here!", "images/asset.gif")
            End Select
        End If
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Asset/AdminAstBookMain.aspx", True) Then
            AdminAstAccess += 1
            Select Case AdminAstAccess
                Case 1
                    litAM1.Text = GenHTML("AA2", "Asset/AdminAstBookMain.aspx", "Manage Asset Bookings", "Administer user asset bookings here!", "images/astbook.gif")
                Case 2
                    litAM2.Text = GenHTML("AA2", "Asset/AdminAstBookMain.aspx", "Manage Asset Bookings", "Administer user asset bookings here!", "images/astbook.gif")
            End Select
        End If
        ' This is the same access check as the facility group's FATracking link. A user who passes
        ' it gets a tracking link in both admin panels, with IDs AF3 and AA3 and different
        ' descriptions.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/FATracking.aspx", True) Then
            AdminAstAccess += 1
            Select Case AdminAstAccess
                Case 1
                    litAM1.Text = GenHTML("AA3", "FATracking.aspx", "Manage Asset Usage", "Manage the loaning and returning of assets here!", "images/tracking.gif")
                Case 2
                    litAM2.Text = GenHTML("AA3", "FATracking.aspx", "Manage Asset Usage", "Manage the loaning and returning of assets here!", "images/tracking.gif")
                Case 3
                    litAM3.Text = GenHTML("AA3", "FATracking.aspx", "Manage Asset Usage", "Manage the loaning and returning of assets here!", "images/tracking.gif")
            End Select
        End If
        ' The fourth check reaches Case 4 only when all three earlier checks were granted.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx", True) Then
            AdminAstAccess += 1
            Select Case AdminAstAccess
                Case 1
                    litAM1.Text = GenHTML("AA4", "Asset/AdminAstLoanHistory.aspx", "View Asset Usage History", "View asset loan history here!", "images/astusage.gif")
                Case 2
                    litAM2.Text = GenHTML("AA4", "Asset/AdminAstLoanHistory.aspx", "View Asset Usage History", "View asset loan history here!", "images/astusage.gif")
                Case 3
                    litAM3.Text = GenHTML("AA4", "Asset/AdminAstLoanHistory.aspx", "View Asset Usage History", "View asset loan history here!", "images/astusage.gif")
                Case 4
                    litAM4.Text = GenHTML("AA4", "Asset/AdminAstLoanHistory.aspx", "View Asset Usage History", "View asset loan history here!", "images/astusage.gif")
            End Select
        End If

        'if no access then remove panel
        If AdminAstAccess = 0 Then
            ' Hiding the panel also skips the asset admin summary query.
            pnlAdminAst.Visible = False
        Else
            pnlAdminAst.Visible = True
            lblAdminAst.Text = GenAdminAstStr()
        End If
    End Sub
    ''' <summary>
    ''' Asset counterpart of GenAdminFacStr. It counts current asset bookings by ApprovalStatus,
    ''' joining tblFAAssets and applying the session recipient condition rewritten to AdminTarget.
    ''' Rows P=2 and C=1 yield "You currently have 2 pending, 1 cancelled asset booking applications
    ''' in progress".
    ''' </summary>
    Private Function GenAdminAstStr() As String
        Dim cmdAstBookStats As SqlCommand
        Dim drAstBookStats As SqlDataReader
        Dim sSQL As String
        Dim sResult As String = ""
        Dim sResultA As String

        'ASSETS
        'get the count of asset bookings that are current and have not expired
        sSQL = "SELECT COUNT(AssetBookingID) AS StatusCount, ApprovalStatus " _
                & "FROM (SELECT tblFAAssetBooking.AssetBookingID, tblFAAssetBooking.ApprovalStatus " _
                & "FROM tblFAAssets INNER JOIN tblFAAssetBooking ON tblFAAssets.AssetID = tblFAAssetBooking.AssetID " _
                & "WHERE (tblFAAssetBooking.DateTo > GETDATE()) AND " _
                & Replace(CStr(HttpContext.Current.Session("RecipientString")), "Target LIKE '%{", "AdminTarget LIKE '%{", 1, -1, CompareMethod.Text) _
                & ") ResultA GROUP BY ApprovalStatus ORDER BY ApprovalStatus DESC"
        sResultA = String.Empty
        ' Session("RecipientString") must again hold a SQL condition, since it is placed directly
        ' after AND, with every "Target LIKE '%{" made into "AdminTarget LIKE '%{".
        cmdAstBookStats = New SqlCommand(sSQL, SqlConnection1)
        ' Finally keeps the shared connection closed for the user asset summary that runs next.
        Try
        SqlConnection1.Open()
        drAstBookStats = cmdAstBookStats.ExecuteReader
        While drAstBookStats.Read
            ' Descending status order lists pending first; statuses other than P, C, D and A are
            ' ignored.
            Select Case drAstBookStats.Item("ApprovalStatus")
                Case "P"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " pending"
                Case "C"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " cancelled"
                Case "D"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " denied"
                Case "A"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " approved"
            End Select
        End While
        Finally
            ' The reader is Nothing if the failure came before ExecuteReader returned.
            If drAstBookStats IsNot Nothing Then drAstBookStats.Close()
            SqlConnection1.Close()
        End Try
        drAstBookStats = Nothing
        cmdAstBookStats = Nothing

        'construct string
        If Len(sResultA) > 0 Then
            sResult = "You currently have " & sResultA & " asset booking applications in progress"
        End If

        Return sResult
    End Function
    'user
    Private Sub GenUserAst()
        ' Two checks fill litAU1 and litAU2 in grant order.
        Dim UserAstAccess As Integer

        ' As the first check, only Case 1 is possible.
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Asset/UserAstBookMain.aspx", True) Then
            UserAstAccess += 1
            Select Case UserAstAccess
                Case 1
                    litAU1.Text = GenHTML("UA1", "Asset/UserAstBookMain.aspx", "My Asset Bookings", "View your asset booking and approval status here!", "images/astbookuser.gif")
            End Select
        End If
        If IGWebAppSecure.Main.CheckMyAccess("/FacAssetMgmt/Asset/UserAssetHistory.aspx", True) Then
            UserAstAccess += 1
            Select Case UserAstAccess
                Case 1
                    litAU1.Text = GenHTML("UA2", "Asset/UserAssetHistory.aspx", "My Asset Loan History", "View your asset usage history here!", "images/astusageuser.gif")
                Case 2
                    litAU2.Text = GenHTML("UA2", "Asset/UserAssetHistory.aspx", "My Asset Loan History", "View your asset usage history here!", "images/astusageuser.gif")
            End Select
        End If

        'if no access then remove panel
        If UserAstAccess = 0 Then
            pnlUserAst.Visible = False
        Else
            pnlUserAst.Visible = True
            ' This per-user asset summary is the last query the page runs on its first load.
            lblUserAst.Text = GenUserAstStr()
        End If
    End Sub
    ''' <summary>
    ''' Counts the current login's asset bookings whose DateTo has not passed, grouped by
    ''' ApprovalStatus, and phrases them without "in progress".
    ''' </summary>
    Private Function GenUserAstStr() As String
        Dim cmdAstBookStats As SqlCommand
        Dim drAstBookStats As SqlDataReader
        Dim sSQL As String
        Dim sResult As String = ""
        Dim sResultA As String

        sSQL = "SELECT COUNT(AssetBookingID) AS StatusCount, ApprovalStatus " _
                & "FROM (SELECT tblFAAssetBooking.AssetBookingID, tblFAAssetBooking.ApprovalStatus " _
                & "FROM tblFAAssetBooking " _
                & "WHERE (tblFAAssetBooking.DateTo > GETDATE()) " _
                & "AND tblFAAssetBooking.RequestedBy = @LoginID" _
                & ") ResultA GROUP BY ApprovalStatus ORDER BY ApprovalStatus DESC"
        sResultA = String.Empty
        cmdAstBookStats = New SqlCommand(sSQL, SqlConnection1)
        ' The login ID goes in as a string parameter matched against RequestedBy.
        cmdAstBookStats.Parameters.AddWithValue("@LoginID", CStr(IGWebAppSecure.Main.GetCurrentLoginID()))
        SqlConnection1.Open()
        drAstBookStats = cmdAstBookStats.ExecuteReader
        While drAstBookStats.Read
            ' With the same DESC ordering, rows P=1 and A=4 produce "1 pending, 4 approved".
            Select Case drAstBookStats.Item("ApprovalStatus")
                Case "P"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " pending"
                Case "C"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " cancelled"
                Case "D"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " denied"
                Case "A"
                    sResultA = IIf(Len(sResultA) > 0, sResultA & ", ", "") & NZInt(drAstBookStats.Item("StatusCount"), 0) & " approved"
            End Select
        End While
        ' The reader must close before the connection is closed.
        drAstBookStats.Close()
        SqlConnection1.Close()
        drAstBookStats = Nothing
        cmdAstBookStats = Nothing

        'construct string
        If Len(sResultA) > 0 Then
            sResult = "You currently have " & sResultA & " asset booking applications"
        End If

        Return sResult
    End Function
    ''' <summary>
    ''' Returns two anchors to the same URL: an icon link with ID &amp; "a" and a text link with ID
    ''' &amp; "b". Both carry the tooltip as their title. For example, ID "AF1" gives anchor IDs
    ''' AF1a and AF1b. All arguments are inserted as given, between single-quoted attributes. The
    ''' fragment ends with a closing &lt;/TD&gt;, so it closes a table cell rather than standing
    ''' alone.
    ''' </summary>
    Private Function GenHTML(ByVal ID As String, ByVal URL As String, ByVal Description As String, ByVal ToolTip As String, ByVal ImgSrc As String) As String
        Return "<a id='" & ID & "a' title='" & ToolTip & "' href='" & URL & "'>" _
            & "<img title='" & ToolTip & "' src='" & ImgSrc & "' alt='HyperLink' border='0' /></a>" _
            & "<BR><a id='" & ID & "b' title='" & ToolTip & "' href='" & URL & "'>" & Description & "</a></TD>"
    End Function

End Class
