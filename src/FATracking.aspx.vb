' Shows staff what one selected user currently holds and which of their approved bookings they can
' act on, for both facilities and assets. The selected user's ID is kept in ViewState("UID"). It
' is seeded from the query string on first load and changed by entries in txtInput. GenGrid reads
' that ID and, when it is positive, fills two DataTables through GenFAHeldGrid and GenFABookGrid;
' their row helpers insert a group row whenever the item type changes. The ItemDataBound handlers
' then reshape those group rows into full-width headings, and action cells link to
' FAConfirmation.aspx, which txtInput_TextChanged also redirects to directly.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main

Public Class FATracking
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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
        Dim intLinkUID As Integer


        ' The panel starts hidden on every request, and only GenGrid shows it again, when a user
        ' is selected.
        pnlUI.Visible = False
        If Not Page.IsPostBack Then
            'Obtain Linked UserID from query string
            If Len(Request.QueryString("UID")) > 0 Then
                ' The query-string text is stored as it is, but GenGrid converts it to Integer, so
                ' it must be numeric; when it is absent, 0 means no user is selected.
                Me.ViewState("UID") = Request.QueryString("UID")
            Else
                Me.ViewState("UID") = 0
            End If

            ' A one-shot message left in Session by another page is shown once and then removed,
            ' so it does not reappear on later loads.
            If Len(Session("Msg")) > 0 Then
                lblStatus.Text = Session("Msg")
                Session.Remove("Msg")
            End If

            'Load help text (if any) and set up grid
            If Len(System.Configuration.ConfigurationManager.AppSettings("FA_ExtUserHelp")) > 0 Then lblHelp.Text = System.Configuration.ConfigurationManager.AppSettings("FA_ExtUserHelp")
            ' Grids are built here only on first load; on postbacks txtInput_TextChanged rebuilds
            ' them after updating the selected user.
            GenGrid()
        End If
    End Sub

    ''' <summary>
    ''' Binds both grids for the user in ViewState("UID"), or clears the user details and links when
    ''' that ID is zero or less.
    ''' </summary>
    Private Sub GenGrid()
        Dim intUID As Integer
        Dim dt As DataTable
        Dim ds As DataSet
        Dim dt2 As DataTable
        Dim ds2 As DataSet

        intUID = Me.ViewState("UID")
        dt = New DataTable
        ds = New DataSet
        dt2 = New DataTable
        ds2 = New DataSet

        If intUID > 0 Then
            pnlUI.Visible = True
            lblUserDetails.Text = GetDisplayName(intUID)
            lblHLink.Text = "<br><a href='Facility/AdminFacUseHistory.aspx?UID=" & intUID & "'>Facility usage history</a>" & _
                "<br><a href='Asset/AdminAstLoanHistory.aspx?UID=" & intUID & "'>Asset usage history</a>"

            ' Each helper adds its own columns to the empty table it is given, so the tables must
            ' be new on every call or the columns would be duplicated.
            GenFAHeldGrid(intUID, dt)
            GenFABookGrid(intUID, dt2)

            ds.Tables.Add(dt)
            Me.Datagrid1.DataSource = ds
            Me.Datagrid1.DataBind()

            ds2.Tables.Add(dt2)
            Me.Datagrid2.DataSource = ds2
            Me.Datagrid2.DataBind()
        Else
            pnlUI.Visible = False
            lblUserDetails.Text = ""
            lblHLink.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Fills dt with everything the user still holds: facility uses with no check-out time, then
    ''' assets with no return date. Both queries share one connection.
    ''' </summary>
    Private Sub GenFAHeldGrid(ByVal UserID As Integer, ByRef dt As DataTable)
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader


        cn = New SqlConnection(modData.ConnStr)

        AddColumn(" ", "", dt)
        AddColumn("Type", "", dt)
        AddColumn("Description", "", dt)
        AddColumn("Start Date", "", dt)
        AddColumn("Due Date", "", dt)
        AddColumn("Comments", "", dt)

        cmd = New SqlCommand
        cmd.Connection = cn

        ' An open facility use is one whose CheckOut is still NULL; rows come back oldest check-in
        ' first.
        cmd.CommandText = "SELECT tblFAFacilityUse.FacilityUseID, tblFAFacilityUse.FacilityBookingID, tblFAFacilityUse.CheckIn, tblFAFacilityUse.ProcessedChkInBy, " & _
            "tblFAFacilityUse.FacilityDue, tblFAFacilities.Facility, tblFAFacilityUse.Comments  FROM tblFAFacilityUse INNER JOIN tblFAFacilities ON " & _
            "tblFAFacilityUse.FacilityID = tblFAFacilities.FacilityID WHERE (tblFAFacilityUse.UserID=" & UserID & ") AND (tblFAFacilityUse.CheckOut IS NULL) ORDER BY " & _
            "tblFAFacilityUse.CheckIn"

        cn.Open()
        dr = cmd.ExecuteReader
        Do While dr.Read
            ' A use made against a booking gets the booking ID appended, so facility "Room A" with
            ' booking 42 shows as "Room A (42)". NULL dates are passed as Nothing, which the Date
            ' parameters receive as the minimum date.
            AddFAHeldRow(dr("FacilityUseID"), "Facility", dr("Facility") & IIf(IsDBNull(dr("FacilityBookingID")), "", " (" & dr("FacilityBookingID") & ")"), _
                IIf(IsDBNull(dr("CheckIn")), Nothing, dr("CheckIn")), _
                IIf(IsDBNull(dr("FacilityDue")), Nothing, dr("FacilityDue")), _
                UserID, NZStr(dr("Comments"), ""), dt)
        Loop
        ' The first reader is closed before the same connection runs the asset query, since a
        ' connection without multiple active result sets allows only one open reader.
        dr.Close()

        ' An asset is still out while its DateIn is NULL, ordered by the time it went out.
        cmd.CommandText = "SELECT tblFAAssetUse.AssetUseID, tblFAAssetUse.AssetBookingID, tblFAAssetUse.DateOut, tblFAAssetUse.ProcessedOutBy, tblFAAssetUse.AssetDue, " & _
           "tblFAAssets.Asset, tblFAAssetUse.Comments FROM tblFAAssetUse INNER JOIN tblFAAssets ON " & _
           "tblFAAssetUse.AssetID = tblFAAssets.AssetID WHERE (tblFAAssetUse.UserID=" & UserID & ") AND (tblFAAssetUse.DateIn IS NULL) ORDER BY tblFAAssetUse.DateOut"

        dr = cmd.ExecuteReader
        Do While dr.Read
            AddFAHeldRow(dr("AssetUseID"), "Asset", dr("Asset") & IIf(IsDBNull(dr("AssetBookingID")), "", " (" & dr("AssetBookingID") & ")"), _
                IIf(IsDBNull(dr("DateOut")), Nothing, dr("DateOut")), _
                IIf(IsDBNull(dr("AssetDue")), Nothing, dr("AssetDue")), _
                UserID, NZStr(dr("Comments"), ""), dt)
        Loop
        dr.Close()

        cn.Close()

        'Tidy up objects
        dr = Nothing
        cmd = Nothing
        cn = Nothing
    End Sub

    ''' <summary>
    ''' Adds one held item with an action link in column 0: Check-out for facilities, Return for
    ''' assets. The link carries the use ID, so the confirmation page acts on that specific use.
    ''' </summary>
    Private Sub AddFAHeldRow(ByVal FAUseID As Integer, ByVal Type As String, _
        ByVal Description As String, ByVal dtFrom As Date, ByVal dtTo As Date, _
        ByVal UserID As Integer, ByVal Comments As String, ByRef dt As DataTable)

        Dim dr As DataRow
        ' The Static value keeps the last type seen across calls on this page instance, which is
        ' how a group row is emitted only when the type changes, e.g. before the first Facility
        ' row and again before the first Asset row.
        Static strLastType As String

        dr = dt.NewRow
        ' StrComp returns nonzero when the strings differ, ignoring case. The initial Nothing
        ' compares as an empty string, so the first row always starts a group.
        If StrComp(strLastType, Type, CompareMethod.Text) Then
            strLastType = Type
            AddNewGroup(Type, dt)
        End If

        Select Case Type
            Case "Facility"
                dr(0) = "&nbsp&nbsp<a href='FAConfirmation.aspx?FUNC=ChkOut&UID=" & UserID & "&FUID=" & FAUseID & "'><B>Check-out</B></a>"
            Case "Asset"
                dr(0) = "&nbsp&nbsp<a href='FAConfirmation.aspx?FUNC=Return&UID=" & UserID & "&AUID=" & FAUseID & "'><B>Return</B></a>"
        End Select

        dr(1) = Type
        dr(2) = Description
        ' The caller turns a NULL date into Nothing, so a date equal to Nothing is shown as a
        ' blank cell instead of the minimum date.
        dr(3) = IIf(dtFrom = Nothing, "", Format(dtFrom, "d MMM yyyy, HH:mm"))
        dr(4) = IIf(dtTo = Nothing, "", Format(dtTo, "d MMM yyyy, HH:mm"))
        dr(5) = Comments

        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Fills dt with the user's approved bookings that end after the current server time or have no
    ''' end. Facilities are listed before assets, each ordered by start date, with the approver's
    ''' display name taken from tblSecLogins.
    ''' </summary>
    Private Sub GenFABookGrid(ByVal UserID As Integer, ByRef dt As DataTable)
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader


        cn = New SqlConnection(modData.ConnStr)

        AddColumn(" ", "", dt)
        AddColumn("Type", "", dt)
        AddColumn("Description", "", dt)
        AddColumn("Date From", "", dt)
        AddColumn("Date To", "", dt)
        AddColumn("Approved By", "", dt)
        AddColumn("Comments", "", dt)

        cmd = New SqlCommand
        cmd.Connection = cn

        ' ApprovalStatus 'A' limits the list to approved requests. LEFT joins keep a booking even
        ' when its facility or approver row is missing.
        cmd.CommandText = "SELECT tblFAFacilityBooking.FacilityBookingID, tblFAFacilities.Facility, tblFAFacilityBooking.FacilityID, " &
            "tblFAFacilityBooking.DateFrom, tblFAFacilityBooking.DateTo, tblFAFacilityBooking.Comments, tblSecLogins.DispName AS ProcessedByName " &
            "FROM tblFAFacilityBooking LEFT OUTER JOIN tblFAFacilities ON tblFAFacilityBooking.FacilityID = tblFAFacilities.FacilityID LEFT OUTER JOIN " &
            "tblSecLogins ON tblFAFacilityBooking.ProcessedBy = tblSecLogins.LoginID WHERE (tblFAFacilityBooking.RequestedBy=" & UserID & ") AND " &
            "(tblFAFacilityBooking.ApprovalStatus='A') AND ((tblFAFacilityBooking.DateTo > GETDATE()) OR (tblFAFacilityBooking.DateTo IS NULL)) " &
            "ORDER BY tblFAFacilityBooking.DateFrom"

        cn.Open()
        dr = cmd.ExecuteReader
        Do While dr.Read
            AddFABookRow(dr("FacilityBookingID"), "Facility", dr("Facility"), _
                IIf(IsDBNull(dr("DateFrom")), Nothing, dr("DateFrom")), _
                IIf(IsDBNull(dr("DateTo")), Nothing, dr("DateTo")), _
                NZStr(dr("ProcessedByName"), ""), NZStr(dr("Comments"), ""), UserID, dr("FacilityID"), dt)
        Loop
        dr.Close()

        ' The asset query mirrors the facility one; the previous reader is already closed, so the
        ' connection can be reused.
        cmd.CommandText = "SELECT tblFAAssetBooking.AssetBookingID, tblFAAssets.Asset, tblFAAssetBooking.AssetID, " &
           "tblFAAssetBooking.DateFrom, tblFAAssetBooking.DateTo, tblFAAssetBooking.Comments, tblSecLogins.DispName AS ProcessedByName " &
           "FROM tblFAAssetBooking LEFT OUTER JOIN tblFAAssets ON tblFAAssetBooking.AssetID = tblFAAssets.AssetID LEFT OUTER JOIN " &
           "tblSecLogins ON tblFAAssetBooking.ProcessedBy = tblSecLogins.LoginID WHERE (tblFAAssetBooking.RequestedBy=" & UserID & ") AND " &
           "(tblFAAssetBooking.ApprovalStatus='A') AND ((tblFAAssetBooking.DateTo > GETDATE()) OR (tblFAAssetBooking.DateTo IS NULL)) " &
           "ORDER BY tblFAAssetBooking.DateFrom"

        dr = cmd.ExecuteReader
        Do While dr.Read
            AddFABookRow(dr("AssetBookingID"), "Asset", dr("Asset"), _
                IIf(IsDBNull(dr("DateFrom")), Nothing, dr("DateFrom")), _
                IIf(IsDBNull(dr("DateTo")), Nothing, dr("DateTo")), _
                NZStr(dr("ProcessedByName"), ""), NZStr(dr("Comments"), ""), UserID, dr("AssetID"), dt)
        Loop
        dr.Close()

        cn.Close()

        'Tidy up objects
        dr = Nothing
        cmd = Nothing
        cn = Nothing
    End Sub

    ''' <summary>
    ''' Adds one booking row with seven columns. Column 0 is either a status text or a link that
    ''' starts the check-in or loan for this booking; the link passes both the item ID and the
    ''' booking ID.
    ''' </summary>
    Private Sub AddFABookRow(ByVal FABookID As Integer, ByVal Type As String, _
        ByVal Description As String, ByVal dtFrom As Date, ByVal dtTo As Date, _
        ByVal ApprovedBy As String, ByVal ApprovedComments As String, _
        ByVal UserID As Integer, ByVal FAID As Integer, ByRef dt As DataTable)

        Dim dr As DataRow
        ' Kept separate from strLastType in AddFAHeldRow, so that the grouping of the bookings
        ' grid does not depend on what the held grid last wrote.
        Static strLastType2 As String

        dr = dt.NewRow
        If StrComp(strLastType2, Type, CompareMethod.Text) Then
            strLastType2 = Type
            AddNewGroup(Type, dt)
        End If

        Select Case Type
            Case "Facility"
                ' When FacInUse gives a positive value for this facility at the current time, no
                ' check-in link is offered and the row just reads "In use".
                If FacInUse(FAID, Now) > 0 Then
                    dr(0) = "&nbsp&nbspIn use"
                Else
                    dr(0) = "&nbsp&nbsp<a href='FAConfirmation.aspx?FUNC=ChkIn&UID=" & UserID & "&FacID=" & FAID & "&FBID=" & FABookID & "'><B>Check-in</B></a>"
                End If
            Case "Asset"
                ' The same applies to assets: a positive AstInUse result replaces the loan link
                ' with "Item out".
                If AstInUse(FAID, Now) > 0 Then
                    dr(0) = "&nbsp&nbspItem out"
                Else
                    dr(0) = "&nbsp&nbsp<a href='FAConfirmation.aspx?FUNC=Loan&UID=" & UserID & "&AstID=" & FAID & "&ABID=" & FABookID & "'><B>Loan item</B></a>"
                End If
        End Select

        dr(1) = Type
        dr(2) = Description
        dr(3) = IIf(dtFrom = Nothing, "", Format(dtFrom, "d MMM yyyy, HH:mm"))
        dr(4) = IIf(dtTo = Nothing, "", Format(dtTo, "d MMM yyyy, HH:mm"))
        dr(5) = ApprovedBy
        dr(6) = ApprovedComments

        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Rows whose first cell starts with the [NewGroup] marker become headings: the marker is
    ''' stripped, the first cell spans the whole row and the other cells are removed. Header rows
    ''' and other item types are left alone.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles Datagrid1.ItemDataBound
        Dim I As Integer

        If e.Item.ItemType <> System.Web.UI.WebControls.ListItemType.Header Then
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then
                If InStr(e.Item.Cells(0).Text, "[NewGroup]") = 1 Then
                    e.Item.Cells(0).Text = Replace(e.Item.Cells(0).Text, "[NewGroup]", "")

                    ' With 6 columns, ColumnSpan becomes 6 and the loop runs 5 times, each time
                    ' removing index 1 as the cells shift left, until only cell 0 remains.
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For I = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                    e.Item.Cells(0).HorizontalAlign = HorizontalAlign.Left
                    e.Item.Cells(0).Font.Bold = True
                    e.Item.BackColor = Drawing.Color.LightCyan
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same for the bookings grid; with its 7 columns, 6 cells are removed.
    ''' </summary>
    Private Sub Datagrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles Datagrid2.ItemDataBound
        Dim I As Integer

        If e.Item.ItemType <> System.Web.UI.WebControls.ListItemType.Header Then
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then
                If InStr(e.Item.Cells(0).Text, "[NewGroup]") = 1 Then
                    e.Item.Cells(0).Text = Replace(e.Item.Cells(0).Text, "[NewGroup]", "")

                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count
                    For I = 1 To e.Item.Cells.Count - 1
                        e.Item.Cells.RemoveAt(1)
                    Next
                    e.Item.Cells(0).HorizontalAlign = HorizontalAlign.Left
                    e.Item.Cells(0).Font.Bold = True
                    e.Item.BackColor = Drawing.Color.LightCyan
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the typed text as a facility ID, then as an asset ID, then as a username, and acts on
    ''' the first match. When no redirect happens, the grids are rebuilt with any message shown in
    ''' lblStatus.
    ''' </summary>
    Private Sub txtInput_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtInput.TextChanged
        Dim intFacID, intChkID, intAstID, intAChkID As Integer
        Dim intUID As Integer
        Dim strMsg As String
        Dim fromTime, toTime As Date

        strMsg = String.Empty
        ' The stored ID may be the string "0" or the original query-string text; either converts
        ' to Integer here.
        If Len(Me.ViewState("UID")) > 0 Then intUID = Me.ViewState("UID")

        intFacID = IsFacilityID(txtInput.Text)
        lblStatus.Text = ""

        ' The asset lookup runs only when the text is not a facility, so an ID that matches both
        ' is treated as a facility.
        If intFacID <= 0 Then intAstID = IsAssetID(txtInput.Text)

        If intFacID > 0 Then
            intChkID = FacInUse(intFacID, Now)
            If intChkID > 0 Then
                ' An item already in use leads straight to ending that use, whoever holds it;
                ' passing True ends the request, so the code below does not run.
                Response.Redirect("FAConfirmation.aspx?FUNC=ChkOut&FUID=" & intChkID, True)
            Else
                If intUID > 0 Then
                    ' A new check-in needs a selected user and a free slot at the current time.
                    ' When CheckFacBookSlot fails, the page stays put and shows strMsg.
                    If CheckFacBookSlot(intFacID, Now, Now, 0, strMsg, False) Then
                        Response.Redirect("FAConfirmation.aspx?FUNC=ChkIn&UID=" & intUID & "&FacID=" & intFacID, True)
                    End If
                Else
                    strMsg = "To check-in to facility, first key in the Username of person checking-in"
                End If
            End If
        ElseIf intAstID > 0 Then
            intChkID = AstInUse(intAstID, Now)
            If intChkID > 0 Then
                Response.Redirect("FAConfirmation.aspx?FUNC=Return&AUID=" & intChkID, True)
            Else
                If intUID > 0 Then
                    If CheckAstBookSlot(intAstID, Now, Now, 0, strMsg) Then
                        Response.Redirect("FAConfirmation.aspx?FUNC=Loan&UID=" & intUID & "&AstID=" & intAstID, True)
                    End If
                Else
                    strMsg = "To loan out asset, first key in the Username of person loaning out asset"
                End If
            End If
        Else
            ' A username is looked up only when no user is selected yet. While one is selected,
            ' text that is neither a facility nor an asset keeps that user and shows no message.
            If intUID <= 0 Then intUID = GetLoginID(txtInput.Text)
            If intUID > 0 Then
                Me.ViewState("UID") = intUID
            Else
                strMsg = "Unrecognised Username/FacilityID/AssetID - please try again"
                ' Resetting the stored ID to "0" clears the selection, so GenGrid hides the panel.
                Me.ViewState("UID") = "0"
            End If
        End If
        ' The input is cleared so that the next entry raises TextChanged again.
        txtInput.Text = ""
        lblStatus.Text = strMsg

        GenGrid()
    End Sub


End Class
