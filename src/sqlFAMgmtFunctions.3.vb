' Records and manages booking requests for assets and facilities in SQL Server tables, and decides
' whether each request may be approved. Creating or editing an asset booking checks the dates,
' writes the row as pending 'P', and then, if the asset is flagged for auto-approval, calls the
' administrator status routine. That routine checks the asset's assignable flag and looks for
' clashes with other approved bookings before it sets 'A'. Users may only set Pending or Cancelled
' and administrators only Approved or Denied, and both are refused once a booking's end time has
' passed. Public routines report problems through a ByRef ResultMsg string and use On Error
' handlers that resume at a shared exit label, so a failure shows up in the return value, not as
' an exception.
Imports Telerik.Web.UI
Imports System.Data.SqlClient
Imports iContact.Main
Imports IGWebAppSecure
Imports FacAssetKeyGen

Partial Public Module sqlFAMgmtFunctions
#Region "Asset Bookings Management"
    ''' <summary>
    ''' Returns the new AssetBookingID taken from SCOPE_IDENTITY, or -1 if validation fails or an
    ''' error is trapped. ResultMsg is also read as input: the caller must pass it empty, or the
    ''' length check below skips the insert and returns -1.
    ''' </summary>
    Public Function AddNewAstBookReq(ByVal AssetID As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal RequestDate As Date, Optional ByVal RequestedBy As Integer = -1, Optional ByVal RequestComments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        ' ---------------------------------------------------------------------------
        ' Function:  AddNewAstBookReq 
        ' Inputs : AssetID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, 
        ' Outputs:   ResultMsg
        ' Returns:   AssetBookingID of new Asset Booking
        ' ---------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        ' -1 is left in place by every early exit, so callers can treat any value that is not
        ' positive as a failure.
        Dim NewAssetBookingID As Integer = -1
        ' Date.MinValue serves as the "not supplied" marker for dates. Now() is the web server's
        ' clock, and the test uses <=, so a booking ending exactly at the current moment counts as
        ' passed.
        If (DateFrom = Date.MinValue) Or (DateTo = Date.MinValue) Or (AssetID <= 0) Then
            ResultMsg = "Unexpected input values error"
        ElseIf DateTo <= Now() Then
            ResultMsg = "Cannot make bookings that have fully passed"
        End If

        If Len(ResultMsg) > 0 Then GoTo PROC_EXIT
        If (DateFrom = Date.MinValue) Or (DateTo = Date.MinValue) Then GoTo PROC_EXIT

        Dim cnAddAstBookReq As New SqlConnection(ConnStr)
        Dim strAddAstBookReq As String
        ' With no request date, the RequestDate column is left out of the INSERT, so the row gets
        ' the column's database default. The parameter is likewise only added when a date is
        ' given.
        If RequestDate = Date.MinValue Then
            ' New rows always start as pending 'P'. The SELECT SCOPE_IDENTITY() in the same batch
            ' returns the identity created by this INSERT, which ExecuteScalar below then reads.
            strAddAstBookReq = "INSERT INTO tblFAAssetBooking (AssetID, DateFrom, DateTo, RequestedBy, RequestComments, ApprovalStatus) VALUES (@AssetID, @DateFrom, @DateTo, @RequestedBy, @RequestComments, 'P'); SELECT SCOPE_IDENTITY() AS AssetBookingID;"
        Else
            strAddAstBookReq = "INSERT INTO tblFAAssetBooking (AssetID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus) VALUES (@AssetID, @DateFrom, @DateTo, @RequestDate, @RequestedBy, @RequestComments, 'P'); SELECT SCOPE_IDENTITY() AS AssetBookingID;"
        End If
        Dim cmdAddAstBookReq As New SqlCommand(strAddAstBookReq, cnAddAstBookReq)
        cmdAddAstBookReq.Parameters.Add(New SqlParameter("@AssetID", AssetID))
        cmdAddAstBookReq.Parameters.Add(New SqlParameter("@DateFrom", DateFrom))
        cmdAddAstBookReq.Parameters.Add(New SqlParameter("@DateTo", DateTo))
        If Not RequestDate = Date.MinValue Then
            cmdAddAstBookReq.Parameters.Add(New SqlParameter("@RequestDate", RequestDate))
        End If
        ' A RequestedBy of zero or less means "book for the current login".
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        cmdAddAstBookReq.Parameters.Add(New SqlParameter("@RequestedBy", RequestedBy))
        cmdAddAstBookReq.Parameters.Add(New SqlParameter("@RequestComments", RequestComments))
        cnAddAstBookReq.Open()
        NewAssetBookingID = CInt(cmdAddAstBookReq.ExecuteScalar)
        cnAddAstBookReq.Close()
        ' Delegate autoapprove if enabled for relevant asset and booking successful
        If (IsAutoApproveAst(AssetID)) And (NewAssetBookingID > 0) Then
            AdminUpdateAstBookStatus(NewAssetBookingID, "A", "", ResultMsg)
        End If

PROC_EXIT:      ' ----------------------------------------------------------------------------------
        ' Reached both after success and through Resume from the handler. Closing an already
        ' closed SqlConnection is allowed, so the repeat Close does no harm.
        If cnAddAstBookReq IsNot Nothing Then cnAddAstBookReq.Close()
        cmdAddAstBookReq = Nothing : cnAddAstBookReq = Nothing
        Return NewAssetBookingID
PROC_ERR:       ' ----------------------------------------------------------------------------------
        ' Overwrites any earlier message with the error number and description on separate lines.
        ResultMsg = Err.Number & vbNewLine & Err.Description
        NewAssetBookingID = -1
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Overwrites every editable field of an existing booking and always resets it to pending 'P',
    ''' so any earlier approval is dropped. For auto-approve assets, approval is requested again at
    ''' once, and that reruns the clash check against other approved bookings.
    ''' </summary>
    Public Function UpdateAstBookReq(ByVal AssetBookingID As Integer, ByVal AssetID As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal RequestDate As Date, Optional ByVal RequestedBy As Integer = -1, Optional ByVal RequestComments As String = "", Optional ByRef ResultMsg As String = "") As Boolean
        ' ---------------------------------------------------------------------------
        ' Function:  UpdateAstBookReq 
        ' Inputs : AssetBookingID, AssetID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, 
        ' Outputs:   ResultMsg
        ' Returns:   Success status
        ' Used when user edits details of existing request (NOT used when updates status)
        ' ---------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        UpdateAstBookReq = False

        ' The same checks as creation, plus a positive booking ID. A non-empty incoming ResultMsg
        ' also stops the update.
        If (DateFrom = Date.MinValue) Or (DateTo = Date.MinValue) Or (AssetBookingID <= 0) Or (AssetID <= 0) Then
            ResultMsg = "Unexpected input values error"
        ElseIf DateTo <= Now() Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        If Len(ResultMsg) > 0 Then GoTo PROC_EXIT

        Dim cnUpdateAstBookReq As New SqlConnection(ConnStr)
        Dim strUpdateAstBookReq As String
        ' Unlike the insert, a missing request date is not left to a default here. It is set to
        ' the database server's GETDATE(), which marks the time of the edit.
        If RequestDate = Date.MinValue Then
            strUpdateAstBookReq = "UPDATE tblFAAssetBooking SET AssetID=@AssetID, DateFrom=@DateFrom, DateTo=@DateTo, RequestDate=GETDATE(), RequestedBy=@RequestedBy, RequestComments=@RequestComments, ApprovalStatus='P' WHERE AssetBookingID=" & AssetBookingID
        Else
            strUpdateAstBookReq = "UPDATE tblFAAssetBooking SET AssetID=@AssetID, DateFrom=@DateFrom, DateTo=@DateTo, RequestDate=@RequestDate, RequestedBy=@RequestedBy, RequestComments=@RequestComments, ApprovalStatus='P' WHERE AssetBookingID=" & AssetBookingID
        End If
        Dim cmdUpdateAstBookReq As New SqlCommand(strUpdateAstBookReq, cnUpdateAstBookReq)
        cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@AssetID", AssetID))
        cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@DateFrom", DateFrom))
        cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@DateTo", DateTo))
        If Not RequestDate = Date.MinValue Then
            cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@RequestDate", RequestDate))
        End If
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@RequestedBy", RequestedBy))
        cmdUpdateAstBookReq.Parameters.Add(New SqlParameter("@RequestComments", RequestComments))
        cnUpdateAstBookReq.Open()
        ' Returns True only if the UPDATE matched a row, so an unknown booking ID gives False
        ' without raising an error.
        UpdateAstBookReq = cmdUpdateAstBookReq.ExecuteNonQuery > 0
        cnUpdateAstBookReq.Close()
        ' Runs whether or not the UPDATE matched a row. The function's result reflects only the
        ' UPDATE, and an approval refusal appears only as text in ResultMsg.
        If (IsAutoApproveAst(AssetID)) Then
            AdminUpdateAstBookStatus(AssetBookingID, "A", "", ResultMsg)
        End If

