' Creates, amends, deletes and changes the status of facility bookings by building SQL against
' tblFAFacilityBooking. The create and update paths follow the same sequence. They validate the
' dates and facility, and refuse non-admins a booking whose DateTo is already past. They then
' assemble column and value text with AddInsertField or AddUpdField, and run it through
' ExecSQLScalar or ExecSQLNonQuery. A successful write is followed by auto-approval or admin
' notification, as the facility is set, and then a requestor notification. Outcomes travel back
' through a ByRef ResultMsg, so a caller that passes in non-empty text makes the validated
' functions stop before writing.
Imports System.Data.SqlClient
Imports IGWebAppSecure.Main

Partial Public Module sqlFAMgmtFunctions

#Region "Facility Booking Functions"

    ''' <summary>
    ''' Inserts one booking and returns its new FacilityBookingID, or -1 when validation, the insert
    ''' or a later step fails.
    ''' </summary>
    Function AddNewFacBookReq3(ByVal FacilityID As Integer, _
                              ByVal DateFrom As Date, _
                              ByVal DateTo As Date, _
                              ByVal RequestDate As Date, _
                              Optional ByVal RequestedBy As Integer = -1, _
                              Optional ByVal RequestComments As String = "", _
                              Optional ByVal NotificationStatus As String = "N", _
                              Optional ByVal BookingTitle As String = "", _
                              Optional ByVal RoomType As String = "", _
                              Optional ByVal SeatingCapacity As String = "", _
                              Optional ByVal Purpose As String = "", _
                              Optional ByVal EquipmentRequest As String = "", _
                              Optional ByVal SetupTime As Integer = 0, _
                              Optional ByVal TeardownTime As Integer = 0, _
                              Optional ByVal BookingType As String = "", _
                              Optional ByVal Area As String = "", _
                              Optional ByRef ResultMsg As String = "") As Integer

        Dim strSQL As String
        Dim InsertFieldList As String
        Dim InsertDataList As String

        On Error GoTo Err_Handler
        ' Set first so every early Exit Function reports -1.
        AddNewFacBookReq3 = -1

        strSQL = ""
        ' Comparing a Date with Nothing tests for Date.MinValue, i.e. an unset date. Only facility
        ' admins may create a booking whose end is now or earlier.
        If DateFrom = Nothing Or DateTo = Nothing Or FacilityID < 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not IsFacilityAdmin(FacilityID) And DateTo <= Now() Then
            ResultMsg = "Cannot make bookings that have fully passed"
        End If
        ' ResultMsg is ByRef, so text already present on entry also ends the call here with -1.
        If Len(ResultMsg) > 0 Then Exit Function

        If DateFrom = Nothing Or DateTo = Nothing Then
            Exit Function
        End If

        InsertFieldList = Nothing
        InsertDataList = Nothing
        strSQL = Nothing

        ' Each call appends a column name to the first list and its quoted value to the second, so
        ' the two lists stay paired by position.
        AddInsertField(InsertFieldList, InsertDataList, FacilityID, "FacilityID", DBType.DBNumeric)
        AddInsertField(InsertFieldList, InsertDataList, DateFrom, "DateFrom", DBType.DBDateTime)
        AddInsertField(InsertFieldList, InsertDataList, DateTo, "DateTo", DBType.DBDateTime)
        AddInsertField(InsertFieldList, InsertDataList, RequestDate, "RequestDate", DBType.DBDateTime)
        ' Zero or negative RequestedBy falls back to the logged-in user.
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        AddInsertField(InsertFieldList, InsertDataList, RequestedBy, "RequestedBy", DBType.DBNumeric)
        AddInsertField(InsertFieldList, InsertDataList, RequestComments, "RequestComments", DBType.DBStringN)

        ' New rows always start with NotificationStatus 'N'.
        AddInsertField(InsertFieldList, InsertDataList, "N", "NotificationStatus", DBType.DBStringN)

        AddInsertField(InsertFieldList, InsertDataList, BookingTitle, "BookingTitle", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, RoomType, "RoomType", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, SeatingCapacity, "SeatingCapacity", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, Purpose, "Purpose", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, EquipmentRequest, "EquipmentRequest", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, SetupTime, "SetupTime", DBType.DBNumeric)
        AddInsertField(InsertFieldList, InsertDataList, TeardownTime, "TeardownTime", DBType.DBNumeric)
        AddInsertField(InsertFieldList, InsertDataList, BookingType, "BookingType", DBType.DBStringN)
        AddInsertField(InsertFieldList, InsertDataList, Area, "Area", DBType.DBStringN)

        ' The batch returns SCOPE_IDENTITY(), the identity of the row this insert just created, as
        ' a one-column result for ExecSQLScalar.
        strSQL = "INSERT INTO tblFAFacilityBooking (" & InsertFieldList & ") VALUES(" & InsertDataList & ");SELECT SCOPE_IDENTITY() AS FacilityBookingID"

        ModuleLog("zzz AddNewFacBookReq3 strSQL:" & strSQL, SeverityLvl.DebugInfo)
        ' NZInt turns a null or missing result into 0, which the check below treats as failure.
        AddNewFacBookReq3 = NZInt(ExecSQLScalar(strSQL), 0)
        ModuleLog("zzz AddNewFacBookReq3:" & AddNewFacBookReq3, SeverityLvl.DebugInfo)

        If AddNewFacBookReq3 > 0 Then
            ' Auto-approve facilities move the booking straight to 'A'. Otherwise the admin is
            ' notified only if the facility has automatic booking notification on. Messages from
            ' these calls accumulate in ResultMsg.
            If IsAutoApproveFac(FacilityID) Then
                AdminUpdateFacBookStatus(AddNewFacBookReq3, "A", , ResultMsg)
            ElseIf IsAutoBookingNotification(FacilityID) Then
                _SendBookingNotification(NotificationType.NotifyAdmin, AddNewFacBookReq3, ResultMsg)
            End If

            ' The requestor is notified on every successful insert, whichever branch ran above.
            _SendBookingNotification(NotificationType.NotifyRequestor, AddNewFacBookReq3, ResultMsg)
        Else
            ResultMsg = ResultMsg & "Error saving booking request.<br>"
            GoTo Err_Handler
        End If

        Exit Function

