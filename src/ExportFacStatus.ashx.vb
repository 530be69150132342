' An HTTP handler that reads filter values from the query string, builds a SQL query over facility
' bookings, and returns the result rows as an .xlsx download. Every filter adds a clause that
' starts with " AND ", so the clauses can be joined onto a fixed WHERE base in any order. The SQL
' is logged before it runs, and the response is only produced when a DataTable comes back.
Imports FAMgmt2_Base
Imports FAMgmt2_Utility
Imports BizCubeMain
Imports System.IO
Imports System.Web
Public Class ExportFacStatus
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        'Get Parameters
        Dim daDateStart As Date
        Dim sDateStart As String = NZStr(context.Request.QueryString("DS"), "")
        ' The value goes through Format with "dd-MMM-yyyy HH:mm" and back through CDate, which
        ' drops seconds. Now is passed to NZDate as the fallback, but the range filters below only
        ' use this value when DS itself was non-empty.
        daDateStart = CDate(Format(NZDate(sDateStart, Now), "dd-MMM-yyyy HH:mm"))
        Dim sDateEnd As String = NZStr(context.Request.QueryString("DE"), "")
        Dim daDateEnd As Date
        daDateEnd = CDate(Format(NZDate(sDateEnd, Now), "dd-MMM-yyyy HH:mm"))
        Dim sReview As String = NZStr(context.Request.QueryString("R"), "")
        Dim vFac As String = NZStr(context.Request.QueryString("F"), "")
        Dim vFacType As String = NZStr(context.Request.QueryString("FT"), "")
        Dim sStatus As String = NZStr(context.Request.QueryString("S"), "")
        Dim sBookTitle As String = NZStr(context.Request.QueryString("BT"), "")
        Dim sPS As String = NZStr(context.Request.QueryString("PS"), "")
        Dim daPostStart As Date
        daPostStart = CDate(Format(NZDate(sPS, Now), "dd-MMM-yyyy HH:mm"))
        Dim sPE As String = NZStr(context.Request.QueryString("PE"), "")
        Dim daPostEnd As Date
        daPostEnd = CDate(Format(NZDate(sPE, Now), "dd-MMM-yyyy HH:mm"))

        Dim sSQL As String
        ' This starts as Nothing, and VB string concatenation treats Nothing as empty, so the
        ' first appended clause needs no special case.
        Dim sWHERE As String = Nothing

        If Not Trim(sReview) = "" Then
            sWHERE = sWHERE & " AND RQ.DispName LIKE " & SQLQuotes("%" & sReview & "%", DBType.DBStringN)
        End If

        If Not sDateStart = "" And Not sDateEnd = "" Then
            ' If the two dates are reversed, they are passed to Swap so the range still reads
            ' start then end.
            If daDateEnd < daDateStart Then 'check if later date put is DateStart
                Swap(daDateEnd, daDateStart)
            End If
            ' The upper bound is exclusive and one day past the end, so the whole end day is
            ' included. A date-only end of day D gives DateFrom < midnight at the start of day
            ' D+1.
            sWHERE = sWHERE & " AND DateFrom >= " & SQLQuotes(daDateStart, DBType.DBDateTime) & " AND DateFrom < " & SQLQuotes(daDateEnd.AddDays(1), DBType.DBDateTime)
        ElseIf Not sDateEnd = "" Then
            sWHERE = sWHERE & " AND DateFrom < " & SQLQuotes(daDateEnd.AddDays(1), DBType.DBDateTime)
        ElseIf Not sDateStart = "" Then
            sWHERE = sWHERE & " AND DateFrom >= " & SQLQuotes(daDateStart, DBType.DBDateTime)
        End If

        'Posting Period
        If Not sPS = "" And Not sPE = "" Then
            If daPostEnd < daPostStart Then 'check if later date put is DateStart
                Swap(daPostEnd, daPostStart)
            End If
            ' Posting-period bounds follow the same rules as the booking dates, including the
            ' one-day-past exclusive end.
            sWHERE = sWHERE & " AND ProcessedDate >= " & SQLQuotes(daPostStart, DBType.DBDateTime) & " AND ProcessedDate < " & SQLQuotes(daPostEnd.AddDays(1), DBType.DBDateTime)
        ElseIf Not sPE = "" Then
            sWHERE = sWHERE & " AND ProcessedDate < " & SQLQuotes(daPostEnd.AddDays(1), DBType.DBDateTime)
        ElseIf Not sPS = "" Then
            sWHERE = sWHERE & " AND ProcessedDate >= " & SQLQuotes(daPostStart, DBType.DBDateTime)
        End If

        If Not vFacType = "" Then
            sWHERE = sWHERE & " AND FacilityType = " & SQLQuotes(vFacType, DBType.DBStringN)
        End If

        If Len(vFac) > 0 Then
            sWHERE = sWHERE & " AND F.Facility LIKE " & SQLQuotes("%" & vFac & "%", DBType.DBStringN)
        End If

        If Len(sBookTitle) > 0 Then
            sWHERE = sWHERE & " AND B.BookingTitle LIKE " & SQLQuotes("%" & sBookTitle & "%", DBType.DBStringN)
        End If

        If Not sStatus = "" Then
            Dim sStatSQL As String = ""
            ' S holds status codes separated by "|". For example, "A|C" builds " OR ApprovalStatus
            ' = … OR ApprovalStatus = …". An empty segment, as in "A|", still adds a comparison.
            For Each item As String In sStatus.Split("|"c)
                Dim stat As String = item
                sStatSQL = sStatSQL & " OR ApprovalStatus = " & SQLQuotes(stat, DBType.DBStringN)
            Next
            ' Mid is 1-based, so starting at position 5 strips the leading " OR " (four
            ' characters) from the first term before the list is wrapped in parentheses.
            sWHERE = sWHERE & " AND (" & Mid(sStatSQL, 5) & ")"
        End If


        'Build SQL
        sSQL = ""
        ' The INNER JOINs keep only bookings whose status, notification status and users have
        ' matching rows. A status code outside N, A, C and D gives a NULL in the Status column.
        sSQL = "SELECT " &
                "F.Facility," &
                " DateFrom, DateTo," &
                " PR.DisplayName AS [Requestor]," &
                "RequestDate AS [Requested On], " &
                "B.BookingTitle AS [Booking Title]," &
                "ISNULL(LKP.Description,B.Purpose) AS [Purpose]," &
                " B.SeatingCapacity AS [Seating Capacity]," &
                " B.RequestComments AS [Remarks]," &
                " B.EquipmentRequest AS [Equipment Request]," &
                " CASE WHEN B.ApprovalStatus='N' THEN 'No-Show' WHEN B.ApprovalStatus='A' THEN 'Approved' WHEN B.ApprovalStatus='C' THEN 'Cancelled' WHEN B.ApprovalStatus='D' THEN 'Rejected' END AS [Status]," &
                " B.Comments AS [Admin Remarks]" &
                " FROM " &
                "tblFAFacilityBooking B" &
                " LEFT JOIN tblFAFacilities F ON B.FacilityID=F.FacilityID" &
                " INNER JOIN vwCtcPRoles PR ON B.RequestedBy=PR.LoginID" &
                " INNER JOIN tblFALookup LKS ON B.ApprovalStatus = LKS.LookupKey AND LKS.LookupCat = 'FBStatus'" &
                " LEFT JOIN tblFALookup LKP ON ISNULL(B.Purpose,'')=LKP.LookupKey AND LKP.LookupCat='BKPurpose'" &
                " INNER JOIN vwFASecLogins RQ ON B.RequestedBy = RQ.LoginID" &
                " INNER JOIN vwFASecLogins LMB ON ISNULL(B.ModifiedBy,B.CreatedBy) = LMB.LoginID" &
                " INNER JOIN tblFALookup LKN ON LKN.LookupKey = B.NotificationStatus AND LKN.LookupCat = 'NOTSTAT'" &
                " WHERE B.BookingType IN ('B','M')" & sWHERE

        ModuleLog(sSQL)

        'Get datatable for reporting
        Dim dt As DataTable = Nothing
        ExecSQLDR(sSQL, dt)
        ' If no table comes back, nothing is written to the response.
        If Not dt Is Nothing Then
            Dim sFileName As String = NZStr(context.Request.QueryString("FN"), "")
            If Len(sFileName) = 0 Then
                sFileName = "BookStatusRpt"
            End If
            ' The extension comparison is case-sensitive, so a name ending in ".XLSX" gets ".xlsx"
            ' appended again.
            If Path.GetExtension(sFileName) <> ".xlsx" Then
                sFileName = sFileName & ".xlsx"
            End If
            SendXLSX(dt, sFileName)

        End If
    End Sub
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False tells ASP.NET not to reuse one instance of this handler across requests.
            Return False
        End Get
    End Property


End Class