PROC_EXIT:      ' ----------------------------------------------------------------------------------
        If cnUpdateAstBookReq IsNot Nothing Then cnUpdateAstBookReq.Close()
        cmdUpdateAstBookReq = Nothing : cnUpdateAstBookReq = Nothing
        Exit Function
PROC_ERR:       ' ----------------------------------------------------------------------------------
        ResultMsg = Err.Number & vbNewLine & Err.Description
        UpdateAstBookReq = False
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Lets the requester put a booking back to Pending or Cancel it, stamping ModifiedBy and
    ''' ModifiedDate with the current login. The ID and expiry checks run first, but an unrecognised
    ''' status replaces their message. For example, ID 0 with status "X" reports only the status
    ''' error.
    ''' </summary>
    Public Function UserUpdateAstBookStatus(ByVal AssetBookingID As Integer, ByVal ApprovalStatus As String, Optional ByRef ResultMsg As String = "") As Boolean
        ' ---------------------------------------------------------------------------
        ' Function:  UserUpdateAstBookStatus 
        ' Inputs : AssetBookingID, ApprovalStatus, 
        ' Outputs:   ResultMsg
        ' Returns:   Success status
        ' ---------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        UserUpdateAstBookStatus = False
        Dim strUpdate As String = String.Empty
        ' AstBookNotOver queries the database, so it only runs once the ID is known to be
        ' positive.
        If (AssetBookingID <= 0) Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not AstBookNotOver(AssetBookingID) Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        ' Note. Only Pending / Cancelled status can be update by user
        Select Case ApprovalStatus
            Case "P" ' Pending
                strUpdate = "UPDATE tblFAAssetBooking SET ApprovalStatus='P', ModifiedBy=" & GetCurrentLoginID() & ", ModifiedDate=GETDATE() WHERE AssetBookingID=" & AssetBookingID
            Case "C" ' Cancelled 
                strUpdate = "UPDATE tblFAAssetBooking SET ApprovalStatus='C', ModifiedBy=" & GetCurrentLoginID() & ", ModifiedDate=GETDATE() WHERE AssetBookingID=" & AssetBookingID
            Case Else
                ResultMsg = "Unrecognised Approval Status - User can only update status to Pending or Cancelled"
        End Select

        ' strUpdate may already be built even when a message is set; this check is what stops it
        ' from running.
        If Len(ResultMsg) > 0 Then GoTo PROC_EXIT
        ' Success means the result of ExecSQLNonQuery is above zero.
        UserUpdateAstBookStatus = (ExecSQLNonQuery(strUpdate) > 0)