Err_Handler:

        ' A CRLF is inserted only when ResultMsg already holds text. The combined message is
        ' logged at urgent severity.
        ResultMsg = ResultMsg & IIf(Len(ResultMsg) > 0, vbCrLf, "") & "Err " & Err.Number & " in AddNewFacBookReq3: " & Err.Description
        ModuleLog(ResultMsg, SeverityLvl.ErrorNotifyUrgent)

        AddNewFacBookReq3 = -1
    End Function

    ''' <summary>
    ''' Creates a weekly series of bookings on one weekday between DateFrom and DateTo, all sharing
    ''' a new CaseID. Returns that CaseID, or 0, the Integer default, on any failure or rejected
    ''' input.
    ''' </summary>
    Public Function AddNewMultiFacBookReq(ByVal FacilityID As Integer, _
                              ByVal DateFrom As Date, _
                              ByVal DateTo As Date, _
                              ByVal DayOfWeek As Integer, _
                              ByVal RequestDate As Date, _
                              Optional ByVal RequestedBy As Integer = -1, _
                              Optional ByVal RequestComments As String = "", _
                              Optional ByVal NotificationStatus As String = "N", _
                              Optional ByRef UDBookingFields As Hashtable = Nothing, _
                              Optional ByRef ResultMsg As String = "") As Integer

        Dim strSQL As String
        Dim strInitSQL As String
        Dim InsertFieldList As String
        Dim RetVal As Integer
        Dim ErrCount As Integer
        Dim intDateDiff As Integer
        Dim NewDateFrom As Date
        Dim RecorrectBkngCaseID As Integer
        Dim FirstSql As Boolean = True

        If DateFrom = Nothing Or DateTo = Nothing Or FacilityID < 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not IsFacilityAdmin(FacilityID) And DateTo <= Now() Then
            ResultMsg = "Cannot make bookings that have fully passed"
        End If
        If Len(ResultMsg) > 0 Then Exit Function

        If DateFrom = Nothing Or DateTo = Nothing Then
            Exit Function
        End If

        strSQL = Nothing
        InsertFieldList = Nothing
        strInitSQL = Nothing

        ' Days from DateFrom forward to the requested weekday, 0 to 6, using Weekday's Sunday=1
        ' numbering. For a Wednesday (4) start and Friday (6): (6-4+7) Mod 7 = 2; for Monday (2):
        ' (2-4+7) Mod 7 = 5.
        intDateDiff = ((DayOfWeek - Weekday(DateFrom)) + 7) Mod 7
        ' DateDiff counts midnight crossings, so this is DateTo's time of day placed on DateFrom's
        ' calendar day. For a 09:00 start and an end 28 days later at 11:00, NewDateFrom is the
        ' start day at 11:00, and each row covers 09:00 to 11:00.
        NewDateFrom = DateAdd(DateInterval.Day, -DateDiff(DateInterval.Day, DateFrom, DateTo), DateTo)

        ' One row per week. The upper bound is the whole-day span from DateFrom to DateTo less the
        ' offset to the first requested weekday, fixed when the loop starts.
        For iDay As Integer = 0 To DateDiff(DateInterval.Day, DateFrom, DateTo) - intDateDiff Step 7
            strInitSQL = ""
            strSQL = ""
            InsertFieldList = ""

            ' Until one insert succeeds, each pass goes back to week 0 and takes a fresh CaseID. A
            ' failed first week is thus retried, provided the loop bound still allows another
            ' step.
            If FirstSql = True Then
                iDay = 0
                ' The next CaseID is one above the current highest, or 1 for an empty table.
                RecorrectBkngCaseID = NZInt(ExecSQLScalar("SELECT TOP 1 CaseID FROM tblFAFacilityBooking ORDER BY CaseID Desc"), 0) + 1
                ' Only the first week's insert is guarded. If another row already holds this
                ' CaseID, that insert writes nothing.
                strInitSQL = "IF NOT EXISTS (SELECT CaseID FROM tblFAFacilityBooking WHERE CaseID = " & SQLQuotes(RecorrectBkngCaseID, DBType.DBNumeric) & ") "
            End If

            AddInsertField(strSQL, InsertFieldList, FacilityID, "FacilityID", DBType.DBNumeric)
            ' Start and end are shifted by the same day count. With the example above, the offset
            ' is 2 and the bound is 26, so iDay takes 0, 7, 14 and 21. That gives four Friday
            ' rows, each keeping DateFrom's and DateTo's times.
            AddInsertField(strSQL, InsertFieldList, DateAdd(DateInterval.Day, iDay + intDateDiff, DateFrom), "DateFrom", DBType.DBDateTime)
            AddInsertField(strSQL, InsertFieldList, DateAdd(DateInterval.Day, iDay + intDateDiff, NewDateFrom), "DateTo", DBType.DBDateTime)
            AddInsertField(strSQL, InsertFieldList, RequestDate, "RequestDate", DBType.DBDateTime)
            If RequestedBy <= 0 Then
                RequestedBy = GetCurrentLoginID()
            End If
            AddInsertField(strSQL, InsertFieldList, RequestedBy, "RequestedBy", DBType.DBNumeric)
            AddInsertField(strSQL, InsertFieldList, RequestComments, "RequestComments", DBType.DBStringN)
            AddInsertField(strSQL, InsertFieldList, "N", "NotificationStatus", DBType.DBStringN)

            ' Adds the caller's extra booking columns from the hashtable to the same pair of
            ' lists.
            AddInsertUserDefineFields(UDBookingFields, strSQL, InsertFieldList)

            AddInsertField(strSQL, InsertFieldList, GetCurrentLoginID(), "CreatedBy", DBType.DBNumeric)
            ' The same CaseID on every row is what ties the series together and is what the
            ' function returns.
            AddInsertField(strSQL, InsertFieldList, RecorrectBkngCaseID, "CaseID", DBType.DBStringN)

            strSQL = strInitSQL & "INSERT INTO tblFAFacilityBooking (" & strSQL & ") VALUES(" & InsertFieldList & ")"

            RetVal = ExecSQLNonQuery(strSQL)
            If RetVal <= 0 Then
                ErrCount = ErrCount + 1
            Else
                ' The first success clears failures left by retried first-week attempts. Later
                ' failures keep counting.
                If FirstSql Then ErrCount = 0
                FirstSql = False
            End If
            ' More than five failures abandon the remaining weeks.
            If ErrCount > 5 Then
                Exit For
            End If
        Next

        ' Any failed insert, other than first-week attempts later retried successfully, returns 0
        ' with ResultMsg set. Success returns the CaseID shared by every row of the series.
        If ErrCount > 0 Then
            ' This path runs no auto-approval and sends no notifications.
            ResultMsg = "Error saving multiple booking request."
        Else
            AddNewMultiFacBookReq = RecorrectBkngCaseID
        End If
    End Function

    ''' <summary>
    ''' Returns the CaseID of a booking, or 0 when the booking does not exist or has no CaseID.
    ''' </summary>
    Public Function GetCaseID(ByVal FacilityBookingID As Object) As Integer
        GetCaseID = NZInt(ExecSQLScalar("SELECT CaseID FROM tblFAFacilityBooking WHERE FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)), 0)
    End Function

    Function UpdateFacBookReq(ByVal FacilityBookingID As Integer, _
                              ByVal FacilityID As Integer, _
                              ByVal DateFrom As Date, _
                              ByVal DateTo As Date, _
                              ByVal RequestDate As Date, _
                              Optional ByVal RequestedBy As Integer = -1, _
                              Optional ByVal RequestComments As String = "", _
                              Optional ByRef ResultMsg As String = "") As Boolean

        'NB: DEPRECATED
        'Nov 2015

        Dim CNN As SqlConnection
        ' Updates a booking with a parameterised command and sets it back to pending 'P'. Returns
        ' True when a row changed.
        Dim CMD As SqlCommand
        Dim strSQL As String

        On Error GoTo Err_Handler

        UpdateFacBookReq = False

        If DateFrom = Nothing Or DateTo = Nothing Or FacilityBookingID <= 0 Or FacilityID < 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not IsFacilityAdmin(FacilityID) And DateTo <= Now() Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        If Len(ResultMsg) > 0 Then Exit Function

        CNN = New SqlConnection(ConnStr)
        ' An unset RequestDate selects the statement that stamps server time. The @RequestDate
        ' parameter is then added only in the other case, matching the placeholders.
        If RequestDate = Nothing Then
            strSQL = "UPDATE tblFAFacilityBooking SET FacilityID=@FacilityID, DateFrom=@DateFrom, DateTo=@DateTo, RequestDate=GETDATE(), RequestedBy=@RequestedBy, RequestComments=@RequestComments, ApprovalStatus='P' WHERE FacilityBookingID=" & FacilityBookingID
        Else
            strSQL = "UPDATE tblFAFacilityBooking SET FacilityID=@FacilityID, DateFrom=@DateFrom, DateTo=@DateTo, RequestDate=@RequestDate, RequestedBy=@RequestedBy, RequestComments=@RequestComments, ApprovalStatus='P' WHERE FacilityBookingID=" & FacilityBookingID
        End If

        CMD = New SqlCommand(strSQL, CNN)
        CMD.Parameters.Add(New SqlParameter("@FacilityID", FacilityID))
        CMD.Parameters.Add(New SqlParameter("@DateFrom", DateFrom))
        CMD.Parameters.Add(New SqlParameter("@DateTo", DateTo))
        If RequestDate <> Nothing Then
            CMD.Parameters.Add(New SqlParameter("@RequestDate", RequestDate))
        End If
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        CMD.Parameters.Add(New SqlParameter("@RequestedBy", RequestedBy))
        CMD.Parameters.Add(New SqlParameter("@RequestComments", RequestComments))
        CNN.Open()
        ' ExecuteNonQuery returns the affected row count, so an unknown FacilityBookingID yields
        ' False.
        UpdateFacBookReq = (CMD.ExecuteNonQuery() > 0)
        CNN.Close()

        ' Auto-approve facilities move the booking to 'A' after the update.
        If IsAutoApproveFac(FacilityID) Then
            AdminUpdateFacBookStatus(FacilityBookingID, "A", , ResultMsg)
        End If

Exit_Function:

        ' Reached after success and from the error handler. SqlConnection.Close may be called on
        ' an already closed connection.
        If Not IsNothing(CMD) Then
            CMD = Nothing
        End If
        If Not IsNothing(CNN) Then
            CNN.Close()
            CNN = Nothing
        End If

        Exit Function

Err_Handler:

        ' Replaces rather than appends to ResultMsg.
        ResultMsg = Err.Number & vbCrLf & Err.Description
        UpdateFacBookReq = False
        GoTo Exit_Function
    End Function

    Function UpdateFacBookReq2(ByVal FacilityBookingID As Integer, _
                              ByVal FacilityID As Integer, _
                              ByVal DateFrom As Date, _
                              ByVal DateTo As Date, _
                              ByVal RequestDate As Date, _
                              Optional ByVal RequestedBy As Integer = -1, _
                              Optional ByVal RequestComments As String = "", _
                              Optional ByVal NotificationStatus As String = "N", _
                              Optional ByVal BookingTitle As String = "", _
                              Optional ByVal RoomType As String = "", _
                              Optional ByVal SeatingCapacity As String = "", _
                              Optional ByVal Purpose As String = "", _
                              Optional ByVal EquipmentRequest As String = "", _
                              Optional ByVal SetupTime As Integer = 0, _
                              Optional ByVal TeardownTime As Integer = 0, _
                              Optional ByVal BookingType As String = "", _
                              Optional ByVal Area As String = "", _
                              Optional ByRef ResultMsg As String = "") As Boolean

        ' Updates every editable column of a booking, sets it back to pending and stamps the
        ' modifier. It then runs the same approve and notify sequence as the single-booking
        ' insert. Returns True when a row changed.
        Dim strSQL As String
        Dim UpdateField As String
        Dim IsAdmin As Boolean

        On Error GoTo Err_Handler
        UpdateFacBookReq2 = False

        ' Admin status is checked against the facility being booked, not the booking's current
        ' facility.
        IsAdmin = IsFacilityAdmin(FacilityID)
        If DateFrom = Nothing Or DateTo = Nothing Or FacilityBookingID <= 0 Or FacilityID < 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not (IsAdmin) And DateTo <= Now() Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        If Len(ResultMsg) > 0 Then Exit Function

        UpdateField = Nothing

        AddUpdField(UpdateField, FacilityID, "FacilityID", DBType.DBNumeric)
        AddUpdField(UpdateField, DateFrom, "DateFrom", DBType.DBDateTime)
        AddUpdField(UpdateField, DateTo, "DateTo", DBType.DBDateTime)
        AddUpdField(UpdateField, RequestDate, "RequestDate", DBType.DBDateTime)
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        AddUpdField(UpdateField, RequestedBy, "RequestedBy", DBType.DBNumeric)
        AddUpdField(UpdateField, RequestComments, "RequestComments", DBType.DBStringN)
        ' Any edit returns the booking to 'P', so it needs approval again unless the facility
        ' auto-approves below.
        AddUpdField(UpdateField, "P", "ApprovalStatus", DBType.DBStringN)
        AddUpdField(UpdateField, NotificationStatus, "NotificationStatus", DBType.DBStringN)

        AddUpdField(UpdateField, BookingTitle, "BookingTitle", DBType.DBStringN)
        AddUpdField(UpdateField, RoomType, "RoomType", DBType.DBStringN)
        AddUpdField(UpdateField, SeatingCapacity, "SeatingCapacity", DBType.DBStringN)
        AddUpdField(UpdateField, Purpose, "Purpose", DBType.DBStringN)
        AddUpdField(UpdateField, EquipmentRequest, "EquipmentRequest", DBType.DBStringN)
        AddUpdField(UpdateField, SetupTime, "SetupTime", DBType.DBNumeric)
        AddUpdField(UpdateField, TeardownTime, "TeardownTime", DBType.DBNumeric)
        AddUpdField(UpdateField, BookingType, "BookingType", DBType.DBStringN)
        AddUpdField(UpdateField, Area, "Area", DBType.DBStringN)

        AddUpdField(UpdateField, GetCurrentLoginID(), "ModifiedBy", DBType.DBNumeric)
        ' ModifiedDate takes the server's GETDATE() rather than a value from the web server.
        AddUpdField(UpdateField, "GETDATE()", "ModifiedDate", DBType.DBFunction)

        strSQL = "UPDATE tblFAFacilityBooking SET " & UpdateField & " WHERE FacilityBookingID=" & FacilityBookingID

        UpdateFacBookReq2 = ExecSQLNonQuery(strSQL) > 0

        If UpdateFacBookReq2 Then
            If IsAutoApproveFac(FacilityID) Then
                AdminUpdateFacBookStatus(FacilityBookingID, "A", , ResultMsg)
            ElseIf IsAutoBookingNotification(FacilityID) Then
                _SendBookingNotification(NotificationType.NotifyAdmin, FacilityBookingID, ResultMsg)
            End If

            ' As on insert, the requestor is notified after every successful update.
            _SendBookingNotification(NotificationType.NotifyRequestor, FacilityBookingID, ResultMsg)
        Else
            ResultMsg = ResultMsg & "Error updating booking request.<br>"
        End If

Exit_Function:

        Exit Function
Err_Handler:
        ' Runtime errors return False without adding anything to ResultMsg.
        UpdateFacBookReq2 = False
    End Function

    'NB: DEPRECATED
    Function DeleteFacBookingReq(ByVal FacilityBookingID As Integer, Optional ByRef ResultMsg As String = "") As Boolean
        Dim strSQL As String

        ' Only an admin of the booking's facility, as judged by IsFacBookAdmin, can delete. Others
        ' get a message and False.
        If IsFacBookAdmin(FacilityBookingID) Then
            strSQL = "DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID = " & FacilityBookingID
            DeleteFacBookingReq = (ExecSQLNonQuery(strSQL) > 0)
            If Not DeleteFacBookingReq Then
                ResultMsg = ResultMsg & "Error deleting booking request.<br>"
            End If
        Else
            ResultMsg = ResultMsg & "You need to be the facility admin to delete bookings."
        End If

        Exit Function
    End Function

    ''' <summary>
    ''' True when the booking exists and the current login matches its facility's AdminTarget. The
    ''' query returns the booking ID, which is compared with the input, so no match gives 0 and
    ''' False. With an INNER JOIN, conditions in ON filter the same way as WHERE.
    ''' </summary>
    Function IsFacBookAdmin(ByVal FacilityBookingID As Integer) As Boolean
        Dim strSQL As String

        strSQL = "SELECT FacilityBookingID FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" &
                    " AND FB.FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric) &
                    " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "F.AdminTarget")

        IsFacBookAdmin = (NZInt(ExecSQLScalar(strSQL), 0) = FacilityBookingID)
    End Function

    ''' <summary>
    ''' True only when the booking's facility has BookingNotification = 1. A missing booking or null
    ''' flag gives 0 and False.
    ''' </summary>
    Friend Function IsAutoFacBookingNotification(ByVal FacilityBookingID As Integer) As Boolean
        Dim strSQL As String

        strSQL = "SELECT F.BookingNotification FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON FB.FacilityID = F.FacilityID" &
                    " AND FB.FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)

        IsAutoFacBookingNotification = (NZInt(ExecSQLScalar(strSQL), 0) = 1)
    End Function

    'NB: DEPRECATED
    Function UserUpdateFacBookStatus(ByVal FacilityBookingID As Integer, _
                              ByVal ApprovalStatus As String, _
                              Optional ByRef ResultMsg As String = "") As Boolean
        Dim strSQL As String
        Dim IsAdmin As Boolean

        On Error GoTo Err_Handler

        UserUpdateFacBookStatus = False

        ' Admin rights here come from the booking's facility. Non-admins cannot change a booking
        ' that FacBookNotOver reports as finished.
        IsAdmin = IsFacBookAdmin(FacilityBookingID)
        strSQL = ""
        If FacilityBookingID <= 0 Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not IsAdmin And Not FacBookNotOver(FacilityBookingID) Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        ' 'P' and 'L' set ApprovalStatus, reset NotificationStatus to 'P' and stamp the modifier.
        ' 'C' delegates to a stored procedure and returns from inside the Select.
        Select Case ApprovalStatus
            Case "P"
                strSQL = "UPDATE tblFAFacilityBooking SET ApprovalStatus='P', NotificationStatus='P', ModifiedBy=" & GetCurrentLoginID() &
                            ", ModifiedDate=GETDATE()" &
                            " WHERE FacilityBookingID=" & FacilityBookingID
            Case "C" 'Needs to be called via sqlFA_FacBooking_Cancel
                ' The batch declares the procedure's output variables, executes it with the
                ' booking and login IDs, then selects both outputs as a single row.
                strSQL = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;EXEC [spFA_FacBooking_Cancel] " &
                            NZInt(FacilityBookingID, 0) & "," & NZInt(GetCurrentLoginID(), 0) & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
                ' A validation message stops the cancellation before the procedure runs.
                If Len(ResultMsg) > 0 Then GoTo Exit_Function

                Dim dr As DataTable
                Dim Success As Boolean
                dr = Nothing
                ExecSQLDR(strSQL, dr)
                ' NZInt turns a null Success into 0. Converting to Boolean, any non-zero value
                ' gives True. The admin notification further down is not reached on this path.
                Success = NZInt(dr.Rows(0)("Success"), 0)
                Return Success
            Case "L" 'Pending
                strSQL = "UPDATE tblFAFacilityBooking SET ApprovalStatus='L', NotificationStatus='P', ModifiedBy=" & GetCurrentLoginID() &
                            ", ModifiedDate=GETDATE()" &
                            " WHERE FacilityBookingID=" & FacilityBookingID
            Case Else
                ResultMsg = "Unrecognised Approval Status - User can only update status to Pending or Cancelled"
        End Select

        Dim CNN As SqlConnection
        Dim CMD As SqlCommand

        ' Validation or an unrecognised status skips execution, and the function keeps returning
        ' False.
        If Len(ResultMsg) > 0 Then GoTo Exit_Function

        CNN = New SqlConnection(ConnStr)
        CMD = New SqlCommand(strSQL, CNN)
        CNN.Open()
        UserUpdateFacBookStatus = (CMD.ExecuteNonQuery() > 0)
        CNN.Close()

        ' After a 'P' or 'L' change, the admin is notified only for facilities with
        ' BookingNotification = 1.
        If IsAutoFacBookingNotification(FacilityBookingID) Then
            _SendBookingNotification(NotificationType.NotifyAdmin, FacilityBookingID, ResultMsg)
        End If

Exit_Function:

        CMD = Nothing
        If Not IsNothing(CNN) Then CNN.Close()
        CNN = Nothing
        Exit Function
Err_Handler:
        ' Errors replace ResultMsg with the error number and description, then fall through to the
        ' connection cleanup.
        ResultMsg = Err.Number & vbCrLf & Err.Description
        UserUpdateFacBookStatus = False
        GoTo Exit_Function
    End Function

#End Region

End Module
