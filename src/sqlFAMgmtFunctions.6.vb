' Records check-in and return of facilities and loans of assets, and sends booking notifications
' by building message text from template files and creating contact records through the iContact
' module. Each booking-ID overload of UseFacility or UseAsset reads the booking row and passes its
' requester, due date and ID to a private worker. The other public overload passes booking ID 0.
' The worker checks, in order, the latest use row (FacInUse or AstInUse), the booking slot and the
' current status; it then inserts a use row and updates the status column. EndUseFacility closes
' the open use row and sets the facility back to 'A'. Failures come back as -1, with the reason in
' the ByRef ResultMsg or strError.
Imports System.Data.SqlClient
Imports BizCubeMain.modMain
Imports FacAssetKeyGen.modKeyGen
Imports IGWebAppSecure

Partial Public Module sqlFAMgmtFunctions
    ''' <summary>
    ''' Notification problems are appended to strError as HTML-terminated text and are not raised. A
    ''' MessageType that is neither NotifyRequestor nor NotifyAdmin sends nothing.
    ''' </summary>
    Friend Sub _SendBookingNotification(MessageType As NotificationType, FacilityBookingID As Integer, ByRef strError As String)
        'Check if requestor is also a facility admin. If yes, there is no point sending notifications to admin that a self-booking was made
        If IsFacilityAdmin(GetFacilityBooking_FacilityID(FacilityBookingID)) Then Exit Sub

        Dim RequestorID As Integer = GetBookingRequestorID(FacilityBookingID)
        ' The role ID is looked up before the Select, but only the requestor branch uses it; a
        ' contact is only created when both IDs are positive.
        Dim RequestorRoleID As Integer = iContact.iContact.GetRoleID(RequestorID)

        Select Case MessageType
            Case NotificationType.NotifyRequestor
                If RequestorID > 0 And RequestorRoleID > 0 Then
                    ' The DisplayName token is filled with the current user's display name, not
                    ' the requestor's, so the message reads from the submitter's point of view.
                    Dim msg As String = GetFileTextAndProcessTokens("FacAssetMgmt\FacBookingSubmitEmail.txt", {"{{DisplayName}}"}, {IGWebAppSecure.Main.GetCurrentDispName})
                    ' The requestor's login ID goes in as a string recipient, and the contact date
                    ' is the current time formatted as day, short month name, four-digit year and
                    ' 24-hour time.
                    iContact.iContact.CreateSingleContact2(CStr(RequestorID), , , , Format(Now, "d MMM yyyy HH:mm:ss"), iContact.iContact.GetDefaultEmailSettings.DefaultFromAddress, "Booking submit notification",
                                                  msg, "Email", , , "O", , CStr(iContact.iContact.GetCurrentRoleID()), , "P", , True, , , , , , , "Default", strError)
                Else
                    ' Appended with &=, so messages from earlier calls sharing the same strError
                    ' are kept.
                    strError &= "Invalid requestor contact record. No notification send.<br>"
                End If
            Case NotificationType.NotifyAdmin
                ' Distinct role IDs gathered from the facility's AdminTarget text; an empty list
                ' means no recognised admin names or groups.
                Dim AdminRolesAL As ArrayList = GetFacilityBookingAdminRoleIDs(FacilityBookingID)
                If AdminRolesAL.Count > 0 Then
                    Dim ContactID, ContactInfoID, i As Integer
                    Dim sSQL, msg As String
                    ' Only status "C" picks the cancellation template; every other status,
                    ' including unknown ones, uses the request template. Both carry a link that
                    ' opens the booking form for this booking ID.
                    If GetFacBookStatus(FacilityBookingID) = "C" Then
                        msg = GetFileTextAndProcessTokens("FacAssetMgmt\FacBookingCancelledEmail.txt",
                                                  {"{{DisplayName}}", "{{RequestorName}}", "{{BookingLink}}"},
                                                  {IGWebAppSecure.Main.GetCurrentDispName, IGWebAppSecure.Main.GetDisplayName(RequestorID), iContact.iContact.AppProtocol & iContact.iContact.AppIP & iContact.iContact.AppName & "/FacAssetMgmt/Facility/BookingRequestForm.aspx?BKID=" & CStr(FacilityBookingID)})
                    Else
                        msg = GetFileTextAndProcessTokens("FacAssetMgmt\FacBookingRequestEmail.txt",
                                                  {"{{DisplayName}}", "{{RequestorName}}", "{{BookingLink}}"},
                                                  {IGWebAppSecure.Main.GetCurrentDispName, IGWebAppSecure.Main.GetDisplayName(RequestorID), iContact.iContact.AppProtocol & iContact.iContact.AppIP & iContact.iContact.AppName & "/FacAssetMgmt/Facility/BookingRequestForm.aspx?BKID=" & CStr(FacilityBookingID)})
                    End If
                    ' One contact record is created for all admins, with the recipient count
                    ' passed in, and a recipient row is then added for each role.
                    ContactID = iContact.iContact.CreateContact2(IGWebAppSecure.Main.GetCurrentLoginID, , , , Format(Now, "d MMM yyyy HH:mm:ss"), iContact.iContact.GetDefaultEmailSettings.DefaultFromAddress,
                                                      "Facility Booking Notification", msg, "Email", , , "O", , AdminRolesAL.Count, , , , , , "P", "Default")
                    If ContactID > 0 Then
                        For i = 0 To AdminRolesAL.Count - 1
                            ' Reset so that, if the scalar comes back null, NZInt yields 0 instead
                            ' of the previous row's ID.
                            ContactInfoID = 0
                            ' SCOPE_IDENTITY returns the ID generated by this INSERT, so the next
                            ' call can mark that exact recipient row as sent by email.
                            sSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, ContactDate, Status, ContactedVia, Remarks) VALUES(" & ContactID & ", " & NZInt(AdminRolesAL(i)) & ", NULL, 'P', NULL, NULL); SELECT SCOPE_IDENTITY() as ContactInfoID;"
                            ContactInfoID = NZInt(ExecSQLScalar(sSQL), 0)
                            iContact.iContact.UpdateContactViaCIID2(ContactInfoID, "Email", strError)
                        Next
                        ' The parent contact is marked for email only after every recipient row
                        ' exists.
                        iContact.iContact.UpdateContactViaCID2(ContactID, "Email")
                    End If
                Else
                    strError &= "No admin tagged to the booking facility. No notification send.<br>"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reads the facility's AdminTarget for the booking and turns each {name} token into role IDs.
    ''' A name that resolves to a login adds that user's role; otherwise it is treated as a security
    ''' group and every member's role is added. The function name serves as the result list, and a
    ''' list with no items is returned when the booking is not found or AdminTarget is blank.
    ''' </summary>
    Private Function GetFacilityBookingAdminRoleIDs(FacilityBookingID As Integer) As ArrayList
        Dim Target, AdminTarget As String
        Dim iLoginID, iPos1, iPos2, RoleID, SecGroupID As Integer

        Target = "SELECT AdminTarget FROM tblFAFacilities F INNER JOIN tblFAFacilityBooking FB ON F.FacilityID = FB.FacilityID WHERE FacilityBookingID = " & SQLQuotes(FacilityBookingID, DBType.DBNumeric)
        Dim dtAdmin As New DataTable
        GetFacilityBookingAdminRoleIDs = New ArrayList
        ' Only the first returned row is used.
        If ExecSQLDR(Target, dtAdmin) > 0 Then
            AdminTarget = NZStr(dtAdmin.Rows(0).Item("AdminTarget"))

            If Len(AdminTarget) > 0 Then
                Dim bx As Boolean = True
                While bx
                    'check for valid tokens & collect role IDs
                    iPos1 = InStr(iPos1 + 1, AdminTarget, "{", CompareMethod.Text)
                    iPos2 = InStr(iPos1 + 1, AdminTarget, "}", CompareMethod.Text)
                    ' Text outside braces is ignored, and a '{' with no later '}' ends the loop
                    ' because iPos2 is then 0.
                    If iPos2 > iPos1 And iPos1 > 0 Then
                        Dim sDispName As String = Mid(AdminTarget, iPos1 + 1, iPos2 - iPos1 - 1)
                        iLoginID = IGWebAppSecure.Main.GetLoginID(sDispName)
                        ' A name that matches a login is never also tried as a group name.
                        If iLoginID > 0 Then
                            RoleID = iContact.iContact.GetRoleID(iLoginID)
                            If RoleID > 0 Then
                                If Not GetFacilityBookingAdminRoleIDs.Contains(RoleID) Then
                                    GetFacilityBookingAdminRoleIDs.Add(RoleID)
                                End If
                            End If
                        Else
                            SecGroupID = IGWebAppSecure.Main.GetSecGroupID(sDispName)
                            Target = "SELECT LoginID FROM tblSecGroupPersons WHERE SecGroupID = " & SQLQuotes(SecGroupID, DBType.DBNumeric)
                            Dim dtAG As New DataTable
                            If ExecSQLDR(Target, dtAG) > 0 Then
                                For Each dr As DataRow In dtAG.Rows
                                    iLoginID = NZInt(dr.Item("LoginID"))
                                    RoleID = iContact.iContact.GetRoleID(iLoginID)
                                    ' AndAlso skips non-positive roles, and Contains stops a role
                                    ' found through both a user and a group from being added
                                    ' twice.
                                    If RoleID > 0 AndAlso Not GetFacilityBookingAdminRoleIDs.Contains(RoleID) Then
                                        GetFacilityBookingAdminRoleIDs.Add(RoleID)
                                    End If
                                Next
                            End If
                            dtAG = Nothing
                        End If
                    Else
                        bx = False
                    End If
                End While
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks only at the latest use row by FacilityUseID. Returns that row's ID if it is still open
    ''' or was checked out after AsOfDate, otherwise -1. Any runtime error closes the reader and
    ''' connection and is raised to the caller.
    ''' </summary>
    Public Function FacInUse(FacilityID As Integer, AsOfDate As DateTime) As Integer
        On Error GoTo L1
        FacInUse = -1

        ' A DateTime left at its default value is treated as "now".
        If AsOfDate = Nothing Then AsOfDate = Now
        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT TOP 1 FacilityUseID, CheckOut FROM tblFAFacilityUse WHERE (FacilityID=" & FacilityID & ") ORDER BY FacilityUseID DESC"
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        ' TOP 1 with descending ID means only the most recent use row decides the result, even if
        ' an older row is still open.
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            If IsDBNull(r("CheckOut")) Then
                FacInUse = CInt(r("FacilityUseID"))
            ElseIf r("CheckOut") > AsOfDate Then  'checked out after date of interest
                FacInUse = CInt(r("FacilityUseID"))
            End If
        End If
        r.Close()
        conn.Close()
L0:
        r = Nothing
        cmd = Nothing
        conn = Nothing
Exit Function
L1:
        If r IsNot Nothing Then r.Close()
        If conn IsNot Nothing Then conn.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    ''' <summary>
    ''' Works the same way as FacInUse on the asset use table. The latest row counts as in use when
    ''' DateIn is null or later than AsOfDate, and its AssetUseID is returned; otherwise -1. Errors
    ''' close the reader and connection and are raised again.
    ''' </summary>
    Public Function AstInUse(AssetID As Integer, AsOfDate As DateTime) As Integer
        On Error GoTo L1
        AstInUse = -1

        If AsOfDate = Nothing Then AsOfDate = Now
        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT TOP 1 AssetUseID, DateIn FROM tblFAAssetUse WHERE (AssetID=" & AssetID & ") ORDER BY AssetUseID DESC"
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            If IsDBNull(r("DateIn")) Then
                AstInUse = CInt(r("AssetUseID"))
            ElseIf r("DateIn") > AsOfDate Then  'turned in after date of interest
                AstInUse = CInt(r("AssetUseID"))
            End If
        End If
        r.Close()
        conn.Close()