PROC_EXIT:      ' ----------------------------------------------------------------------------------
        Exit Function
PROC_ERR:       ' ----------------------------------------------------------------------------------
        ResultMsg = Err.Number & vbNewLine & Err.Description
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Sets the administrator's decision. Approval requires the asset's assignable flag and no
    ''' overlap with another approved booking. Denial needs neither, because it frees the slot
    ''' instead of taking one. ProcessedBy and ModifiedBy are both set to the current login.
    ''' </summary>
    Public Function AdminUpdateAstBookStatus(ByVal AssetBookingID As Integer, ByVal ApprovalStatus As String, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Boolean
        ' ---------------------------------------------------------------------------
        ' Function:  AdminUpdateAstBookStatus 
        ' Inputs : AssetBookingID, ApprovalStatus, Comments, 
        ' Outputs:   ResultMsg
        ' Returns:   Success status
        ' ---------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        AdminUpdateAstBookStatus = False
        Dim strUpdate As String = String.Empty
        If (AssetBookingID <= 0) Then
            ResultMsg = "Unexpected input values error"
        ElseIf Not AstBookNotOver(AssetBookingID) Then
            ResultMsg = "Cannot update bookings that have fully passed"
        End If

        ' Note. Only Approved / Denied status can be update by Administrator
        Select Case ApprovalStatus
            Case "A" ' Approved
                ' When the asset cannot be assigned, this message replaces any earlier validation
                ' message.
                If CanAssignAst(AssetBookingID) Then
                    ' Also check slot still available, if so then update
                    If Len(ResultMsg) = 0 AndAlso CheckAstBookSlot(AssetBookingID, ResultMsg) Then
                        strUpdate = "UPDATE tblFAAssetBooking SET ApprovalStatus='A', Comments=" & SQLQuotes(Comments, DBType.DBStringN) & ", ProcessedBy=" & GetCurrentLoginID() & ", ProcessedDate=GETDATE(), ModifiedBy=" & _
                            GetCurrentLoginID() & ", ModifiedDate=GETDATE() WHERE AssetBookingID=" & AssetBookingID
                    End If
                Else
                    ResultMsg = "This asset cannot be assigned (Assign another Asset or update the 'Is Assignable' field for this Asset)"
                End If
            Case "D" ' Denied
                strUpdate = "UPDATE tblFAAssetBooking SET ApprovalStatus='D', Comments=" & SQLQuotes(Comments, DBType.DBStringN) & ", ProcessedBy=" & GetCurrentLoginID() & ", ProcessedDate=GETDATE(), ModifiedBy=" & _
                    GetCurrentLoginID() & ", ModifiedDate=GETDATE() WHERE AssetBookingID=" & AssetBookingID
            Case Else
                ResultMsg = "Unrecognised Approval Status - Administrator should only update status to Approved or Denied"
        End Select

        ' Any message, whether from validation, assignability or a clash, leaves the row unchanged
        ' and returns False.
        If Len(ResultMsg) > 0 Then GoTo PROC_EXIT
        AdminUpdateAstBookStatus = (ExecSQLNonQuery(strUpdate) > 0)

PROC_EXIT:      ' ----------------------------------------------------------------------------------
        Exit Function
PROC_ERR:       ' ----------------------------------------------------------------------------------
        ResultMsg = Err.Number & vbNewLine & Err.Description
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' The booking being checked is joined to every other approved booking of the same asset whose
    ''' period overlaps it. The overlap test is strict: a booking ending at 10:00 and one starting
    ''' at 10:00 do not clash. Filtering on the checked booking's ID in WHERE drops the unmatched
    ''' rows the RIGHT OUTER JOIN would add, so only real clashes come back.
    ''' </summary>
    Public Function CheckAstBookSlot(ByVal AssetBookingID As Integer, Optional ByRef ResultMsg As String = "") As Boolean
        ' -----------------------------------------------------------------------------------------------
        ' Function: CheckAstBookSlot
        ' Returns:  True or False
        ' Checks for other bookings of a given asset which clash with a specified asset booking
        ' -----------------------------------------------------------------------------------------------

        On Error GoTo PROC_ERR

        Dim cn As New SqlClient.SqlConnection(ConnStr)
        Dim strSQL As String = "SELECT tblFAAssetBooking_1.AssetBookingID, " & _
                               "tblFAAssetBooking_1.DateFrom, tblFAAssetBooking_1.DateTo, " & _
                               "tblSecLogins.DispName " & _
                               "FROM tblFAAssetBooking RIGHT OUTER JOIN " & _
                               "tblFAAssetBooking tblFAAssetBooking_1 ON " & _
                               "tblFAAssetBooking.DateFrom < tblFAAssetBooking_1.DateTo AND " & _
                               "tblFAAssetBooking.DateTo > tblFAAssetBooking_1.DateFrom AND " & _
                               "tblFAAssetBooking.AssetID = tblFAAssetBooking_1.AssetID LEFT OUTER JOIN " & _
                               "tblSecLogins ON tblFAAssetBooking_1.RequestedBy = tblSecLogins.LoginID " & _
                               "WHERE (tblFAAssetBooking.AssetBookingID=" & AssetBookingID & ") AND " & _
                               "(tblFAAssetBooking_1.AssetBookingID<>" & AssetBookingID & ") AND " & _
                               "(tblFAAssetBooking_1.ApprovalStatus = 'A')"
        Dim cmd As New SqlClient.SqlCommand(strSQL, cn)
        Dim dr As SqlClient.SqlDataReader
        ' Starts False, so the first clash line gets no leading line break and later lines are
        ' joined with vbNewLine.
        Dim blnFoundClash As Boolean
        cn.Open()
        dr = cmd.ExecuteReader
        Do While dr.Read
            ResultMsg = IIf(blnFoundClash, ResultMsg & vbNewLine, "") & "BookingID: " & dr("AssetBookingID") & " booked by: " & NZStr(dr("DispName")) & " for period: " & NZStr(dr("DateFrom")) & " - " & NZStr(dr("DateTo"))
            blnFoundClash = True
        Loop
        dr.Close() : cn.Close()
        ' The header is added only after the loop, so it appears once above all clash lines. Two
        ' clashes give the header followed by two detail lines.
        If Len(ResultMsg) > 0 Then ResultMsg = "BookingID: " & AssetBookingID & " clashes with the following other bookings - " & vbNewLine & ResultMsg
        ' The result comes from the message length, not from blnFoundClash. A non-empty incoming
        ' ResultMsg therefore gives False even with no clash, which is why
        ' AdminUpdateAstBookStatus calls this only when ResultMsg is empty.
        CheckAstBookSlot = Len(ResultMsg) = 0

PROC_EXIT:
        If dr IsNot Nothing Then dr.Close()
        If cn IsNot Nothing Then cn.Close()
        ' ---------------------------------------------------------------------------------------------
        cmd = Nothing : dr = Nothing : cn = Nothing
        Exit Function

PROC_ERR:      ' ---------------------------------------------------------------------------------------------
        ResultMsg = Err.Number & vbNewLine & Err.Description
        CheckAstBookSlot = False
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Tests a proposed period for an asset before a booking row exists. ExclAssetBookingID leaves
    ''' out the booking being edited, and the default 0 excludes no booking with a positive ID.
    ''' Unlike the ID overload, no header line is added to ResultMsg. Example: an approved booking
    ''' from 09:00 to 11:00 and a proposed 11:00 to 12:00 do not clash, because 11:00 &gt; 11:00 is
    ''' false.
    ''' </summary>
    Public Function CheckAstBookSlot(ByVal AssetID As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, Optional ExclAssetBookingID As Integer = 0, Optional ByRef ResultMsg As String = "") As Boolean
        ' -----------------------------------------------------------------------------------------------
        ' Function: CheckAstBookSlot
        ' Returns:  True or False
        ' Checks for other bookings of a given asset which clash with another
        ' -----------------------------------------------------------------------------------------------

        On Error GoTo PROC_ERR

        Dim cn As New SqlClient.SqlConnection(ConnStr)

        Dim strSQL As String = "" & _
                               "SELECT tblFAAssetBooking.AssetBookingID, " & _
                               "tblFAAssetBooking.DateFrom, tblFAAssetBooking.DateTo, " & _
                               "tblSecLogins.DispName " & _
                               "FROM tblFAAssetBooking LEFT OUTER JOIN " & _
                               "tblSecLogins ON tblFAAssetBooking.RequestedBy = tblSecLogins.LoginID " & _
                               "WHERE (DateFrom<@dtTo) AND (DateTo>@dtFrom) " & _
                               "AND (ApprovalStatus='A') AND (AssetID=" & AssetID & ") " & _
                               "AND (AssetBookingID<>" & ExclAssetBookingID & ")"
        Dim cmd As New SqlClient.SqlCommand(strSQL, cn)
        ' The dates are passed as parameters. The asset and exclusion IDs are integers joined into
        ' the SQL text.
        cmd.Parameters.Add(New SqlParameter("@dtTo", DateTo))
        cmd.Parameters.Add(New SqlParameter("@dtFrom", DateFrom))

        Dim dr As SqlClient.SqlDataReader
        Dim blnFoundClash As Boolean
        cn.Open()
        dr = cmd.ExecuteReader
        Do While dr.Read
            ResultMsg = IIf(blnFoundClash, ResultMsg & vbNewLine, "") & "BookingID: " & dr("AssetBookingID") & ", Booked By: " & NZStr(dr("DispName")) & ", Period: " & NZStr(dr("DateFrom")) & " - " & NZStr(dr("DateTo"))
            blnFoundClash = True
        Loop
        dr.Close() : cn.Close()

        CheckAstBookSlot = Len(ResultMsg) = 0

