''' <summary>
''' The booking rules of the database routines (db/3_routines.sql), called through the SQL Server stand-in
''' in the T-SQL shape the program sends (JSON.ashx, sqlFAMgmtFunctions.4/.5/.7). Seed logins: 1 = admin
''' (group Facility Admin), 2 = requester; facilities 1-3 need approval. Each test books its own far-future
''' day and deletes its bookings afterwards.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Login IDs from the seed. The refusals below (approve, cancel) depend on which of the two a
    ''' call passes, and Check always asks as Requester.
    ''' </summary>
    Private Const Admin As Integer = 1
    Private Const Requester As Integer = 2
    ''' <summary>
    ''' One generator is shared by all instances. xUnit builds a fresh instance per test, so each
    ''' test draws its own Day from a range of 20000 days and seldom meets another test's bookings,
    ''' even across runs.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()
    ''' <summary>
    ''' IDs of the bookings a test made, positive ones only; Dispose deletes exactly these.
    ''' </summary>
    Private ReadOnly Created As New List(Of Integer)
    Private ReadOnly Day As Date = New Date(2045, 1, 2).AddDays(Rnd.Next(0, 20000))

    ''' <summary>
    ''' Turns a value into a Unicode T-SQL literal. Dates first become fixed yyyy-MM-dd HH:mm:ss
    ''' text, and quotes are doubled, so it's gives N'it''s' and the integer 7 gives N'7'.
    ''' </summary>
    Private Shared Function Q(value As Object) As String
        If TypeOf value Is Date Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        Return "N'" & CStr(value).Replace("'", "''") & "'"
    End Function

    ' JSON.ashx GetBooking: 36 inputs, @MasterFacBookingID and @ReturnMsg out.
    Private Function NewBooking(facilityID As Integer, fromHour As Integer, tillHour As Integer, loginID As Integer,
                                Optional setApprove As Integer = 0) As DataRow
        ' Output parameters can't be read from a result set directly, so the batch selects them
        ' after the EXEC as one row. setApprove 1 lets the admin store a booking approved at once;
        ' 0 leaves it to the approval rules.
        Dim sql As String = "DECLARE @MasterFacBookingID int, @ReturnMsg nvarchar(800); DECLARE @RequestDt smalldatetime;SET @RequestDt=GETDATE();" &
            "EXEC spFA_FacNewBooking N'M'," & Q(facilityID) & "," & Q(Day.AddHours(fromHour)) & "," & Q(Day.AddHours(tillHour)) &
            ",N'0',N'0',N'Test booking',N'MTG',N'',N'Database test',N'','',''," & "10" & ",N'',N''," &
            String.Join(",", Enumerable.Repeat("N''", 16)) & ",@RequestDt," & loginID & "," & loginID & "," & setApprove &
            ",@MasterFacBookingID OUTPUT, @ReturnMsg OUTPUT; SELECT @MasterFacBookingID AS MasterFacBookingID, @ReturnMsg AS ReturnMsg;"
        ' A refused booking comes back with MasterFacBookingID 0 and a reason in ReturnMsg, so
        ' only positive IDs are kept for cleanup.
        Dim r As DataRow = Query(sql).Rows(0)
        If CInt(r("MasterFacBookingID")) > 0 Then Created.Add(CInt(r("MasterFacBookingID")))
        Return r
    End Function

    ' sqlFAMgmtFunctions.5 AdminUpdateFacBookStatus / JSON.ashx: Approve and Reject take comments, Cancel does not.
    Private Shared Function Process(proc As String, bookingID As Integer, loginID As Integer, Optional comments As String = Nothing) As DataRow
        ' Booking and login IDs go in as bare integers. When comments is Nothing the argument is
        ' left out entirely, which is Cancel's shape, whereas an empty string still sends N'' for
        ' Approve and Reject.
        Dim sql As String = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;EXEC [dbo].[" & proc & "] " & bookingID & "," & loginID &
            If(comments Is Nothing, "", "," & Q(comments)) &
            ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
        Return Query(sql).Rows(0)
    End Function

    ''' <summary>
    ''' Single-letter status as these tests read it: P pending, A approved, D rejected, C cancelled.
    ''' </summary>
    Private Shared Function StatusOf(bookingID As Integer) As String
        Return CStr(Query("SELECT ApprovalStatus FROM tblFAFacilityBooking WHERE FacilityBookingID = " & bookingID).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Success is a BIT and comes back as a Boolean; Convert.ToInt32 maps it to 0 or 1, so any
    ''' non-zero value counts as success.
    ''' </summary>
    Private Shared Function Succeeded(r As DataRow) As Boolean
        Return Convert.ToInt32(r("Success")) <> 0
    End Function

    <Fact>
    Public Sub NewBooking_ForAnOccupiedSlot_IsRefusedNamingTheClash()
        ' Facility 1 needs approval, so the requester's booking stays pending, yet it still holds
        ' the slot.
        Dim first As DataRow = NewBooking(1, 10, 12, Requester)
        Dim firstID As Integer = CInt(first("MasterFacBookingID"))
        Assert.True(firstID > 0, CStr(first("ReturnMsg")))
        Assert.Equal("P", StatusOf(firstID))

        ' 11-13 overlaps 10-12 by an hour. Even the admin is refused, with ID 0 and a message
        ' naming the first booking.
        Dim second As DataRow = NewBooking(1, 11, 13, Admin)
        Assert.Equal(0, CInt(second("MasterFacBookingID")))
        Assert.Contains("not available", CStr(second("ReturnMsg")))
        Assert.Contains("BookingID: " & firstID, CStr(second("ReturnMsg")))

        ' Back-to-back is free; the same slot in another facility is free.
        Assert.True(CInt(NewBooking(1, 12, 13, Requester)("MasterFacBookingID")) > 0)
        Assert.True(CInt(NewBooking(2, 10, 12, Requester)("MasterFacBookingID")) > 0)
    End Sub

    ' sqlFAMgmtFunctions.7 CheckBooking: dates as quoted text, '' = the slot may be saved.
    Private Function Check(fromHour As Integer, tillHour As Integer, exclID As Integer) As String
        ' Substring(1) drops Q's N prefix, leaving plain quoted text. exclID names a booking left
        ' out of the check and 0 leaves none out, so a booking checked against its own slot
        ' passes.
        Return NZ(Query("SELECT dbo.fnFA_CheckBooking(" & Q(Day.AddHours(fromHour)).Substring(1) & "," & Q(Day.AddHours(tillHour)).Substring(1) &
                        "," & Requester & ",3," & exclID & ",N'M')").Rows(0)(0))
    End Function

    ''' <summary>
    ''' Nothing and DBNull both become "", so a missing result reads the same as a free slot.
    ''' </summary>
    Private Shared Function NZ(v As Object) As String
        Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
    End Function

    <Fact>
    Public Sub CheckBooking_ReportsClashesAndImpossibleTimes()
        Dim id As Integer = CInt(NewBooking(3, 9, 11, Requester)("MasterFacBookingID"))

        ' 10-12 overlaps the 9-11 booking, and excluding that booking's ID frees the slot. A start
        ' after the end is refused whatever else is booked.
        Assert.Contains("BookingID: " & id, Check(10, 12, 0))
        Assert.Equal("", Check(10, 12, id))
        Assert.Contains("end after it starts", Check(12, 10, 0))
    End Sub

    <Fact>
    Public Sub Approve_NeedsAnAdmin_ThenApprovesOnce()
        Dim id As Integer = CInt(NewBooking(1, 14, 16, Requester)("MasterFacBookingID"))

        ' Approval passes through three outcomes: refused for a non-admin, done once by the admin,
        ' then refused as already approved.
        Dim byRequester As DataRow = Process("spFA_FacBooking_Approve", id, Requester, "self")
        Assert.False(Succeeded(byRequester))
        Assert.Contains("not an administrator", CStr(byRequester("ReturnMsg")))

        Assert.True(Succeeded(Process("spFA_FacBooking_Approve", id, Admin, "OK")))
        Assert.Equal("A", StatusOf(id))

        Dim again As DataRow = Process("spFA_FacBooking_Approve", id, Admin, "")
        Assert.False(Succeeded(again))
        Assert.Contains("already approved", CStr(again("ReturnMsg")))
    End Sub

    <Fact>
    Public Sub Approve_IsRefusedWhenAnApprovedBookingOverlaps()
        ' setApprove 1 from the admin stores the booking approved at once, with no pending step.
        Dim approvedID As Integer = CInt(NewBooking(2, 9, 11, Admin, setApprove:=1)("MasterFacBookingID"))
        Assert.Equal("A", StatusOf(approvedID))
        ' A pending row written straight into the table (as ModuleAddSchedule and the admin scheduler do).
        Dim pendingID As Integer = CInt(Query("INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestDate, RequestedBy, ApprovalStatus, BookingType) VALUES (2, " &
            Q(Day.AddHours(8)) & ", " & Q(Day.AddHours(10)) & ", GETDATE(), " & Requester & ", 'P', 'M'); SELECT SCOPE_IDENTITY() AS BookingID").Rows(0)(0))
        ' Inserted outside NewBooking, so its ID is recorded by hand for Dispose; its 8-10
        ' overlaps the approved 9-11.
        Created.Add(pendingID)
        Assert.Contains("BookingID: " & approvedID, NZ(Query("SELECT ISNULL(dbo.fnFA_GetFacBookClash_All(" & pendingID & "),'') AS Conflicts").Rows(0)(0)))

        ' The clash with an approved booking blocks approval and leaves the row pending.
        Dim r As DataRow = Process("spFA_FacBooking_Approve", pendingID, Admin, "")
        Assert.False(Succeeded(r))
        Assert.Contains("clashes", CStr(r("ReturnMsg")))
        Assert.Contains("BookingID: " & approvedID, CStr(r("ReturnMsg")))
        Assert.Equal("P", StatusOf(pendingID))
    End Sub

    <Fact>
    Public Sub Reject_DeniesOnce_AndADeniedBookingCannotBeCancelled()
        Dim id As Integer = CInt(NewBooking(1, 17, 18, Requester)("MasterFacBookingID"))

        Assert.True(Succeeded(Process("spFA_FacBooking_Reject", id, Admin, "Room closed")))
        Assert.Equal("D", StatusOf(id))
        ' A second rejection is refused, and so is a cancel of the rejected booking, even by its
        ' own requester.
        Assert.Contains("already rejected", CStr(Process("spFA_FacBooking_Reject", id, Admin, "")("ReturnMsg")))

        Dim cancel As DataRow = Process("spFA_FacBooking_Cancel", id, Requester)
        Assert.False(Succeeded(cancel))
        Assert.Contains("rejected", CStr(cancel("ReturnMsg")))
    End Sub

    <Fact>
    Public Sub Cancel_ByTheRequesterOnly_AndOnce()
        Dim own As Integer = CInt(NewBooking(1, 19, 20, Requester)("MasterFacBookingID"))
        ' Facility 2 at the same hour, so the two don't clash; the requester may cancel only the
        ' first.
        Dim adminsOwn As Integer = CInt(NewBooking(2, 19, 20, Admin)("MasterFacBookingID"))

        Dim notMine As DataRow = Process("spFA_FacBooking_Cancel", adminsOwn, Requester)
        Assert.False(Succeeded(notMine))
        Assert.Contains("Only the requester", CStr(notMine("ReturnMsg")))

        Assert.True(Succeeded(Process("spFA_FacBooking_Cancel", own, Requester)))
        Assert.Equal("C", StatusOf(own))
        Assert.Contains("already cancelled", CStr(Process("spFA_FacBooking_Cancel", own, Requester)("ReturnMsg")))

        ' The freed slot can be booked again.
        Assert.True(CInt(NewBooking(1, 19, 20, Admin)("MasterFacBookingID")) > 0)
    End Sub

    ''' <summary>
    ''' Skipped when nothing was made, since IN () with no values is not valid T-SQL.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Created.Count > 0 Then
            Exec("DELETE FROM tblFAFacilityBooking WHERE FacilityBookingID IN (" & String.Join(",", Created) & ")")
        End If
    End Sub

End Class