L0:
        r = Nothing
        cmd = Nothing
        conn = Nothing
Exit Function
L1:
        If r IsNot Nothing Then r.Close()
        If conn IsNot Nothing Then conn.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    ''' <summary>
    ''' Returns the facility's status code, or "" when the facility is missing or any error occurs.
    ''' The error handler closes what is open and jumps back to L0, so errors are not raised.
    ''' </summary>
    Public Function GetFacStatus(ByVal FacilityID As Integer) As String
        On Error GoTo L1
        GetFacStatus = ""

        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT FacilityStatus FROM tblFAFacilities WHERE (FacilityID=" & FacilityID & ")"
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            GetFacStatus = NZStr(r("FacilityStatus"))
        End If
        r.Close()
        conn.Close()
L0:
        r = Nothing
        cmd = Nothing
        conn = Nothing
Exit Function
L1:
        If r IsNot Nothing Then r.Close()
        If conn IsNot Nothing Then conn.Close()
GoTo L0
    End Function

    ''' <summary>
    ''' Returns the asset's status code, or "" when the asset is missing or any error occurs,
    ''' because errors are handled like in GetFacStatus.
    ''' </summary>
    Public Function GetAstStatus(ByVal AssetID As Integer) As String
        On Error GoTo L1
        GetAstStatus = ""

        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT AssetStatus FROM tblFAAssets WHERE (AssetID=" & AssetID & ")"
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            GetAstStatus = NZStr(r("AssetStatus"))
        End If
        r.Close()
        conn.Close()