PROC_EXIT:
        ' ---------------------------------------------------------------------------------
        cmd = Nothing : dr = Nothing : cn = Nothing
        Exit Function

' This overload closes the reader and connection only in the handler; on the normal path they are
' closed just after the loop.
PROC_ERR:      ' ---------------------------------------------------------------------------------
        If dr IsNot Nothing Then dr.Close()
        If cn IsNot Nothing Then cn.Close()
        ResultMsg = Err.Number & vbNewLine & Err.Description
        CheckAstBookSlot = False
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Returns the one-letter status code, or its display name when LongName is set. A missing
    ''' booking or a trapped error gives an empty string, and an unrecognised code is returned
    ''' unchanged even in long mode.
    ''' </summary>
    Public Function GetAstBookStatus(ByVal AssetBookingID As Integer, Optional ByVal LongName As Boolean = False) As String
        ' -----------------------------------------------------------------------------------------------
        ' Function:  GetAstBookStatus
        ' Returns :  as String, based on tblFAAssetBooking.ApprovalStatus
        ' -----------------------------------------------------------------------------------------------
        On Error GoTo PROC_ERR

        Dim strResult As String = ""
        Dim cn As New SqlConnection(ConnStr)
        Dim strSQL As String = "SELECT ApprovalStatus FROM tblFAAssetBooking " & _
                               "WHERE (AssetBookingID=" & AssetBookingID & ")"
        Dim cmd As New SqlCommand(strSQL, cn)
        Dim dr As SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.Read Then strResult = NZStr(dr.Item("ApprovalStatus"))
        dr.Close()
        cn.Close()

        ' Optionally expand short name to expanded status name for display
        If LongName Then
            Select Case strResult
                Case "A" ' Approved
                    strResult = "Approved"
                Case "D" ' Denied
                    strResult = "Denied"
                Case "P" ' Pending
                    strResult = "Pending"
                Case "C" ' Cancelled 
                    strResult = "Cancelled"
            End Select
        End If

PROC_EXIT:
        dr = Nothing : cmd = Nothing : cn = Nothing
        Return strResult

' Errors are swallowed. The caller gets whatever strResult held when the failure happened, usually
' an empty string.
PROC_ERR:
        If dr IsNot Nothing Then dr.Close()
        If cn IsNot Nothing Then cn.Close()
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' True only when the booking exists and its DateTo is later than the database server's
    ''' GETDATE(). The create and edit routines instead compare against the web server's Now(). A
    ''' missing row or a trapped error leaves the function at its default False.
    ''' </summary>
    Friend Function AstBookNotOver(ByVal AssetBookingID As Integer) As Boolean
        ' -----------------------------------------------------------------------------------------------
        ' Function:  AstBookNotOver
        ' Returns :  True / False
        ' Checks for whether the designated asset booking is in the past
        ' -----------------------------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        Dim cn As New SqlConnection(ConnStr)
        Dim strSQL As String = "SELECT AssetBookingID " & _
                               "FROM tblFAAssetBooking WHERE (AssetBookingID=" & AssetBookingID & ") " & _
                               "AND (DateTo>GETDATE())"
        Dim cmd As New SqlCommand(strSQL, cn)
        cn.Open()
        ' ExecuteScalar returns Nothing when no row matches, and in this comparison that is
        ' treated as zero, so the result stays False.
        If cmd.ExecuteScalar > 0 Then AstBookNotOver = True
        cn.Close()

