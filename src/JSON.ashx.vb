Imports System.Web
Imports System.Web.SessionState
Imports JsonFx.Json
Imports JsonFx.Serialization
Imports JsonFx.Model
Imports Telerik.Web.UI
Imports IGWebAppSecure
Imports BCLogic

''' <summary>
''' Serves AJAX requests for facility bookings. The "Action" request value picks a branch, and each
''' branch builds one SQL batch from the JSON posted in the "data" form field and the current login
''' ID, runs it, and writes a JSON reply through SendJSON or SendJSON_Dynamic. Implementing
''' IReadOnlySessionState gives the handler read access to session state without taking the
''' exclusive session lock, so it can run alongside other requests of the same session.
''' </summary>
Public Class JSON
	Implements System.Web.IHttpHandler, IReadOnlySessionState

    ''' <summary>
    ''' JsonFx reader used once per request to turn the posted "data" string into a late-bound
    ''' object. Because IsReusable returns False, ASP.NET does not give this instance to a second
    ''' request, so the field is not shared between requests.
    ''' </summary>
    Dim JR As New JsonReader

	''' <summary>
	''' Every branch follows the same pattern: reset dt, let ExecSQLDR fill it, then pick the result
	''' code from the row count or from a Success column returned by a stored procedure. An Action
	''' value that matches no Case falls through the Select without this method writing any reply.
	''' </summary>
	Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

		' Any runtime error raised in the branches below jumps to Err_Handler, so the client gets
		' a JSON error reply instead of the exception reaching ASP.NET.
		On Error GoTo Err_Handler

		' The "data" field is parsed for every action, including those that never read jData. Its
		' members (FacilityID, FacBookID and so on) are read late-bound, so their names must match
		' the keys the client posts.
		Dim jData As Object = JR.Read(context.Request.Form("data"))
		Dim Msg As String = String.Empty
		Dim qrystr As String = String.Empty
		Dim RecID As Integer = 0
		' Shared by all branches. Each branch sets it back to Nothing before filling it and then
		' reads dt.Rows directly, so the branches rely on ExecSQLDR leaving a table in it.
		Dim dt As DataTable = Nothing

        ' Params searches the query string, form fields, cookies and server variables, so the
        ' action name may arrive either in the URL or in the POST body.
        Select Case context.Request.Params("Action")

            Case "GetPurpose"
                Dim strGetPurpose As String = String.Empty
                dt = Nothing

                ' All lookup lists share one table keyed by LookupCat. Ordering by DefaultID first
                ' and Description second keeps the configured order and breaks ties
                ' alphabetically.
                strGetPurpose = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'BKPurpose' ORDER BY DefaultID,Description"

                ExecSQLDR(strGetPurpose, dt)

                Dim RV As Object = New Dynamic.ExpandoObject
                ' An empty lookup still gets a reply: RV is sent with the NoRecords code and
                ' without a Tbl member, so the client must check the code before reading Tbl.
                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If

            Case "GetMinistry"

                Dim strMinistry As String = String.Empty
                dt = Nothing

                ' Same lookup pattern as GetPurpose, for the FACGRP category. It is ordered by
                ' DefaultID only, so rows with equal DefaultID come back in no guaranteed order.
                strMinistry = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'FACGRP' ORDER BY DefaultID"

                ExecSQLDR(strMinistry, dt)

                Dim RV As Object = New Dynamic.ExpandoObject

                If dt.Rows.Count > 0 Then

                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If

            Case "GetRoomLayout"

                Dim strRoomLayout As String = String.Empty
                dt = Nothing
                ' Same lookup pattern, for FACLAYOUT rows.
                strRoomLayout = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'FACLAYOUT' ORDER BY DefaultID"

                ExecSQLDR(strRoomLayout, dt)

                Dim RV As Object = New Dynamic.ExpandoObject

                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If

            Case "FacAdminCheck"

                Dim fcQuery As String = String.Empty
                ' Counts how many of the current login's security groups are named in the
                ' AppSettings/FacAdminTarget setting. The setting text lists group names wrapped
                ' in braces: for a Description of "{Admins}{Facilities}", a member of group
                ' Facilities matches the pattern '%{Facilities}%'. The braces keep a group called
                ' "Admin" from matching inside "{Admins}".
                fcQuery = "SELECT COUNT(*) AS FacAdminCount " _
                          & "FROM tblSecGroupPersons P " _
                          & "LEFT JOIN tblSecGroups G ON P.SecGroupID=G.SecGroupID " _
                          & "INNER JOIN (SELECT Description " _
                          & "FROM tblFALookup " _
                          & "WHERE LookupCat='AppSettings' AND LookupKey='FacAdminTarget') R ON (R.Description LIKE '%{' + G.SecGroupName + '}%')" _
                          & "WHERE LoginID=" & GetCurrentLoginID

                dt = Nothing
                ExecSQLDR(fcQuery, dt)

                ' COUNT(*) yields one row, so the client receives the count itself, with 0 meaning
                ' no listed group matched. The else branch runs only if no row comes back at all.
                If dt.Rows.Count > 0 Then
                    SendJSON(ResultCodes.Success, "", dt.Rows(0)("FacAdminCount"))
                Else
                    SendJSON(ResultCodes.SavingError, "Fail checking facility admin")
                End If

            Case "GetFacDetails"

                Dim strFacDet As String = String.Empty

                dt = Nothing

                ' Returns every column of the facility row whose ID was posted. The ID passes
                ' through NZInt with a fallback of 0 before it is appended to the query.
                strFacDet = "SELECT * FROM tblFAFacilities WHERE FacilityID=" & NZInt(jData.FacilityID, 0)

                ExecSQLDR(strFacDet, dt)
                Dim RV As Object = New Dynamic.ExpandoObject
                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If
            Case "GetEquip"

                Dim strEquip As String = String.Empty
                dt = Nothing

                ' Equipment types come back with all lookup columns, in ascending DefaultID order,
                ' not only the LookupKey and Description returned by the other lookup actions.
                strEquip = "SELECT * FROM tblFALookup WHERE LookupCat='EQTYPE' ORDER BY DefaultID ASC"

                ExecSQLDR(strEquip, dt)

                Dim RV As Object = New Dynamic.ExpandoObject

                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If
            Case "GetCtcList"

                Dim strCtcLs As String = String.Empty

                dt = Nothing

                ' Limits the contact rows to the current login and to rows whose Organisation is
                ' NULL or empty. ISNULL turns NULL into '', so LEN returns 0 in both cases.
                strCtcLs = "SELECT * FROM vwCtcPRoles WHERE LoginID=" & NZInt(GetCurrentLoginID, 0) & " AND LEN(ISNULL(Organisation,''))=0"

                ExecSQLDR(strCtcLs, dt)
                Dim RV As Object = New Dynamic.ExpandoObject
                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If
            Case "GetFacBookType"
                Dim strFacBktype As String = String.Empty
                dt = Nothing

                ' Same lookup pattern, for FBTYPE booking types.
                strFacBktype = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'FBTYPE' ORDER BY DefaultID"

                ExecSQLDR(strFacBktype, dt)
                Dim RV As Object = New Dynamic.ExpandoObject

                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If

            ' Despite its name, this action creates a booking: it runs spFA_FacNewBooking and
            ' returns the new master booking ID and the procedure's message.
            Case "GetBooking"

                Dim StrFacBook As String = String.Empty
                dt = Nothing

                ' One batch declares the two OUTPUT variables, sets @RequestDt from the server's
                ' GETDATE(), calls the procedure, then SELECTs the outputs so ExecSQLDR gets them
                ' back as a one-row table. Arguments are positional, so their order must match the
                ' procedure's parameter list. The current login ID is passed twice, and the two
                ' literal '' values fill fixed slots after Comment.
                StrFacBook = "DECLARE @MasterFacBookingID int, @ReturnMsg nvarchar(800); DECLARE @RequestDt smalldatetime;SET @RequestDt=GETDATE();" _
                             & "EXEC spFA_FacNewBooking " _
                             & SQLQuotes(jData.FacBookType, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.FacID, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateFrom, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateTill, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.SetupTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.TeardownTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Title, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Purpose, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Equip, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.RequestComment, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Comment, DBType.DBStringN) & "," _
                             & "'',''," _
                             & NZInt(jData.Capacity, 0) & "," _
                             & SQLQuotes(jData.Mobile, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Email, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData3, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData4, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData5, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData6, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData7, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyRequestor, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile2, DBType.DBStringN) & "," _
                             & "@RequestDt," _
                             & NZInt(GetCurrentLoginID, 0) & "," _
                             & NZInt(GetCurrentLoginID, 0) & "," _
                             & NZInt(jData.SetApprove, 0) _
                             & ",@MasterFacBookingID OUTPUT, @ReturnMsg OUTPUT; SELECT @MasterFacBookingID AS MasterFacBookingID, @ReturnMsg AS ReturnMsg;"


                ' The whole batch is logged at debug level before it runs, so a failing statement
                ' appears in the log ahead of the error that Err_Handler records.
                ModuleLog(StrFacBook, SeverityLvl.DebugInfo)

                ExecSQLDR(StrFacBook, dt)
                Dim RV As Object = New Dynamic.ExpandoObject
                ' The batch ends with a SELECT of the outputs, so a completed run gives one row;
                ' the client reads MasterFacBookingID and ReturnMsg from Tbl.
                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If

            Case "GetFacID"
                Dim strGetFacID As String = String.Empty
                ' Finds the ID by facility name, passed through SQLQuotes as an nvarchar value. If
                ' several facilities share the name, only the first returned row's ID is sent.
                strGetFacID = "SELECT FacilityID FROM tblFAFacilities WHERE Facility=" & SQLQuotes(jData.Fac, DBType.DBStringN)
                dt = Nothing
                ExecSQLDR(strGetFacID, dt)
                If dt.Rows.Count > 0 Then
                    ' The reply carries the bare FacilityID. When no facility matches, the client
                    ' gets the SavingError code instead.
                    SendJSON(ResultCodes.Success, "", dt.Rows(0)("FacilityID"))
                Else
                    SendJSON(ResultCodes.SavingError, "Fail retrieving facility")
                End If

            Case "GetFacBookingInfo"
                Dim getFacBook As String = String.Empty

                dt = Nothing

                ' The LEFT JOINs keep the booking row even when the requester has no vwCtcPRoles
                ' row or the purpose has no BKPurpose lookup row. In those cases the joined
                ' columns are NULL, and ISNULL turns PurposeDesc into ''.
                getFacBook = "SELECT FB.*,PR.DisplayName AS DisplayName,PR.Email1 AS Email,PR.Mobile AS Mobile, " _
                             & "ISNULL(FL.LookupKey,'') AS PurposeDesc " _
                             & "FROM tblFAFacilityBooking FB " _
                             & "LEFT JOIN vwCtcPRoles PR ON FB.RequestedBy=PR.LoginID " _
                             & "LEFT JOIN tblFALookup FL ON FB.Purpose=FL.LookupKey AND FL.LookupCat='BKPurpose' " _
                             & "WHERE FB.FacilityBookingID=" & NZInt(jData.BKID, 0)
                ExecSQLDR(getFacBook, dt)
                Dim RV As Object = New Dynamic.ExpandoObject
                If dt.Rows.Count > 0 Then
                    RV.Tbl = New JSONRetTbl(dt)
                    SendJSON_Dynamic(ResultCodes.Success, Msg, RV)
                Else
                    SendJSON_Dynamic(ResultCodes.NoRecords, Msg, RV)
                End If


            ' The update runs in two steps. It first finds who requested the booking, then calls
            ' spFA_FacUpdBooking with that requester in the slot where the new-booking call passes
            ' the current login.
            Case "UpdateFacBooking"

                Dim vCurBkRequest As String = String.Empty
                vCurBkRequest = "SELECT RequestedBy FROM tblFAFacilityBooking WHERE FacilityBookingID=" _
                                & NZInt(jData.FacBookID, 0)
                ' CInt turns the scalar result into a login ID. A value of 0 or less sends the
                ' update down the else branch.
                Dim blChkRequester As Integer = CInt(ExecSQLScalar(vCurBkRequest))
                ' Example: booking 42, requested by login 7 and edited by login 9, passes 7 and
                ' then 9 in the two login slots. If the lookup gives 0, both slots get 9.
                If blChkRequester > 0 Then
                    ' The positional argument list follows spFA_FacNewBooking's, except that it
                    ' starts with the booking ID, leaves out Mobile and Email, has no request
                    ' date, and returns a @Success bit instead of a new booking ID.
                    vCurBkRequest = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" _
                             & "EXEC [dbo].[spFA_FacUpdBooking] " _
                             & NZInt(jData.FacBookID, 0) & "," _
                             & SQLQuotes(jData.FacBookType, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.FacID, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateFrom, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateTill, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.SetupTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.TeardownTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Title, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Purpose, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Equip, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.RequestComment, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Comment, DBType.DBStringN) & "," _
                             & "'',''," _
                             & NZInt(jData.Capacity, 0) & "," _
                             & SQLQuotes(jData.CustomData1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData3, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData4, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData5, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData6, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData7, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyRequestor, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile2, DBType.DBStringN) & "," _
                             & NZInt(blChkRequester, 0) & "," _
                             & NZInt(GetCurrentLoginID, 0) & "," _
                             & NZInt(jData.SetApprove, 0) _
                             & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
                Else
                    ' Used when no requester was found. It is identical to the batch above except
                    ' that the current login ID also fills the requester slot.
                    vCurBkRequest = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" _
                             & "EXEC [dbo].[spFA_FacUpdBooking] " _
                             & NZInt(jData.FacBookID, 0) & "," _
                             & SQLQuotes(jData.FacBookType, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.FacID, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateFrom, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.DateTill, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.SetupTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.TeardownTime, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Title, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Purpose, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Equip, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.RequestComment, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.Comment, DBType.DBStringN) & "," _
                             & "'',''," _
                             & NZInt(jData.Capacity, 0) & "," _
                             & SQLQuotes(jData.CustomData1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData3, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData4, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData5, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData6, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.CustomData7, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyRequestor, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.NotifyOther2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile1, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherName2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherEmail2, DBType.DBStringN) & "," _
                             & SQLQuotes(jData.OtherMobile2, DBType.DBStringN) & "," _
                             & NZInt(GetCurrentLoginID, 0) & "," _
                             & NZInt(GetCurrentLoginID, 0) & "," _
                             & NZInt(jData.SetApprove, 0) _
                             & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
                End If

                ' Logged before execution, like the new-booking batch.
                ModuleLog(vCurBkRequest, SeverityLvl.DebugInfo)

                dt = Nothing
                ExecSQLDR(vCurBkRequest, dt)

                ' Reads the first row without checking the row count; the batch's closing SELECT
                ' supplies that row. Any non-zero Success counts as True, so a bit of 1 gives
                ' Success and 0 gives SavingError. ReturnMsg is sent both as the message and as
                ' the data value.
                If NZInt(dt.Rows(0)("Success")) Then
                    SendJSON(ResultCodes.Success, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                Else
                    SendJSON(ResultCodes.SavingError, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                End If

            Case "ApproveFacBook"

                Dim strApproveFacBook As String = String.Empty

                ' Approval sends the booking ID, the approving login and the admin's comments. The
                ' outputs come back as a one-row table, as in the update.
                strApproveFacBook = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" _
                                    & "EXEC [dbo].[spFA_FacBooking_Approve] " _
                                    & NZInt(jData.FacBookID, 0) & "," _
                                    & NZInt(GetCurrentLoginID, 0) & "," _
                                    & SQLQuotes(jData.AdminComments, DBType.DBStringN) _
                                    & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"

                dt = Nothing

                ExecSQLDR(strApproveFacBook, dt)

                ' Same Success/ReturnMsg reply as UpdateFacBooking.
                If NZInt(dt.Rows(0)("Success")) Then
                    SendJSON(ResultCodes.Success, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                Else
                    SendJSON(ResultCodes.SavingError, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                End If

            ' Same argument list as ApproveFacBook, sent to spFA_FacBooking_Reject, so the admin's
            ' comments accompany the rejection.
            Case "RejectFacBook"

                Dim strApproveFacBook As String = String.Empty

                strApproveFacBook = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" _
                                    & "EXEC [dbo].[spFA_FacBooking_Reject] " _
                                    & NZInt(jData.FacBookID, 0) & "," _
                                    & NZInt(GetCurrentLoginID, 0) & "," _
                                    & SQLQuotes(jData.AdminComments, DBType.DBStringN) _
                                    & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"

                dt = Nothing

                ExecSQLDR(strApproveFacBook, dt)

                If NZInt(dt.Rows(0)("Success")) Then
                    SendJSON(ResultCodes.Success, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                Else
                    SendJSON(ResultCodes.SavingError, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                End If

            Case "CancelFacBook"

                Dim strCancelFacBk As String = String.Empty

                ' Cancellation passes only the booking ID and the current login; no comments are
                ' sent.
                strCancelFacBk = "DECLARE @ReturnMsg nvarchar(800), @Success BIT;" _
                                 & "EXEC [spFA_FacBooking_Cancel] " _
                                 & NZInt(jData.FacBookID, 0) & "," _
                                 & NZInt(GetCurrentLoginID, 0) _
                                 & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"

                dt = Nothing

                ExecSQLDR(strCancelFacBk, dt)

                ' Same Success/ReturnMsg reply as the other stored-procedure actions.
                If NZInt(dt.Rows(0)("Success")) Then
                    SendJSON(ResultCodes.Success, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                Else
                    SendJSON(ResultCodes.SavingError, NZStr(dt.Rows(0)("ReturnMsg")), NZStr(dt.Rows(0)("ReturnMsg")))
                End If

        End Select


        ' Exit Sub stops normal completion from falling into Err_Handler, which would otherwise
        ' send a second, error reply after the real one.
        Exit Sub

' Reached from any failing line after On Error. It logs Err.Number, Err.Description and
' Err.ToString, then answers with the NoAccess_NoLogin code and a generic retry message, so the
' client never sees the underlying error text.
Err_Handler:
        ModuleLog("Error in FacAssetMgmt2.JSON.ashx.ProcessRequest() : " & CStr(Err.Number) & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorLogOnly)
        SendJSON(ResultCodes.NoAccess_NoLogin, "AJAX Error-Please retry. If this happens again, please inform support.")

	End Sub

	''' <summary>
	''' Returning False makes ASP.NET create a new handler instance for each request, so the JR
	''' field is never used by two requests.
	''' </summary>
	ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
		Get
			Return False
		End Get
    End Property

End Class