L0:
        r = Nothing
        cmd = Nothing
        conn = Nothing
Exit Function
L1:
        If r IsNot Nothing Then r.Close()
        If conn IsNot Nothing Then conn.Close()
GoTo L0
    End Function

    ''' <summary>
    ''' The booking's requester becomes the user and its DateTo becomes the due time. The booking ID
    ''' is passed on so that the slot check can accept this booking's own slot. The reader stays
    ''' open while the worker runs on its own connections.
    ''' </summary>
    Public Function UseFacility(ByVal MyBookingID As Integer, ByVal StartUse As Date, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        UseFacility = -1
        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT FacilityID, DateTo, RequestedBy FROM tblFAFacilityBooking WHERE FacilityBookingID=" & MyBookingID
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            UseFacility = UseFacility(CInt(r("RequestedBy")), CInt(r("FacilityID")), StartUse, CDate(r("DateTo")), MyBookingID, Comments, ResultMsg)
        Else
            ResultMsg = "Invalid Booking ID."
        End If
        r.Close()
        conn.Close()
        r = Nothing
        cmd = Nothing
        conn = Nothing
    End Function

    Public Function UseFacility(ByVal UserID As Integer, ByVal FacilityID As Integer, ByVal StartUse As Date, ByVal Due As Date, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        ' Booking ID 0 means no booking: the slot check gets 0 and the use row stores NULL for the
        ' booking.
        UseFacility = UseFacility(UserID, FacilityID, StartUse, Due, 0, Comments, ResultMsg)
    End Function

    ''' <summary>
    ''' The checks run in a fixed order (current use, booking slot, then status), and the first
    ''' failure sets ResultMsg and leaves the result at -1. Exceptions from the insert are not
    ''' caught here, so they reach the caller after the connection is closed.
    ''' </summary>
    Private Function UseFacility(ByVal UserID As Integer, ByVal FacilityID As Integer, ByVal StartUse As Date, ByVal Due As Date, ByVal MyBookingID As Integer, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        UseFacility = -1
        If StartUse = Nothing Then StartUse = Now

        ' StartUse is the reference time. If the last use was checked out at 10:00 and StartUse is
        ' 09:30, that row still counts as in use and the check-in is refused.
        If FacInUse(FacilityID, StartUse) > 0 Then  'in-use
            ResultMsg = "Facility currently in use! Log check-out from facility before checking-in another user"
        Else    'facility's out there!
            ' CheckFacBookSlot may put its own detail into ResultMsg. The failure message further
            ' down keeps that detail by putting it after its own text.
            If CheckFacBookSlot(FacilityID, StartUse, Due, MyBookingID, ResultMsg) = True Then  'no booking or my own booking

                Dim FacStatus As String = GetFacStatus(FacilityID)
                ' Only 'A' and 'I' are accepted; any other code, including "" from a failed
                ' lookup, blocks the check-in.
                If FacStatus = "A" OrElse FacStatus = "I" Then 'available or In

                    Dim conn As New SqlConnection(ConnStr)
                    Dim sSQL As String = "INSERT INTO tblFAFacilityUse (FacilityID, UserID, FacilityBookingID, CheckIn, ProcessedChkInBy, FacilityDue, Comments) VALUES (" & FacilityID &
                    ", " & UserID & ", " & IIf(MyBookingID > 0, MyBookingID, "NULL") & ", @CheckIn, " & IGWebAppSecure.Main.GetCurrentLoginID & ", @FacilityDue, @Comments); SELECT SCOPE_IDENTITY() AS FacilityUseID;"
                    Dim cmd As New SqlCommand(sSQL, conn)
                    cmd.Parameters.Add(New SqlParameter("@CheckIn", StartUse))
                    cmd.Parameters.Add(New SqlParameter("@FacilityDue", DBNull.Value))
                    ' A default Due leaves @FacilityDue as DBNull, so the use row has no due time.
                    If Due <> Nothing Then cmd.Parameters("@FacilityDue").Value = Due
                    cmd.Parameters.Add(New SqlParameter("@Comments", Comments))
                    conn.Open()
                    Try
                        ' ExecuteScalar returns the SCOPE_IDENTITY value from the second
                        ' statement, which becomes the new FacilityUseID.
                        UseFacility = cmd.ExecuteScalar
                        If UseFacility > 0 Then
                            ' The status update runs as a separate statement after the insert and
                            ' is skipped if no positive ID came back.
                            ExecSQLNonQuery("UPDATE tblFAFacilities SET FacilityStatus='I' WHERE FacilityID=" & FacilityID)
                        End If
                    Finally
                        conn.Close()
                    End Try
                    cmd = Nothing
                    conn = Nothing


                Else
                    ResultMsg = "Facility is not ready for checking-in! You will have to update the facility status to 'Available' first"
                End If
            Else
                ResultMsg = "Facility timeslot already booked! You will have to cancel the approved booking before checking-in current user" & vbCrLf & ResultMsg
            End If
        End If

    End Function

    ''' <summary>
    ''' Same path as the booking overload of UseFacility, but it reads the asset booking and calls
    ''' the asset worker.
    ''' </summary>
    Public Function UseAsset(ByVal MyBookingID As Integer, ByVal StartUse As Date, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        UseAsset = -1
        Dim conn As New SqlConnection(ConnStr)
        Dim sSQL As String = "SELECT AssetID, DateTo, RequestedBy FROM tblFAAssetBooking WHERE AssetBookingID=" & MyBookingID
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read() Then
            UseAsset = UseAsset(CInt(r("RequestedBy")), CInt(r("AssetID")), StartUse, CDate(r("DateTo")), MyBookingID, Comments, ResultMsg)
        Else
            ResultMsg = "Invalid Booking ID."
        End If
        r.Close()
        conn.Close()
        r = Nothing
        cmd = Nothing
        conn = Nothing
    End Function

    Public Function UseAsset(ByVal UserID As Integer, ByVal AssetID As Integer, ByVal StartUse As Date, ByVal Due As Date, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        ' Booking ID 0 means a loan with no booking; the use row stores NULL for AssetBookingID.
        UseAsset = UseAsset(UserID, AssetID, StartUse, Due, 0, Comments, ResultMsg)
    End Function

    ''' <summary>
    ''' Mirrors the facility worker: it checks the latest asset use, then the booking slot, then the
    ''' status, and inserts a tblFAAssetUse row whose new ID is returned.
    ''' </summary>
    Private Function UseAsset(ByVal UserID As Integer, ByVal AssetID As Integer, ByVal StartUse As Date, ByVal Due As Date, ByVal MyBookingID As Integer, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        UseAsset = -1
        If StartUse = Nothing Then StartUse = Now

        If AstInUse(AssetID, StartUse) > 0 Then  'in-use
            ResultMsg = "Asset currently in use! Log asset return before loaning to another user"
        Else    'asset's out there!
            If CheckAstBookSlot(AssetID, StartUse, Due, MyBookingID, ResultMsg) = True Then  'no booking or my own booking

                Dim FacStatus As String = GetAstStatus(AssetID)
                ' Both 'I' and 'O' pass. A status of 'O' does not by itself block the loan; the
                ' AstInUse check above decides whether the asset is still out.
                If FacStatus = "I" OrElse FacStatus = "O" Then 'In or Out
                    Dim conn As New SqlConnection(ConnStr)
                    ' ExecuteScalar reads the first column, so the alias on SCOPE_IDENTITY does
                    ' not affect the returned AssetUseID.
                    Dim sSQL As String = "INSERT INTO tblFAAssetUse (AssetID, UserID, AssetBookingID, DateOut, ProcessedOutBy, AssetDue, Comments) VALUES (" & AssetID &
                    ", " & UserID & ", " & IIf(MyBookingID > 0, MyBookingID, "NULL") & ", @DateOut, " & IGWebAppSecure.Main.GetCurrentLoginID & ", @AssetDue, @Comments); SELECT SCOPE_IDENTITY() AS FacilityUseID;"
                    Dim cmd As New SqlCommand(sSQL, conn)
                    cmd.Parameters.Add(New SqlParameter("@DateOut", StartUse))
                    cmd.Parameters.Add(New SqlParameter("@AssetDue", DBNull.Value))
                    If Due <> Nothing Then cmd.Parameters("@AssetDue").Value = Due
                    cmd.Parameters.Add(New SqlParameter("@Comments", Comments))
                    conn.Open()
                    Try
                        UseAsset = cmd.ExecuteScalar
                        If UseAsset > 0 Then
                            ' A successful insert sets the asset to 'O', the code GetAstStatus
                            ' reports for a loaned asset.
                            ExecSQLNonQuery("UPDATE tblFAAssets SET AssetStatus='O' WHERE AssetID=" & AssetID)
                        End If
                    Finally
                        conn.Close()
                    End Try
                    cmd = Nothing
                    conn = Nothing
                Else
                    ResultMsg = "Asset is not ready for loaning! You will have to update the asset status to 'In' first"
                End If

            Else
                ResultMsg = "Asset timeslot already booked! You will have to cancel the approved booking before loaning to the current user" & vbCrLf & ResultMsg
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the UserID of the use row that was closed, or -1. Errors and outcomes are reported
    ''' in ResultMsg, and errors are not raised.
    ''' </summary>
    Public Function EndUseFacility(ByVal FacilityUseID As Integer, ByVal EndUse As Date, Optional ByVal Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
        On Error GoTo L1
        EndUseFacility = -1

        Dim sSQL As String
        If EndUse = Nothing Then EndUse = Now
        Dim conn As New SqlConnection(ConnStr)
        ' The update touches only an open row, and the SELECT returns the row only with this
        ' call's CheckOut, so repeating the call leaves the status alone and reports the ID as
        ' unrecognised.
        sSQL = "UPDATE tblFAFacilityUse SET CheckOut=@CheckOut, Comments=" & SQLQuotes(Comments, DBType.DBStringN) & ", ProcessedChkOutBy=" & IGWebAppSecure.Main.GetCurrentLoginID & " WHERE (FacilityUseID=" & FacilityUseID & ") AND (CheckOut IS NULL); SELECT UserID, CheckIn, CheckOut, FacilityDue, FacilityID FROM tblFAFacilityUse WHERE (FacilityUseID=" & FacilityUseID & ") AND (CheckOut=@CheckOut)"
        Dim cmd As New SqlCommand(sSQL, conn)
        conn.Open()
        ' The same @CheckOut value is used for the update and for the SELECT, which ties the
        ' returned row to this call.
        cmd.Parameters.Add(New SqlParameter("@CheckOut", EndUse))
        Dim r As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If r.Read Then
            ' The facility goes back to 'A' whatever status it had before, using a separate
            ' statement.
            ExecSQLNonQuery("UPDATE tblFAFacilities SET FacilityStatus='A' WHERE FacilityID=" & r("FacilityID"))
            ' DateDiff by day counts calendar-day boundaries, so checking out later on the due day
            ' is on time. A due time of 23:00 with check-out at 00:30 the next day gives 1 and is
            ' reported as late.
            If Not IsDBNull(r("FacilityDue")) AndAlso DateDiff(DateInterval.Day, CDate(r("FacilityDue")), CDate(r("CheckOut"))) > 0 Then
                ResultMsg = "Late check-out from facility - facility check-out due date is " & Format(r("FacilityDue"), "d MMM yyyy, HH:mm")
            Else
                ResultMsg = "Checked-out from facility successfully"
            End If
            EndUseFacility = r("UserID")
        Else
            ResultMsg = "Unrecognised FacilityUseID!"
        End If
        r.Close()
        conn.Close()
L0:
        r = Nothing
        cmd = Nothing
        conn = Nothing
Exit Function
L1:
        ' Any runtime error replaces ResultMsg with the error number and description; the result
        ' stays -1 unless the error came after the UserID was assigned.
        ResultMsg = Err.Number & vbCrLf & Err.Description
        If r IsNot Nothing Then r.Close()
        If conn IsNot Nothing Then conn.Close()
GoTo L0
    End Function


End Module