PROC_EXIT:
        cmd = Nothing : cn = Nothing
        Exit Function

PROC_ERR:
        If cn IsNot Nothing Then cn.Close()
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Looks up the assignable flag of the asset linked to the booking, not of an asset ID passed
    ''' in. The result is True only if the scalar equals 1. No matching booking, a null flag or an
    ''' error all give False.
    ''' </summary>
    Friend Function CanAssignAst(ByVal AssetBookingID As Integer) As Boolean
        ' -----------------------------------------------------------------------------------------------
        ' Function:  CanAssignAst
        ' Returns :  True / False
        ' Checks for whether asset is can be assigned (at all - doesn't factor in whether assignment
        ' period clashes with others!)
        ' -----------------------------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        Dim cn As New SqlConnection(ConnStr)
        Dim strSQL As String = "SELECT tblFAAssets.CanAssign" & _
                               " FROM tblFAAssets INNER JOIN tblFAAssetBooking" & _
                               " ON tblFAAssets.AssetID = tblFAAssetBooking.AssetID" & _
                               " WHERE tblFAAssetBooking.AssetBookingID=" & AssetBookingID
        Dim cmd As New SqlCommand(strSQL, cn)
        cn.Open()
        CanAssignAst = (cmd.ExecuteScalar = 1)
        cn.Close()

PROC_EXIT:
        cmd = Nothing : cn = Nothing
        Exit Function

PROC_ERR:
        If cn IsNot Nothing Then cn.Close()
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' The same test as CanAssignAst, but keyed directly by AssetID and reading the AutoApprove
    ''' column. Both the create and edit routines use it to decide whether to call
    ''' AdminUpdateAstBookStatus.
    ''' </summary>
    Friend Function IsAutoApproveAst(ByVal AssetID As Integer) As Boolean
        ' -----------------------------------------------------------------------------------------------
        ' Function:  IsAutoApproveAst
        ' Returns :  True / False
        ' Checks for whether asset booking is auto approved
        ' -----------------------------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        Dim cn As New SqlConnection(ConnStr)
        Dim strSQL As String = "SELECT AutoApprove" & _
                               " FROM tblFAAssets" & _
                               " WHERE AssetID=" & AssetID
        Dim cmd As New SqlCommand(strSQL, cn)
        cn.Open()
        IsAutoApproveAst = (cmd.ExecuteScalar = 1)
        cn.Close()

