' Lets a user assign one facility to unassigned bookings, filtered by the module, run and class
' codes in the query string. Page_Load turns each pipe-separated code list into an OR group and
' joins the groups with AND into strModCond, rebuilding it on every request so postbacks reuse the
' same filter. The room type list is filled once, from the types among those bookings. LoadData
' then ranks active facilities of the chosen type by how many of the bookings they can take. The
' Assign command writes the chosen facility onto each matching booking that does not clash.
Option Strict Off
Option Explicit On


Imports System.Configuration.ConfigurationManager
Partial Class ModuleAssignFacility
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Join-plus-filter fragment that LoadData and the Assign handler append directly after the
    ''' booking table aliased FBL; it is empty when no codes are given.
    ''' </summary>
    Dim strModCond As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""

        Dim strCond As String = ""
        Dim strMod, strRun, strClass As String

        If Len(Request.QueryString("MC")) > 0 Then
            For Each strMod In Split(Request.QueryString("MC"), "|")
                ' For MC=A|B this builds two OR terms; Mid from position 5 later drops the leading
                ' " OR " (four characters).
                strCond &= " OR FBM.ModuleCode = " & SQLQuotes(strMod, modData.DBType.DBStringN)
            Next
            strModCond &= " AND (" & Mid(strCond, 5) & ")"
            ' Reset so the next code list starts its own OR group.
            strCond = ""
        End If

        ' A nonzero length converts to True, so the list is used only when present.
        If Len(Request.QueryString("RC")) Then
            For Each strRun In Split(Request.QueryString("RC"), "|")
                strCond &= " OR FBM.RunCode = " & SQLQuotes(strRun, modData.DBType.DBStringN)
            Next
            strModCond &= " AND (" & Mid(strCond, 5) & ")"
            strCond = ""
        End If

        If Len(Request.QueryString("CC")) Then
            For Each strClass In Split(Request.QueryString("CC"), "|")
                strCond &= " OR FBM.ClassCode = " & SQLQuotes(strClass, modData.DBType.DBStringN)
            Next
            strModCond &= " AND (" & Mid(strCond, 5) & ")"
            strCond = ""
        End If

        ' The AND terms become part of the join's ON clause, which also limits bookings to those
        ' with FacilityID 0.
        If Len(strModCond) > 0 Then strModCond = " INNER JOIN tblFAFacilityBookingModules FBM ON FBM.FacilityBookingID = FBL.FacilityBookingID " & strModCond & " AND FBL.FacilityID = 0"

        ' Filled only on first load; on postback the list keeps its items and selection.
        If Not IsPostBack Then
            With Me.ddlRoomType
                .SQLString = "SELECT DISTINCT " & sqlFAMgmtFunctions.GetSelectBookingFieldSQL("Room Type", "FBL.", True) & ", TLK.Description" _
                            & " FROM tblFAFacilityBooking FBL INNER JOIN tblFALookup TLK ON TLK.LookupCat = 'FACTYPE' AND TLK.LookupKey = " & sqlFAMgmtFunctions.GetSelectBookingFieldSQL("Room Type", "FBL.", False) & strModCond
                .ConnectionString = ConnStr
                .Populate(False, "", "")
            End With
            Call LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim strSQL As String
        Dim objData As DataTable

        ' An empty room type list means no unassigned bookings matched the codes.
        If Me.ddlRoomType.Items.Count > 0 Then
            ' Total counts filtered bookings of the type in the facility's area that fit its
            ' seats; a facility with zero or null capacity fits any booking. MC counts, per
            ' facility holding A, P or L bookings, the filtered bookings whose times overlap them.
            ' Match = Total − Unmatch, so 5 and 2 give 3. HAVING drops facilities with no match.
            ' Rows list smaller capacity first, then more matches.
            strSQL = "SELECT F.FacilityID, F.Facility, F.SeatingCapacity, COUNT(DISTINCT FBL.FacilityBookingID) AS Total, COUNT(DISTINCT FBL.FacilityBookingID) - ISNULL(Unmatch,0) AS Match" _
                    & " FROM tblFAFacilities F LEFT OUTER JOIN (SELECT FB.FacilityID, COUNT(DISTINCT CASE WHEN FB.DateFrom < FBL.DateTo AND FB.DateTo > FBL.DateFrom THEN FBL.FacilityBookingID ELSE NULL END) AS Unmatch" _
                    & " FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilityBooking FBL ON FB.FacilityID > 0 AND (FB.ApprovalStatus IN ('A','P','L')) AND FB.RoomType = FBL.RoomType AND FB.Area = FBL.Area" & strModCond _
                    & " GROUP BY FB.FacilityID) MC ON MC.FacilityID = F.FacilityID CROSS JOIN tblFAFacilityBooking FBL" & strModCond _
                    & " WHERE F.FacilityID > 0 AND F.FacilityStatus = 'A' AND FacilityType = " & SQLQuotes(Me.ddlRoomType.SelectedValue, modData.DBType.DBStringN) & " AND CASE WHEN ISNULL(F.SeatingCapacity,0) = 0 THEN FBL.SeatingCapacity ELSE F.SeatingCapacity END >= FBL.SeatingCapacity" _
                    & " AND FBL.RoomType = " & SQLQuotes(Me.ddlRoomType.SelectedValue, modData.DBType.DBStringN) & " AND F.Area = FBL.Area" _
                    & " GROUP BY F.FacilityID, MC.Unmatch, F.Facility, F.SeatingCapacity " _
                    & " HAVING COUNT(DISTINCT FBL.FacilityBookingID) - ISNULL(Unmatch,0) > 0 ORDER BY F.SeatingCapacity, Match DESC, F.Facility"
            objData = New DataTable
            If modData.ExecSQLDR(strSQL, objData, 240, False, "") > 0 Then
                Me.dgFacilities.DataSource = objData
                Me.dgFacilities.DataBind()
            Else
                ' The empty table is still bound so the grid clears.
                Me.dgFacilities.DataSource = objData
                Me.dgFacilities.DataBind()
                Me.lblError.Text = "There are no matching facility of type " & Me.ddlRoomType.SelectedItem.Text & " with requested seating capacity available on the requested booking date and time"
            End If
        Else
            Me.lblError.Text = "There are no unassigned bookings for Module: " & Server.HtmlEncode(Request.QueryString("MC")) & " Run: " & Server.HtmlEncode(Request.QueryString("RC")) & " Class: " & Server.HtmlEncode(Request.QueryString("CC"))
        End If

    End Sub

    Private Sub ddlRoomType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlRoomType.SelectedIndexChanged
        Call LoadData()
    End Sub

    Private Sub dgFacilities_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFacilities.ItemCommand
        Dim strSQL As String

        ' UCase makes the command name match regardless of case.
        Select Case UCase(e.CommandName)
            Case "ASSIGN"
                ' Sets FBL.FacilityID from the clicked row's data key and ApprovalStatus to 'P',
                ' limited to the filtered bookings of the selected type. NOT IN skips any booking
                ' that overlaps an A, P or L booking already on that facility, because the CASE
                ' returns that booking's ID only on overlap.
                strSQL = "UPDATE FBL SET FacilityID = " & SQLQuotes(Me.dgFacilities.DataKeys(e.Item.ItemIndex), modData.DBType.DBNumeric) & ", ApprovalStatus = 'P' FROM tblFAFacilityBooking FBL" & strModCond _
                        & " AND FBL.RoomType = " & SQLQuotes(Me.ddlRoomType.SelectedValue, modData.DBType.DBStringN) & " AND FBL.FacilityBookingID NOT IN" _
                        & " (SELECT DISTINCT CASE WHEN FB.DateFrom < FBL.DateTo AND FB.DateTo > FBL.DateFrom THEN FBL.FacilityBookingID ELSE -1 END" _
                        & " FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilityBooking FBL ON FB.FacilityID = " & SQLQuotes(Me.dgFacilities.DataKeys(e.Item.ItemIndex), modData.DBType.DBNumeric) & " AND (FB.ApprovalStatus IN ('A','P','L'))" & strModCond & ")"
                ' Zero affected rows means no booking was changed.
                If modData.ExecSQLNonQuery(strSQL, 240, False, "") > 0 Then
                    Call sqlFAMgmtFunctions.CloseWindow(Me.Page, "Facility assignment successful, booking is now set to pending waiting for approval.", True, "1")
                Else
                    Me.lblError.Text = "Error assigning facility, no booking request is changed."
                End If
        End Select
    End Sub
End Class
