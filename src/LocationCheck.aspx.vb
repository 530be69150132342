' Code-behind for a page that lists facilities matching a campus location, seat count and facility
' type from the query string, marking each as Booked, Pending or Available over a date range.
' Page_Load rebuilds the base facility filter on every request. LoadData then appends the
' availability filters, queries and binds the grid. The checkbox and button handlers re-run
' LoadData on postback. ItemDataBound reads the DateFrom, DateTill and CanSeeDetails fields that
' LoadData set just before binding.
Imports IGWebAppSecure.Main
Imports System.Web.UI.WebControls
Imports iControls.iConst
Imports iControls.dbUtils
Imports System.Web.UI.HtmlControls

Public Class LocationCheck
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilt in Page_Load on every request, so LoadData can append to it without clauses piling
    ''' up across postbacks.
    ''' </summary>
    Private FacilityWhereSQL As String
    ''' <summary>
    ''' Set by LoadData and read again during binding when booking details are looked up.
    ''' </summary>
    Private DateFrom, DateTill As DateTime
    Private CanSeeDetails As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""
        ' An RT value of All leaves out the FacilityType clause. A null or zero capacity is
        ' replaced by SC itself, so such rooms always pass: with SC=30, capacity 0 becomes 30>=30,
        ' while capacity 25 fails.
        If Request.QueryString("RT") = "All" Then
            FacilityWhereSQL = "Location LIKE " & SQLQuotes(Request.QueryString("C") & "\%", DBType.DBStringN) & " AND CASE WHEN ISNULL(Capacity,0) = 0 THEN " & SQLQuotes(Request.QueryString("SC"), DBType.DBNumeric) & " ELSE " & IIf(Request.QueryString("BKType") = "E", sqlFAMgmtFunctions.GetSelectFacilityFieldSQL("Exam Capacity", "tblFAFacilities.", False), "Capacity") & " END >= " & SQLQuotes(Request.QueryString("SC"), DBType.DBNumeric)
        Else
            FacilityWhereSQL = "Location LIKE " & SQLQuotes(Request.QueryString("C") & "\%", DBType.DBStringN) & " AND CASE WHEN ISNULL(Capacity,0) = 0 THEN " & SQLQuotes(Request.QueryString("SC"), DBType.DBNumeric) & " ELSE " & IIf(Request.QueryString("BKType") = "E", sqlFAMgmtFunctions.GetSelectFacilityFieldSQL("Exam Capacity", "tblFAFacilities.", False), "Capacity") & " END >= " & SQLQuotes(Request.QueryString("SC"), DBType.DBNumeric) & " AND FacilityType = " & SQLQuotes(Request.QueryString("RT"), DBType.DBStringN)
        End If

        If Request.QueryString("BKType") = "E" Then
            dgFacilities.Columns(3).HeaderText = "Exam Seating Capacity"
        End If
        ' On postback the grid is reloaded only by the checkbox and button handlers, which run
        ' after this filter exists.
        If Not IsPostBack Then LoadData()
    End Sub

    Private Sub LoadData()
        Dim Day As Integer = NZInt(Request.QueryString("Day"), 1)
        Dim FacilityResv As DataTable
        Dim sqlFacilityResv As String
        Dim DateFromTillWhereSQL As String = Nothing
        Dim NotListFacilityID As String = Nothing
        Dim BookingID As Integer = NZInt(Request.QueryString("BKID"), 0)
        ' Missing or invalid dates fall back to DateTime.MinValue, and the swap keeps DateFrom no
        ' later than DateTill, so the day difference below is never negative.
        DateFrom = NZDate(Request.QueryString("From"), DateTime.MinValue)
        DateTill = NZDate(Request.QueryString("Till"), DateTime.MinValue)
        If DateFrom > DateTill Then
            Swap(DateFrom, DateTill)
        End If
        ' Days from DateFrom forward to the weekday in Day, counted Sunday=1. For example, a
        ' Wednesday DateFrom (4) with Day=2 gives (2-4+7) Mod 7 = 5.
        Dim DayDiff As Integer = (Day - Weekday(DateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) + 7) Mod 7
        ' A WD that is present but reads as 0 switches to one time window per week instead of one
        ' continuous span.
        If Len(Request.QueryString("WD")) > 0 And NZInt(Request.QueryString("WD"), 0) = 0 Then
            ' EndDate has DateFrom's date with DateTill's time. For 3 Mar 09:00 to 24 Mar 11:00
            ' the difference is 21, so EndDate is 3 Mar 11:00, and the loop tests weeks at offsets
            ' 0, 7, 14 and 21 plus DayDiff.
            Dim EndDate As DateTime = DateAdd(DateInterval.Day, -DateDiff(DateInterval.Day, DateFrom, DateTill, Microsoft.VisualBasic.FirstDayOfWeek.Sunday), DateTill)
            For i As Integer = 0 To DateDiff(DateInterval.Day, DateFrom, DateTill, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) Step 7
                DateFromTillWhereSQL &= " OR (DateFrom < " & SQLQuotes(DateAdd(DateInterval.Day, i + DayDiff, EndDate), DBType.DBDateTime) & " AND DateTo > " & _
                    SQLQuotes(DateAdd(DateInterval.Day, i + DayDiff, DateFrom), DBType.DBDateTime) & ")"
            Next
            ' Mid from position 5 drops the leading " OR ". The loop always runs at least once
            ' because i starts at 0.
            DateFromTillWhereSQL = "(" & Mid(DateFromTillWhereSQL, 5) & ")"
        Else
            DateFromTillWhereSQL = "DateFrom < " & SQLQuotes(DateTill, DBType.DBDateTime) & " AND DateTo > " & SQLQuotes(DateFrom, DBType.DBDateTime)
        End If
        dgFacilities.Columns(4).Visible = (cbxShowBooked.Checked Or cbxShowPending.Checked Or Len(txtSpecificRoom.Text) > 0)

        ' Approved bookings overlapping the range, ignoring the booking identified by BKID. When
        ' IB=1, type B bookings are also ignored. The next query matches pending bookings the same
        ' way.
        NotListFacilityID = "SELECT FacilityID FROM tblFAFacilityBooking WHERE " & DateFromTillWhereSQL & " AND ApprovalStatus='A' AND FacilityBookingID <> " & SQLQuotes(BookingID, DBType.DBNumeric) & IIf(NZInt(Request.QueryString("IB"), 0) = 1, " AND BookingType <> 'B'", "")
        sqlFacilityResv = "SELECT FacilityID FROM tblFAFacilityBooking WHERE " & DateFromTillWhereSQL & " AND ApprovalStatus='P' AND FacilityBookingID <> " & SQLQuotes(BookingID, DBType.DBNumeric) & IIf(NZInt(Request.QueryString("IB"), 0) = 1, " AND BookingType <> 'B'", "")
        ' A specific room name replaces the whole filter, dropping the location, capacity, type
        ' and availability conditions.
        If Len(txtSpecificRoom.Text) > 0 Then
            FacilityWhereSQL = "Facility = " & SQLQuotes(txtSpecificRoom.Text, DBType.DBStringN)
        Else
            ' Neither box shows only free rooms, and Pending alone adds pending ones. Booked alone
            ' keeps booked rooms but hides rooms whose only clash is pending. With both boxes
            ' checked, no availability filter is added.
            If Not cbxShowBooked.Checked And Not cbxShowPending.Checked Then
                FacilityWhereSQL &= " AND FacilityID NOT IN (" & NotListFacilityID & ") AND FacilityID NOT IN (" & sqlFacilityResv & ")"
            ElseIf Not cbxShowBooked.Checked And cbxShowPending.Checked Then
                FacilityWhereSQL &= " AND (FacilityID NOT IN (" & NotListFacilityID & ") OR FacilityID IN (" & sqlFacilityResv & "))"
            ElseIf cbxShowBooked.Checked And Not cbxShowPending.Checked Then
                FacilityWhereSQL &= " AND (FacilityID IN (" & NotListFacilityID & ") OR FacilityID NOT IN (" & sqlFacilityResv & "))"
            End If
        End If

        ' Booked wins over Pending when a room has both. Rows are further limited to facilities
        ' the current login reaches as AdminTarget or Target, with status A.
        Dim sql As String = "SELECT FacilityID, Facility , Location, Capacity, " & _
            "CASE WHEN FacilityID IN (" & NotListFacilityID & ") THEN 'Booked' WHEN FacilityID IN (" & sqlFacilityResv & ") THEN 'Pending' Else 'Available' END " & _
            "AS Availability " & _
            "FROM tblFAFacilities " & _
            "WHERE " & FacilityWhereSQL & " AND (" & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget") & " OR " & _
            GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target") & ") AND FacilityStatus = 'A' " & _
            "ORDER BY Capacity, Facility"
        FacilityResv = New DataTable
        If ExecSQLDR(sql, FacilityResv, 240, False, "") > 0 Then
            dgFacilities.Visible = True
            ' Must be set before DataBind, because ItemDataBound reads it for every row.
            CanSeeDetails = sqlFAMgmtFunctions.IsOverallFacAdmin()
            ' The details column appears only for overall facility admins, and only when the
            ' Availability column is shown.
            dgFacilities.Columns(5).Visible = (CanSeeDetails And dgFacilities.Columns(4).Visible)
            dgFacilities.DataSource = FacilityResv
            dgFacilities.DataBind()
        Else
            dgFacilities.Visible = False
            If Len(txtSpecificRoom.Text) > 0 Then
                lblError.Text = "Facility " & Server.HtmlEncode(txtSpecificRoom.Text) & " does not exist or you do not have permission to book/assign the room.<br>"
            Else
                lblError.Text = "There are no matching facility of type " & Server.HtmlEncode(GetFacTypeName(Request.QueryString("RT"))) & " " & IIf(IsNumeric(Request.QueryString("SC")), "with seating capacity of " & Server.HtmlEncode(Request.QueryString("SC")), "") & _
                     " in " & Server.HtmlEncode(Request.QueryString("C")) & " campus available on " & Format(DateFrom, "dd MMM yyyy") & " between " & Format(DateFrom, "HH:mm") & " and " & Format(DateTill, "HH:mm")
            End If
        End If

    End Sub

    Private Sub cbxShowBooked_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbxShowBooked.CheckedChanged
        LoadData()
    End Sub

    Private Sub cbxShowPending_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbxShowPending.CheckedChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' Returns an empty string when no lookup row matches.
    ''' </summary>
    Private Function GetFacTypeName(FacType As String) As String
        Return NZStr(ExecSQLScalar("SELECT Description FROM tblFALookup WHERE LookupCat = 'FACTYPE' AND LookupKey = " & SQLQuotes(FacType, DBType.DBStringN), 240, False, ""), "")
    End Function

    Private Sub btnChkSpecRM_Click(sender As Object, e As EventArgs) Handles btnChkSpecRM.Click
        LoadData()
    End Sub

    Private Sub dgFacilities_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgFacilities.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' Details are fetched only for admins, and only for rows that are not Available. The
            ' text left in FacDetails after the call goes into cell 5 with line breaks turned into
            ' HTML breaks.
            If e.Item.DataItem("Availability") <> "Available" And CanSeeDetails Then
                Dim FacDetails As String = ""
                sqlFAMgmtFunctions.CheckFacBookSlot(e.Item.DataItem("FacilityID"), DateFrom, DateTill, NZInt(Request.QueryString("BKID"), 0), FacDetails, True)
                e.Item.Cells(5).Text = Replace(FacDetails, vbNewLine, "<br>")
            End If
        End If
    End Sub

End Class