PROC_EXIT:
        cmd = Nothing : cn = Nothing
        Exit Function

PROC_ERR:
        If cn IsNot Nothing Then cn.Close()
        Resume PROC_EXIT
    End Function
#End Region

#Region "Facility Bookings Management"
    ''' <summary>
    ''' Follows the asset insert-then-auto-approve path, with three differences. A FacilityID of 0
    ''' passes validation, facility administrators may create bookings that have already ended, and
    ''' trapped errors are appended to ResultMsg and logged instead of replacing it.
    ''' </summary>
    Public Function AddNewFacBookReq(ByVal FacilityID As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal RequestDate As Date, Optional ByVal RequestedBy As Integer = -1, Optional ByVal RequestComments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        ' ---------------------------------------------------------------------------
        ' Function:  AddNewFacBookReq 
        ' Inputs : FacilityID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, 
        ' Outputs:   ResultMsg
        ' Returns:   FacilityBookingID of new Facility Booking
        ' ---------------------------------------------------------------------------
        On Error GoTo PROC_ERR
        Dim NewFacilityBookingID As Integer = -1
        ' Only negative IDs are rejected: 0 passes here, while -1 fails.
        If (DateFrom = Date.MinValue) Or (DateTo = Date.MinValue) Or (FacilityID < 0) Then
            ResultMsg = "Unexpected input values error"
        ElseIf (Not IsFacilityAdmin(FacilityID)) And (DateTo <= Now()) Then
            ResultMsg = "Cannot make bookings that have fully passed"
        End If

        If Len(ResultMsg) > 0 Then GoTo PROC_EXIT
        If (DateFrom = Date.MinValue) Or (DateTo = Date.MinValue) Then GoTo PROC_EXIT

        Dim cnAddFacBookReq As New SqlConnection(ConnStr)
        Dim strAddFacBookReq As String
        If RequestDate = Date.MinValue Then
            strAddFacBookReq = "INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestedBy, RequestComments, ApprovalStatus) VALUES (@FacilityID, @DateFrom, @DateTo, @RequestedBy, @RequestComments, 'P'); SELECT SCOPE_IDENTITY() AS FacilityBookingID;"
        Else
            strAddFacBookReq = "INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments, ApprovalStatus) VALUES (@FacilityID, @DateFrom, @DateTo, @RequestDate, @RequestedBy, @RequestComments, 'P'); SELECT SCOPE_IDENTITY() AS FacilityBookingID;"
        End If
        Dim cmdAddFacBookReq As New SqlCommand(strAddFacBookReq, cnAddFacBookReq)
        cmdAddFacBookReq.Parameters.Add(New SqlParameter("@FacilityID", FacilityID))
        cmdAddFacBookReq.Parameters.Add(New SqlParameter("@DateFrom", DateFrom))
        cmdAddFacBookReq.Parameters.Add(New SqlParameter("@DateTo", DateTo))
        If Not RequestDate = Date.MinValue Then
            cmdAddFacBookReq.Parameters.Add(New SqlParameter("@RequestDate", RequestDate))
        End If
        If RequestedBy <= 0 Then
            RequestedBy = GetCurrentLoginID()
        End If
        cmdAddFacBookReq.Parameters.Add(New SqlParameter("@RequestedBy", RequestedBy))
        cmdAddFacBookReq.Parameters.Add(New SqlParameter("@RequestComments", RequestComments))
        cnAddFacBookReq.Open()
        NewFacilityBookingID = CInt(cmdAddFacBookReq.ExecuteScalar)
        cnAddFacBookReq.Close()
        ' Delegate autoapprove if enabled for relevant facility and booking successful
        If (IsAutoApproveFac(FacilityID)) And (NewFacilityBookingID > 0) Then
            AdminUpdateFacBookStatus(NewFacilityBookingID, "A", "", ResultMsg)
        End If

PROC_EXIT:      ' ----------------------------------------------------------------------------------
        If cnAddFacBookReq IsNot Nothing Then cnAddFacBookReq.Close()
        cmdAddFacBookReq = Nothing : cnAddFacBookReq = Nothing
        Return NewFacilityBookingID
PROC_ERR:       ' ----------------------------------------------------------------------------------
        ' Appends instead of overwriting, so an approval message already in ResultMsg is kept and
        ' the error follows on a new line, tagged with the function name.
        ResultMsg &= IIf(Len(ResultMsg) > 0, vbNewLine, "") & "Err " & Err.Number & " in AddNewFacBookReq: " & Err.Description
        ' Logs the combined message at urgent severity before resuming to the exit label, which
        ' returns -1.
        ModuleLog(ResultMsg, SeverityLvl.ErrorNotifyUrgent)
        NewFacilityBookingID = -1
        Resume PROC_EXIT

    End Function
#End Region


End Module
