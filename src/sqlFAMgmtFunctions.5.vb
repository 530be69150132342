' Administers facility bookings: it approves, denies or reassigns them through stored procedures,
' checks a time slot for clashes with approved (and optionally pending) bookings of the same
' facility, reads booking and facility flags, and emails requestors a summary of bookings whose
' notification is pending. The admin update functions first call IsFacBookAdmin and FacBookNotOver
' to validate the request, then build an EXEC batch and read the Success column from its single
' result row. A booking's NotificationStatus moves from 'P' to 'S' once the requestor's email
' contact is created, or to 'X' when an administrator cancels it. HavePendingNotification and the
' sender both limit bookings to facilities whose AdminTarget matches the current login. Functions
' that open their own connection or run the procedures use On Error, so failures come back as
' False or Nothing, with a message in ResultMsg where there is one, not as exceptions.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports FacAssetMgmt2.modData
Imports IGWebAppSecure.Main
Imports BizCubeMain.modMain
Imports iContact.iContact


Partial Public Module sqlFAMgmtFunctions


    ''' <summary>
    ''' Any text in ResultMsg halts the call before SQL runs, so callers must pass it in empty.
    ''' Otherwise the result is the Success flag the procedure returns.
    ''' </summary>
    Public Function AdminUpdateFacBookStatus(ByVal FacilityBookingID As Integer, ByVal ApprovalStatus As String, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Boolean

        'Updates Facility Booking Status to either Approve or Deny

        On Error GoTo ProcError

        Dim blnAdmin As Boolean
        Dim strSQL As String
        Dim dt As DataTable

        ' Admins skip the past-booking check below; everyone else may only change bookings that
        ' have not yet ended.
        blnAdmin = IsFacBookAdmin(FacilityBookingID)

        'Admin is allowed to update statuses to fix mistake and to allow edit?
        'Administrator cannot approve/reject bookings that are in the past (admin cannot, but facility owner can)
        strSQL = ""
        ' Booking IDs of zero or less are rejected as invalid input.
        If FacilityBookingID <= 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not blnAdmin And Not FacBookNotOver(FacilityBookingID) Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        ' This Select runs even after a validation failure. With a valid status the SQL is built
        ' but never executed; with an unknown status this message replaces any earlier one.
        Select Case ApprovalStatus
            Case "A"
                ' The batch declares the procedure's output variables, passes booking ID, current
                ' login and quoted comments, then SELECTs the outputs so they come back as one row
                ' in dt.
                strSQL = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" & _
                    "EXEC [dbo].[spFA_FacBooking_Approve] " & _
                    NZInt(FacilityBookingID, 0) & "," & _
                    NZInt(GetCurrentLoginID, 0) & "," & _
                    SQLQuotes(Comments, DBType.DBStringN) & "," &
                    "@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
            ' Same batch shape as the approve case, calling the reject procedure instead.
            Case "D"
                strSQL = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" & _
                    "EXEC [dbo].[spFA_FacBooking_Reject] " & _
                    NZInt(FacilityBookingID, 0) & "," & _
                    NZInt(GetCurrentLoginID, 0) & "," & _
                    SQLQuotes(Comments, DBType.DBStringN) & "," &
                    "@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
            Case Else
                ResultMsg = "Unrecognised Approval Status - Administrator should only update status to Approved or Denied"
        End Select

        If Len(ResultMsg) > 0 Then Return False

        dt = Nothing
        ' Runs the batch and fills dt with the Success/ReturnMsg row.
        ExecSQLDR(strSQL, dt, 240)

        ' A NULL Success becomes 0 and so False; if dt has no row, the indexing raises an error
        ' and control jumps to ProcError.
        Return NZInt(dt.Rows(0)("Success"), 0) <> 0

' Reached on any runtime error, e.g. a failed query. The error number and description are returned
' in ResultMsg.
ProcError:
        ResultMsg = Err.Number & vbNewLine & Err.Description
        Return False


    End Function


    ''' <summary>
    ''' Uses the same validation as AdminUpdateFacBookStatus. The status checked is the one the
    ''' caller passes in, not one read from the database, and only 'P' (pending) leads to the assign
    ''' procedure.
    ''' </summary>
    Public Function AdminAssignFac(ByVal FacilityBookingID As Integer, ByVal FacStatus As String, ByVal FacID As Integer, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Boolean

        'Reassigns a pending facility booking to the facility FacID

        On Error GoTo ProcError

        Dim blnAdmin As Boolean
        Dim strSQL As String
        Dim dt As DataTable

        blnAdmin = IsFacBookAdmin(FacilityBookingID)

        'Admin is allowed to update statuses to fix mistake and to allow edit?
        'Administrator cannot approve/reject bookings that are in the past (admin cannot, but facility owner can)
        strSQL = ""
        If FacilityBookingID <= 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not blnAdmin And Not FacBookNotOver(FacilityBookingID) Then
            ResultMsg = "Cannot assign bookings that have fully passed"
        End If

        ' Callers can obtain the stored status with GetFacBookStatus and pass it here.
        Select Case FacStatus
            Case "P"
                ' The procedure receives the booking, the current login and the target facility
                ' FacID.
                strSQL = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" & _
                    "EXEC [dbo].[spFA_FacBooking_Assign] " & _
                    NZInt(FacilityBookingID, 0) & "," & _
                    NZInt(GetCurrentLoginID, 0) & "," & _
                    NZInt(FacID, 0) & "," & _
                    "@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
            Case Else
                ResultMsg = "Cannot assign bookings"
        End Select

        If Len(ResultMsg) > 0 Then Return False

        dt = Nothing
        ExecSQLDR(strSQL, dt, 240)

        Return NZInt(dt.Rows(0)("Success"), 0) <> 0

ProcError:
        ResultMsg = Err.Number & vbNewLine & Err.Description
        Return False

    End Function

    ''' <summary>
    ''' Self-join. The unaliased table is the booking being checked and alias _1 stands for every
    ''' other approved booking of the same facility. Two ranges overlap when each starts before the
    ''' other ends: checked 10:00-11:00 against 11:00-12:00 fails 11:00 &gt; 11:00, so bookings that
    ''' only touch do not clash. Because the WHERE filters on the unaliased table, only rows that
    ''' matched the join are returned.
    ''' </summary>
    Public Function CheckFacBookSlot(ByVal FacilityBookingID As Integer, Optional ByRef ResultMsg As String = "") As Boolean
        On Error GoTo procError

        ' blnFound stays False until the first clash, so no newline comes before the first entry.
        Dim blnFound As Boolean
        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim strSQL As String

        cn = New SqlClient.SqlConnection(ConnStr)

        'Compare with all other approved bookings of the same facility, except for the same booking
        strSQL = "SELECT tblFAFacilityBooking_1.FacilityBookingID, tblFAFacilityBooking_1.DateFrom, tblFAFacilityBooking_1.DateTo, " & _
            "tblSecLogins.DispName, tblFAFacilityBooking_1.ApprovalStatus" & _
            " FROM tblFAFacilityBooking" & _
            " RIGHT OUTER JOIN tblFAFacilityBooking tblFAFacilityBooking_1" & _
            " ON tblFAFacilityBooking.DateFrom < tblFAFacilityBooking_1.DateTo" & _
            " AND tblFAFacilityBooking.DateTo > tblFAFacilityBooking_1.DateFrom" & _
            " AND tblFAFacilityBooking.FacilityID = tblFAFacilityBooking_1.FacilityID" & _
            " LEFT OUTER JOIN tblSecLogins ON tblFAFacilityBooking_1.RequestedBy = tblSecLogins.LoginID" & _
            " WHERE (tblFAFacilityBooking.FacilityBookingID=" & FacilityBookingID & ")" & _
            " AND (tblFAFacilityBooking_1.FacilityBookingID<>" & FacilityBookingID & ")" & _
            " AND (tblFAFacilityBooking_1.ApprovalStatus = 'A')"
        cm = New SqlClient.SqlCommand(strSQL, cn)

        cn.Open()
        dr = cm.ExecuteReader

        While dr.Read
            ResultMsg = IIf(blnFound, ResultMsg & vbNewLine, "") & _
                "BookingID: " & dr("FacilityBookingID") & " booked by: " & NZStr(dr("DispName")) & " for period: " & NZStr(dr("DateFrom")) & " - " & NZStr(dr("DateTo"))
            blnFound = True
        End While

        dr.Close()
        cn.Close()

        ' The header line is added only when at least one clash was listed.
        If Len(ResultMsg) > 0 Then
            ResultMsg = "BookingID: " & FacilityBookingID & " clashes with the following other bookings - " & vbNewLine & ResultMsg
        End If

        ' True means no clashes. Text already in ResultMsg on entry also gives False.
        CheckFacBookSlot = (Len(ResultMsg) = 0)

procExit:
        dr = Nothing
        cm = Nothing
        cn = Nothing

        Exit Function

' Closes the reader and connection if they were opened, then shares procExit's cleanup.
ProcError:
        ResultMsg = Err.Number & vbNewLine & Err.Description
        If Not dr Is Nothing Then dr.Close()
        If Not cn Is Nothing Then cn.Close()
        CheckFacBookSlot = False
        GoTo procExit

    End Function

    ''' <summary>
    ''' Checks a proposed period rather than a stored booking. Pass the booking's own ID as
    ''' ExclFacilityBookingID when re-checking an existing booking, so it is not reported as
    ''' clashing with itself.
    ''' </summary>
    Public Function CheckFacBookSlot(ByVal FacilityID As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, Optional ByVal ExclFacilityBookingID As Integer = 0, Optional ByRef ResultMsg As String = "", Optional ByVal IncludePendingBooking As Boolean = False) As Boolean
        On Error GoTo procError

        Dim blnFound As Boolean
        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim strSQL As String
        Dim strStatus As String

        cn = New SqlClient.SqlConnection(ConnStr)

        ' Uses the same overlap rule as the other overload. The status list becomes IN ('A') or,
        ' with IncludePendingBooking, IN ('A','P'). The dates are bound as parameters; the IDs are
        ' concatenated.
        strSQL = "SELECT tblFAFacilityBooking.FacilityBookingID, tblFAFacilityBooking.DateFrom, tblFAFacilityBooking.DateTo, " & _
                "tblFAFacilityBooking.ApprovalStatus, tblSecLogins.DispName " & _
                "FROM tblFAFacilityBooking LEFT OUTER JOIN tblSecLogins ON tblFAFacilityBooking.RequestedBy = tblSecLogins.LoginID " & _
                "WHERE (DateFrom<@dtTo) AND (DateTo>@dtFrom) AND (ApprovalStatus IN ('A'" & IIf(IncludePendingBooking, ",'P'", "") & ")) AND (FacilityID=" & FacilityID & ") AND (FacilityBookingID<>" & ExclFacilityBookingID & ")"

        cm = New SqlClient.SqlCommand(strSQL, cn)
        cm.Parameters.Add(New SqlClient.SqlParameter("@dtTo", DateTo))
        cm.Parameters.Add(New SqlClient.SqlParameter("@dtFrom", DateFrom))

        cn.Open()
        dr = cm.ExecuteReader

        While dr.Read
            ' Gives each clash a label for its status. Other codes cannot appear given the IN
            ' filter, but they would get an empty label.
            Select Case UCase(NZStr(dr("ApprovalStatus")))
                Case "A"
                    strStatus = "booked"
                Case "P"
                    strStatus = "pending booking"
                Case Else
                    strStatus = ""
            End Select
            ResultMsg = IIf(blnFound, ResultMsg & vbNewLine, "") & _
                                   "BookingID: " & dr("FacilityBookingID") & ", " & strStatus & " By: " & NZStr(dr("DispName")) & ", Period: " & NZStr(dr("DateFrom")) & " - " & NZStr(dr("DateTo"))
            blnFound = True
        End While

        dr.Close()
        cn.Close()

        ' Unlike the other overload, no header line is added; True means nothing overlapped.
        CheckFacBookSlot = (Len(ResultMsg) = 0)

procExit:
        dr = Nothing
        cm = Nothing
        cn = Nothing

        Exit Function

ProcError:
        ResultMsg = Err.Number & vbNewLine & Err.Description
        If Not dr Is Nothing Then dr.Close()
        If Not cn Is Nothing Then cn.Close()
        CheckFacBookSlot = False
        GoTo procExit

    End Function

    ''' <summary>
    ''' Returns Nothing when the booking does not exist or an error occurs. With LongName, codes not
    ''' listed below are returned unchanged.
    ''' </summary>
    Public Function GetFacBookStatus(ByVal FacilityBookingID As Integer, Optional ByVal LongName As Boolean = False) As String
        'Get the status of the facility booking request, if LongName = true; convert to the longer description
        On Error GoTo procError

        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim strSQL As String

        ' Nothing is the result if the reader finds no row; it matches none of the long-name
        ' cases.
        GetFacBookStatus = Nothing

        cn = New SqlClient.SqlConnection(ConnStr)

        strSQL = "SELECT ApprovalStatus" & _
            " FROM tblFAFacilityBooking" & _
            " WHERE (FacilityBookingID=" & FacilityBookingID & ")"
        cm = New SqlClient.SqlCommand(strSQL, cn)

        cn.Open()
        dr = cm.ExecuteReader

        If dr.Read Then
            GetFacBookStatus = NZStr(dr("ApprovalStatus"))
        End If

        dr.Close()
        cn.Close()

        If LongName Then
            Select Case GetFacBookStatus
                Case "A"
                    GetFacBookStatus = "Approved"
                Case "D"
                    GetFacBookStatus = "Denied"
                Case "P"
                    GetFacBookStatus = "Pending"
                Case "C"
                    GetFacBookStatus = "Cancelled"
                Case "L"
                    GetFacBookStatus = "Layout/Planning"
            End Select
        End If

procExit:
        dr = Nothing
        cm = Nothing
        cn = Nothing

        Exit Function

' Errors are swallowed; the caller sees whatever value was set before the failure, usually
' Nothing.
procError:
        If Not dr Is Nothing Then dr.Close()
        If Not cn Is Nothing Then cn.Close()
        GoTo procExit

    End Function

    ''' <summary>
    ''' A missing row or NULL column yields an empty string.
    ''' </summary>
    Public Function GetFacBookNotificationStatus(ByVal FacilityBookingID As Integer) As String
        'Get the NotificationStatus field for the given Facility Booking
        Dim strSQL = "SELECT NotificationStatus FROM tblFAFacilityBooking WHERE FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)
        GetFacBookNotificationStatus = NZStr(ExecSQLScalar(strSQL, 240), "")
    End Function

    ''' <summary>
    ''' The query returns the booking ID only when DateTo is later than the database server's
    ''' GETDATE(), so the server clock decides.
    ''' </summary>
    Friend Function FacBookNotOver(ByVal FacilityBookingID As Integer) As Boolean
        'Returns True if the booking ends after the current time

        On Error GoTo procError

        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim strSQL As String

        cn = New SqlClient.SqlConnection(ConnStr)

        strSQL = "SELECT FacilityBookingID" & _
            " FROM tblFAFacilityBooking" & _
            " WHERE (FacilityBookingID=" & FacilityBookingID & ")" & _
            " AND (DateTo>GETDATE())"
        cm = New SqlClient.SqlCommand(strSQL, cn)

        cn.Open()

        ' With no matching row the scalar is Nothing, the comparison is False and the function
        ' keeps its default False; errors also leave False.
        If cm.ExecuteScalar > 0 Then
            FacBookNotOver = True
        End If

        cn.Close()

procExit:
        cm = Nothing
        cn = Nothing

        Exit Function

procError:
        If Not cn Is Nothing Then cn.Close()
        GoTo procExit

    End Function

    ''' <summary>
    ''' Reads the CanAssign flag of the facility that owns the booking. A missing booking or an
    ''' error gives False.
    ''' </summary>
    Friend Function CanAssignFac(ByVal FacilityBookingID As Integer) As Boolean
        On Error GoTo procError

        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim strSQL As String

        cn = New SqlClient.SqlConnection(ConnStr)

        strSQL = "SELECT tblFAFacilities.CanAssign" & _
            " FROM tblFAFacilities" & _
            " INNER JOIN tblFAFacilityBooking" & _
            " ON tblFAFacilities.FacilityID = tblFAFacilityBooking.FacilityID" & _
            " WHERE tblFAFacilityBooking.FacilityBookingID=" & FacilityBookingID

        cm = New SqlClient.SqlCommand(strSQL, cn)

        cn.Open()

        'Return TRUE if val=1, return FALSE if val=0 or NULL
        CanAssignFac = (cm.ExecuteScalar = 1)

        cn.Close()

procExit:
        cm = Nothing
        cn = Nothing

        Exit Function

procError:
        If Not cn Is Nothing Then cn.Close()
        GoTo procExit
    End Function

    ''' <summary>
    ''' Reads the facility's AutoApprove flag; an unknown FacilityID or an error gives False.
    ''' </summary>
    Friend Function IsAutoApproveFac(ByVal FacilityID As Integer) As Boolean
        On Error GoTo procError

        Dim cn As SqlClient.SqlConnection
        Dim cm As SqlClient.SqlCommand
        Dim strSQL As String

        cn = New SqlClient.SqlConnection(ConnStr)

        strSQL = "SELECT AutoApprove" &
            " FROM tblFAFacilities WHERE FacilityID=" & FacilityID

        cm = New SqlClient.SqlCommand(strSQL, cn)

        cn.Open()

        'Return TRUE if val=1, return FALSE if val=0 or NULL
        IsAutoApproveFac = (cm.ExecuteScalar = 1)

        cn.Close()

procExit:
        cm = Nothing
        cn = Nothing

        Exit Function

procError:
        If Not cn Is Nothing Then cn.Close()
        GoTo procExit
    End Function

    ''' <summary>
    ''' Only a stored value of exactly 1 counts; NULL and a missing facility give False.
    ''' </summary>
    Friend Function IsAutoBookingNotification(ByVal FacilityID As Integer) As Boolean
        'Returns true if status should be set to Pending to trigger automated notification
        Dim strSQL = "SELECT BookingNotification FROM tblFAFacilities WHERE FacilityID = " & SQLQuotes(FacilityID, DBType.DBNumeric)
        IsAutoBookingNotification = NZInt(ExecSQLScalar(strSQL, 240), 0) = 1
    End Function

    ''' <summary>
    ''' The current login's recipient condition is appended to the join's ON clause, so only
    ''' facilities this user administers are considered. TOP 1 makes this an existence test.
    ''' </summary>
    Friend Function HavePendingNotification() As Boolean
        'Returns true if there are booking notifications for any of the facilities that the current user is an admin for.
        Dim strSQL = "SELECT TOP 1 FacilityBookingID FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON F.FacilityID = FB.FacilityID AND " _
            & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "F.AdminTarget") _
            & " WHERE NotificationStatus = 'P'"
        HavePendingNotification = NZInt(ExecSQLScalar(strSQL, 240), 0) > 0
    End Function

    ''' <summary>
    ''' Returns 0 when the booking is missing or RequestedBy is NULL.
    ''' </summary>
    Friend Function GetBookingRequestorID(ByVal FacilityBookingID As Object) As Integer
        Dim strSQL = "SELECT RequestedBy FROM tblFAFacilityBooking WHERE FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)
        GetBookingRequestorID = NZInt(ExecSQLScalar(strSQL, 240), 0)
    End Function

    ''' <summary>
    ''' Sends one email per requestor, listing all their pending-notification bookings from
    ''' facilities the current login administers, and marks those bookings as sent.
    ''' </summary>
    Friend Sub _SendBookingNotification_ToRequestor(ByRef strError As String)
        'Email all requestors with outstanding booking notifications and update status.
        Dim strTNCs As String = GetFileTextAndProcessTokens("FacAssetMgmt\FacBookingTNC.txt", {}, {})
        Dim strSQL As String
        Dim dt As DataTable
        Dim dt_new As DataTable
        Dim grid As DataGrid
        Dim dr_new As DataRow
        Dim strBookingIDs As String
        Dim intRowCount As Integer
        Dim sw As StringWriter
        Dim hw As HtmlTextWriter

        Dim dtFrom As Date
        Dim dtTo As Date
        Dim iRequestorID As Integer
        Dim dtNow As String
        Dim msg As String
        Dim dr As DataRow

        strSQL = "SELECT RequestedBy, DateFrom, DateTo, Venue, Status, Comments, BookingTitle, FacilityBookingID FROM vwFAFacBookingNotifications" _
            & " WHERE " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "AdminTarget") _
            & " AND NotificationStatus = 'P' ORDER BY RequestedBy"
        dt = Nothing
        ' Nonzero when the view returned rows; otherwise only an error note is appended.
        If ExecSQLDR(strSQL, dt, 240) > 0 Then
            'Values: Bookings (Bookings for Facilities owned by Current User'
            'Group list of facilities within tblFAFacilityBooking by "RequestedBy"
            'Subject: Booking status update notification'

            dt_new = New DataTable
            ' These column names become the header row of the HTML table rendered into the email.
            dt_new.Columns.Add("Date")
            dt_new.Columns.Add("Time")
            dt_new.Columns.Add("Booking Title")
            dt_new.Columns.Add("Venue")
            dt_new.Columns.Add("Status")
            dt_new.Columns.Add("Facility Admin Comments")

            intRowCount = 0
            ' One timestamp is shared by every contact created in this run.
            dtNow = Format(Now(), "d MMM yyyy HH:mm:ss")

            ' intRowCount is the index of the first row of the next requestor. Because dt is
            ' ordered by RequestedBy, the next group starts exactly that many rows in: rows for
            ' requestors 5,5,9 give a group of 2 starting at 0, then a group of 1 starting at 2,
            ' then 3 ends the loop.
            Do
                'Select all bookings for same requestor
                iRequestorID = NZInt(dt.Rows(intRowCount)("RequestedBy"))
                msg = ""
                dt_new.Clear()
                strBookingIDs = ""

                ' The indexes follow the SELECT column order: 1 DateFrom, 2 DateTo, 3 Venue, 4
                ' Status, 5 Comments, 6 BookingTitle, 7 FacilityBookingID. Rows are sorted by
                ' start and end.
                For Each dr In dt.Select("RequestedBy = " & SQLQuotes(iRequestorID, DBType.DBNumeric), "DateFrom, DateTo")
                    dtFrom = NZDate(dr(1))
                    dtTo = NZDate(dr(2))

                    dr_new = dt_new.NewRow
                    dr_new.BeginEdit()

                    dr_new("Date") = Format(NZDate(dr(1)), "dd MMM yyyy")
                    ' Only times are shown, and Date comes from DateFrom, so a booking spanning
                    ' several days shows its start date with both times.
                    dr_new("Time") = Format(dtFrom, "HH:mm") & " - " & Format(dtTo, "HH:mm")
                    dr_new("Booking Title") = NZStr(dr(6))
                    dr_new("Venue") = NZStr(dr(3))
                    dr_new("Status") = NZStr(dr(4))
                    dr_new("Facility Admin Comments") = NZStr(dr(5))

                    dr_new.EndEdit()

                    dt_new.Rows.Add(dr_new)
                    dr_new = Nothing

                    ' Builds a list with a leading comma, such as ",12,15"; the Mid call below
                    ' strips the first character, leaving "12,15".
                    strBookingIDs = strBookingIDs & "," & NZInt(dr(7))

                Next
                ' Binds the grid to the table and renders it through an HtmlTextWriter into a
                ' string, which fills the {{Bookings}} token.
                grid = New DataGrid
                grid.DataSource = dt_new
                grid.DataBind()
                sw = New StringWriter
                hw = New HtmlTextWriter(sw)

                grid.RenderControl(hw)

                msg = GetFileTextAndProcessTokens("FacAssetMgmt\FacBookingStatusChangeEmail.txt",
                    {"{{DisplayName}}", "{{Bookings}}", "{{BookingTNC}}", "{{LoginLink}}"},
                    {GetDisplayName(iRequestorID),
                    sw.ToString(),
                    strTNCs,
                    AppProtocol & AppIP & AppName & "/Security/Login.aspx"})

                ' The bookings are marked sent only when the contact is created (result > 0). If
                ' it fails, they stay 'P' and are picked up again on the next run, and strError
                ' carries the failure text.
                If CreateSingleContact2(iRequestorID, Nothing, Nothing, Nothing, dtNow, GetDefaultEmailSettings.DefaultFromAddress, "Booking status update notification", msg, "Email", Nothing, Nothing, "O", Nothing, CStr(GetRoleID(iRequestorID, 0)), Nothing, "P", Nothing, True, 0, Nothing, Nothing, Nothing, Nothing, Nothing, "Default", strError) > 0 Then
                    'Set these to "Sent" status
                    strSQL = "UPDATE tblFAFacilityBooking SET NotificationStatus = 'S'" _
                        & " WHERE NotificationStatus = 'P'" _
                        & " AND FacilityBookingID IN (" & Mid(strBookingIDs, 2) & ")"
                    ExecSQLNonQuery(strSQL, 240)
                End If

                ' Advances past this requestor's rows to the first row of the next requestor.
                intRowCount = intRowCount + dt_new.Rows.Count

                sw = Nothing
                hw = Nothing
                grid = Nothing

            Loop While intRowCount < dt.Rows.Count

            dt_new = Nothing

        Else
            ' Messages are appended with <br>, so strError can collect several lines.
            strError &= "No pending notification to send." & "<br>"
        End If

    End Sub

    ''' <summary>
    ''' Succeeds only when exactly one row changes from 'P' to 'X'. A booking that is missing,
    ''' already sent or already cancelled returns False and sets strError.
    ''' </summary>
    Friend Function _CancelSendBookingNotification_ToRequestor(ByVal FacilityBookingID As Integer, Optional ByRef strError As String = Nothing) As Boolean
        'Cancel all booking notifications for a particular FacilityBookingID (by Facility Administrator).
        Dim strSQL = "UPDATE tblFAFacilityBooking SET NotificationStatus = 'X'" _
            & " WHERE NotificationStatus = 'P'" _
            & " AND FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)
        _CancelSendBookingNotification_ToRequestor = (ExecSQLNonQuery(strSQL, 240) = 1)
        If Not _CancelSendBookingNotification_ToRequestor Then
            strError = "Unable to cancel booking " & FacilityBookingID & " email notification as not in pending status."
        End If
    End Function

End Module
