Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Globalization
Imports PeterBlum.PetersDatePackage 'Used to load Peter's Date Package
Imports System.Web
Imports BizCubeMain.modPageHelper

Partial Public Module sqlFAMgmtFunctions

#Region "UseTables"
	Public Function EndUseAsset(AssetUseID As Integer, EndUse As Date, Optional Comments As String = "", Optional ByRef ResultMsg As String = "") As Integer
		'Updates Assetuse record with time (and optional comment) in (and Logged In UserID as ProcessedInBy) and sets asset status to 'I' (ready)
		On Error GoTo MyError

		Dim SQL As String
		Dim cm As SqlCommand
		Dim conn As SqlConnection
		Dim RS As SqlDataReader
		Dim RetVal As Integer = -1

		'Provide DateIn of current date-time if DateIn not specified
		If EndUse = Nothing Then EndUse = Now

		conn = New SqlConnection(ConnStr)
		' The DateIn IS NULL filter leaves an already returned record untouched, and the
		' SELECT reads the record only with this call's DateIn, so a repeat call leaves the
		' asset's status alone and reports the ID as unrecognised.
		SQL = "UPDATE tblFAAssetUse SET DateIn=@DateIn, Comments=" & SQLQuotes(Comments, DBType.DBStringN) &
			", ProcessedInBy=" & IGWebAppSecure.Main.GetCurrentLoginID &
			" WHERE (AssetUseID=" & AssetUseID & ") AND (DateIn IS NULL); " &
			"SELECT UserID, DateOut, DateIn, AssetDue, AssetID FROM tblFAAssetUse WHERE (AssetUseID=" & AssetUseID & ") AND (DateIn=@DateIn)"
		cm = New SqlCommand(SQL, conn)

		conn.Open()
		cm.Parameters.Add(New SqlParameter("@DateIn", EndUse))

		' The UPDATE yields no result set, so Read sees the row from the SELECT.
		RS = cm.ExecuteReader(CommandBehavior.SingleRow)
		If RS.Read Then
			' The asset status is updated before the due date is read, so it is already 'I'
			' whatever the late check does next.
			ExecSQLNonQuery("UPDATE tblFAAssets SET AssetStatus='I' WHERE AssetID=" & RS("AssetID"), 240, False, "")
			' DateDiff by Day counts calendar-day boundaries, so a return later on the due day
			' is not late. Due at 10:00 and returned at 23:59 that day gives 0; returned at
			' 00:30 the next day gives 1 and is reported late.
			If DateDiff(DateInterval.Day, RS("AssetDue"), RS("DateIn")) > 0 Then
				ResultMsg = "Late return from asset - asset return due date is " & Format(RS("AssetDue"), "d MMM yyyy, HH:mm")
			Else
				ResultMsg = "Returned asset successfully"
			End If
			RetVal = RS("UserID")
		Else
			ResultMsg = "Unrecognised AssetUseID!"
		End If
		RS.Close()
		conn.Close()

MyExit:
		RS = Nothing
		cm = Nothing
		conn = Nothing
		' -1 unless a record was read, otherwise the borrower's UserID.
		EndUseAsset = RetVal
		Exit Function
MyError:
		If RS IsNot Nothing Then RS.Close()
		If conn IsNot Nothing Then conn.Close()
		ResultMsg = Err.Number & vbCrLf & Err.Description
		Resume MyExit
	End Function

	Public Function DelUseFacility(FacilityUseID As Integer, Optional ByRef ResultMsg As String = "") As Boolean
		Dim SQL As String = "DELETE FROM tblFAFacilityUse WHERE (FacilityUseID=" & FacilityUseID & ")"

		' True only when at least one row was deleted.
		If ExecSQLNonQuery(SQL, 240, False, "") > 0 Then
			DelUseFacility = True
		Else
			ResultMsg = "Invalid FacilityUseID specified!"
		End If
	End Function

	Public Function DelUseAsset(AssetUseID As Integer, Optional ByRef ResultMsg As String = "") As Boolean
		Dim SQL As String = "DELETE FROM tblFAAssetUse WHERE (AssetUseID=" & AssetUseID & ")"

		If ExecSQLNonQuery(SQL, 240, False, "") > 0 Then
			DelUseAsset = True
		Else
			ResultMsg = "Invalid AssetUseID specified!"
		End If
	End Function

#End Region

	Friend Sub Swap(ByRef A As Object, ByRef B As Object)
		On Error GoTo err_Swap
		' Swaps only when both runtime types match; otherwise both stay unchanged. A Nothing
		' argument raises, which is logged, and nothing is swapped.
		If A.GetType Is B.GetType Then
			Dim tmp As Object = A
			A = B
			B = tmp
		End If
		Exit Sub
err_Swap:
		ModuleLog("ErNo/Msg: " & Err.Number & "/" & Err.Description)
	End Sub

	''' <summary>
	''' GetInt() function which is usually used with a request to confirm the provided Data is a valid Integer
	''' </summary>
	''' <param name="Data"></param>
	''' <returns></returns>
	Friend Function GetInt(ByVal Data As String) As Integer
		'Assume the caller passes the value of a query string variable, e.g. Request("var1") for page.aspx?var1=data
		'Blank/Null Result throws an Error also tests if the data is a number or not by trying to convert it, which causes an error to be thrown
		' Returns results of -1 if there was any error (Default to a negative inv id)
		' returning a value of Zero can depend on the type of information being requested
		' and can be valid for tracking.
		On Error Resume Next
		Dim sTemp As Integer = -1
		' A blank or non-numeric value fails the conversion and leaves -1, but a decimal
		' string is rounded instead of rejected, e.g. "7.6" returns 8.
		sTemp = Data
		Return sTemp
	End Function

	''' <summary>
	''' GetDate() function which is used to determine if a user request is of a specific date value requestion
	''' </summary>
	''' <param name="Data"></param>
	''' <returns></returns>
	Friend Function GetDate(ByVal Data As String) As Date
		'Assume the caller passes the value of a query string variable, e.g. Request("var2") for page.aspx?var1=data&var2=2000-11-20, which returns just 2000-11-20 into this function.
		'Blank/Null Result throws an Error also tests if the data is a date or not by trying to convert it, which causes an error to be thrown
		'Error returns the oldest tracked date for an Error
		On Error Resume Next
		Dim sTemp As Date
		sTemp = Nothing
		' A failed conversion leaves Nothing, which for Date is 1 Jan 0001. Parsing follows
		' the current culture.
		sTemp = Data
		Return sTemp
	End Function

	''' <summary>
	''' Saves the referrer page URL as well as its QueryString collection into the ViewState bag as defined for the current page
	''' (referrer &amp; qs items respectively).
	''' </summary>
	''' <param name="vs">The ViewState bag of the current ASPX page</param>
	Friend Sub SaveReferrer(vs As System.Web.UI.StateBag)
		'*** Cache the Query String initially specified in order to
		'*** return to the current page with its intial view state of the currently displayed item
		vs("referrer") = If(HttpContext.Current.Request.UrlReferrer Is Nothing, "../Main.aspx", HttpContext.Current.Request.UrlReferrer.GetLeftPart(UriPartial.Path))
		' This is the query string of the current request, not of the referrer; BackToReferrer
		' appends it to the referrer's path.
		vs("qs") = HttpContext.Current.Request.ServerVariables("QUERY_STRING")
	End Sub
	''' <summary>
	''' Returns to the referring page appending the querystring present at the time the first referring page was initially loaded.
	''' </summary>
	''' <param name="vs">Stored view state object which contains the 'qs' item for the current page.</param>
	Friend Sub BackToReferrer(vs As System.Web.UI.StateBag)
		'*** Return to Referring Screen
		HttpContext.Current.Response.Redirect(vs("referrer") & IIf(Len(vs("qs")) > 0, "?" & vs("qs"), ""))
	End Sub

	Public Sub CreateMessageAlert(ByRef aspxPage As System.Web.UI.Page, strMessage As String, strKey As String)
		Dim strScript As String = "<script language= Javascript> alert('" & EncodeJsString(strMessage) & "' )</script>"

		' One alert per key per page; a second message with the same key is dropped.
		If Not aspxPage.ClientScript.IsStartupScriptRegistered(strKey) Then
			aspxPage.ClientScript.RegisterStartupScript(aspxPage.GetType, strKey, strScript)
		End If
	End Sub

	Public Function JSPopupWindowHTML(url As String, windowID As String, caption As String, width As Integer, height As Integer, resizable As Boolean, scrollbars As Boolean) As String
		Dim strResizable As String = IIf(resizable, "yes", "no")
		Dim strScrollbars As String = IIf(scrollbars, "yes", "no")
		Const dq As Char = """"c

		' url, windowID and caption go in as they are, inside single-quoted script within a
		' double-quoted attribute, so they must not contain either quote. The browser centres
		' the window: a screen 1920 wide and width 800 give left 560.
		Return "<a href=" & dq & "javascript:;" & dq & " onclick=" & dq & "window.open('" & url & "','" & windowID & "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height & ")/2+',resizable=" & strResizable &
			",scrollbars=" & strScrollbars & "')" & dq & ">" & caption & "</a>"
	End Function
	Public Function JSPopupWindowHTMLCONFIRM(url As String, windowID As String, caption As String, width As Integer, height As Integer, resizable As Boolean, scrollbars As Boolean) As String
		Dim strResizable As String = IIf(resizable, "yes", "no")
		Dim strScrollbars As String = IIf(scrollbars, "yes", "no")
		Const dq As Char = """"c 'double quote

		' The window opens only if the user accepts the confirm prompt.
		Return "<a href=" & dq & "javascript:;" & dq & " onclick=" & dq & "if(confirm('Are you Sure?')) " & "{window.open('" & url & "','" & windowID & "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height & ")/2+',resizable=" & strResizable &
			",scrollbars=" & strScrollbars & "')}" & dq & ">" & caption & "</a>"
	End Function
	' New function to allow any item to pop open JS window when selected.  It allows for any HTML form
	' button, menu item, popup, etc to integrate the JS popup window into the url string
	' Would have to create an onclick="xxxxxxxx" then add the JSPopupWindowCall dataitem
	Public Function JSPopupWindowCall(url As String, windowID As String, width As Integer, height As Integer, resizable As Boolean, scrollbars As Boolean) As String
		Dim strResizable As String = IIf(resizable, "yes", "no")
		Dim strScrollbars As String = IIf(scrollbars, "yes", "no")
		Const dq As Char = """"c 'double quote

		' Returns only the window.open expression for an onclick attribute. It contains single
		' quotes, so that attribute must be double-quoted.
		Return "window.open('" & url & "','" & windowID & "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height & ")/2+',resizable=" & strResizable &
			",scrollbars=" & strScrollbars & "')"
	End Function
	Public Sub UpdPeterDateTime(DateTimeVal As Object, DTBox As TimeOfDayTextBox, DateBox As DateTextBox, DefaultAsNow As Boolean)
		' Only DBNull counts as empty here; DateBox is written only when clearing.
		If Not IsDBNull(DateTimeVal) Then
			DTBox.xDateTime = CType(DateTimeVal, Date)
		Else
			If DefaultAsNow Then
				DTBox.xDateTime = Now
			Else
				DTBox.Text = ""
				DateBox.Text = ""
			End If
		End If
	End Sub

	Public Sub AddColumn(ColName As String, ColData As String, ByRef dt As DataTable)
		Dim dc As New DataColumn()

		dc.ColumnName = ColName
		dc.Caption = ColData
		' The column type defaults to String; a duplicate name raises.
		dt.Columns.Add(dc)

		dc = Nothing
	End Sub

	Public Enum CompareTypeName
		LessThan = 0
		LessThanEqual = 1
		Equal = 2
		GreaterThanEqual = 3
		GreaterThan = 4
		NotEqual = 5
		LikeCompare = 6
	End Enum
	Private Function GetCompareSymbol(CompareType As CompareTypeName) As String
		Select Case CompareType
			Case CompareTypeName.Equal
				Return " = "
			Case CompareTypeName.GreaterThan
				Return " > "
			Case CompareTypeName.GreaterThanEqual
				Return " >= "
			Case CompareTypeName.LessThan
				Return " < "
			Case CompareTypeName.LessThanEqual
				Return " <= "
			Case CompareTypeName.LikeCompare
				Return " LIKE "
			Case CompareTypeName.NotEqual
				Return " <> "
			Case Else
				' Each symbol has surrounding spaces so it can sit between two operands; an
				' undefined value gives "".
				Return ""
		End Select
	End Function

	Public Enum NotificationType
		NotifyRequestor = 0
		NotifyAdmin = 1
	End Enum

	Public Sub AddNewGroup(FacilityName As String, ByRef dt As DataTable)
		Dim dr As DataRow

		dr = dt.NewRow()
		' The table's first column must accept a string; the "[NewGroup]" prefix marks the
		' row.
		dr(0) = "[NewGroup]" & FacilityName

		dt.Rows.Add(dr)

		dr = Nothing
	End Sub

	Public Function IsFacilityID(CheckVal As String) As Integer
		On Error GoTo err_IsFacilityID
		Dim FacID As Integer
		IsFacilityID = -1
		' A code is the prefix letter, the numeric ID, then one check letter; Mid drops the
		' first and last characters. Input shorter than two characters or with a non-numeric
		' middle raises and falls through to the label, leaving -1.
		FacID = Mid(CheckVal, 2, Len(CheckVal) - 2)
		If UCase(Left(CheckVal, 1)) = "F" And GenFacChkSum(FacID) = UCase(Right(CheckVal, 1)) Then
			IsFacilityID = FacID
		End If
err_IsFacilityID:
	End Function
	Public Function GenFacChkSum(FacilityID As Integer) As String
		GenFacChkSum = Nothing
		' The check letter is the ID Mod 13 mapped onto A, C, E ... Y. For example, 27 Mod 13
		' = 1 gives "C", so "F27C" is valid. Negative IDs give a negative remainder, match no
		' case and return Nothing, so they never validate.
		Select Case FacilityID Mod 13
			Case 0
				GenFacChkSum = "A"
			Case 1
				GenFacChkSum = "C"
			Case 2
				GenFacChkSum = "E"
			Case 3
				GenFacChkSum = "G"
			Case 4
				GenFacChkSum = "I"
			Case 5
				GenFacChkSum = "K"
			Case 6
				GenFacChkSum = "M"
			Case 7
				GenFacChkSum = "O"
			Case 8
				GenFacChkSum = "Q"
			Case 9
				GenFacChkSum = "S"
			Case 10
				GenFacChkSum = "U"
			Case 11
				GenFacChkSum = "W"
			Case 12
				GenFacChkSum = "Y"
		End Select
	End Function

	Public Function IsAssetID(CheckVal As String) As Integer
		On Error GoTo err_IsAssetID
		Dim AstID As Integer
		IsAssetID = -1
		AstID = Mid(CheckVal, 2, Len(CheckVal) - 2)
		If UCase(Left(CheckVal, 1)) = "A" And GenAstChkSum(AstID) = UCase(Right(CheckVal, 1)) Then
			IsAssetID = AstID
		End If
err_IsAssetID:
	End Function
	Public Function GenAstChkSum(AssetID As Integer) As String
		GenAstChkSum = Nothing
		' Same scheme on B, D, F ... Z, which shares no letter with the facility set; 27 gives
		' "D", so asset 27 is "A27D".
		Select Case AssetID Mod 13
			Case 0
				GenAstChkSum = "B"
			Case 1
				GenAstChkSum = "D"
			Case 2
				GenAstChkSum = "F"
			Case 3
				GenAstChkSum = "H"
			Case 4
				GenAstChkSum = "J"
			Case 5
				GenAstChkSum = "L"
			Case 6
				GenAstChkSum = "N"
			Case 7
				GenAstChkSum = "P"
			Case 8
				GenAstChkSum = "R"
			Case 9
				GenAstChkSum = "T"
			Case 10
				GenAstChkSum = "V"
			Case 11
				GenAstChkSum = "X"
			Case 12
				GenAstChkSum = "Z"
		End Select
	End Function

	Public Function ConvField2Display(Fieldname As String, FieldData As String()) As String
		Dim x As Integer
		ConvField2Display = Fieldname
		' FieldData is a flat list of triples: field name, display name, search name. There is
		' no early exit, so the last case-insensitive match wins. No match returns Fieldname
		' unchanged, and an empty array skips the loop.
		For x = 0 To UBound(FieldData) Step 3
			If StrComp(FieldData(x), Fieldname, vbTextCompare) = 0 Then ConvField2Display = FieldData(x + 1)
		Next x
	End Function
	Public Function ConvField2Search(Fieldname As String, FieldData As String()) As String
		Dim x As Integer
		ConvField2Search = Fieldname
		For x = 0 To UBound(FieldData) Step 3
			If StrComp(FieldData(x), Fieldname, vbTextCompare) = 0 Then ConvField2Search = FieldData(x + 2)
		Next x
	End Function

	Private Function GetDTFI() As DateTimeFormatInfo
		On Error Resume Next
		GetDTFI = New DateTimeFormatInfo()
		GetDTFI.DateSeparator = " "
		' Dates use a two-digit day, the month number and a four-digit year, separated by
		' spaces.
		GetDTFI.ShortDatePattern = "dd MM yyyy"
		Return GetDTFI
	End Function

	''' <summary>
	''' Verify if the user has permission to access a specific area in the application. The list of areas is defined in the tblAccessLinks table
	''' </summary>
	''' <param name="Target">The name of the function defined in tblAccessLinks.</param>
	''' <returns>True if the user has permission, False otherwise.</returns>
	''' <remarks>
	''' If more than 1 target is specified, the value returned is True if permission to access any of the targets is available.
	''' The check is made across all links defined for the user.
	''' </remarks>
	Public Function CheckUserAccess(Target As String, Optional addBrackets As Boolean = True) As Boolean
		Dim Targets() As String
		Dim x As Integer
		Dim sTarget As String

		Targets = Split(Target, ";")
		For x = 0 To Targets.Length - 1
			sTarget = Targets(x)
			If addBrackets Then
				' Braces make the match whole-name, so "{Fac}" is not found inside
				' "{FacAdmin}". Without them this is a plain case-insensitive substring search
				' of the session string.
				sTarget = "{" & Trim(sTarget) & "}"
			End If
			CheckUserAccess = InStr(HttpContext.Current.Session("recipientstring"), Trim(sTarget), CompareMethod.Text) > 0
			' Stops at the first target found, so targets separated by ";" are OR'ed.
			If CheckUserAccess Then Exit For
		Next
	End Function
	Public Function IsOverallFacAdmin() As Boolean
		Return CheckUserAccess(OverallFacAdminTarget, False)
	End Function

	Public Function GetUserPermissionLevel(FacilityID As Integer, Optional ByVal BookingType As String = "") As Integer
		Dim sql As String

		sql = "SELECT dbo.fnFA_GetUserPermissionLevel(" & IGWebAppSecure.Main.GetCurrentLoginID & ", " & SQLQuotes(FacilityID, DBType.DBStringN) & "," & SQLQuotes(BookingType, DBType.DBStringN) & ")" 'Unlike normal SQL Strings - No need to add 'Nz()' around NULL and cast dbnull values to strings when using fnXXX functions.

		' No result or NULL gives level 0.
		GetUserPermissionLevel = NZInt(ExecSQLScalar(sql, 240, False, ""), 0)
	End Function

	Public Function CheckBooking(DateFrom As Date, DateTill As Date, FacilityID As Integer, FacilityBookingID As Integer, ByVal BookingType As String, Optional ByRef strError As String = Nothing) As Boolean
		Dim sql As String, strTempError As String

		sql = "SELECT dbo.fnFA_CheckBooking(" & SQLQuotes(DateFrom, DBType.DBShortDateTime) & "," & SQLQuotes(DateTill, DBType.DBShortDateTime) & "," & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID, DBType.DBNumeric) & "," & SQLQuotes(FacilityID, DBType.DBNumeric) & "," & SQLQuotes(FacilityBookingID, DBType.DBNumeric) & "," & SQLQuotes(BookingType, DBType.DBStringN) & ")" 'Unlike normal SQL Strings - No need to add 'Nz()' around NULL and cast dbnull values to strings when using fnXXX functions.

		strTempError = NZStr(ExecSQLScalar(sql, 240, False, ""), "")

		' The database function returns clash text; NULL or empty means no clash.
		CheckBooking = (Len(strTempError) = 0)

		' Appends rather than replaces, so a caller can gather messages over several checks.
		strError = strError & strTempError
	End Function

	Friend Sub CloseWindow(Pg As System.Web.UI.Page, Optional Message As String = "", Optional RefreshParent As Boolean = False, Optional RefreshParentValue As String = "1")
		' The script refreshes the parent, then alerts, then closes. The parent is only
		' submitted when it is still open and has an element with id hRefresh, which receives
		' RefreshParentValue before its first form posts.
		Pg.ClientScript.RegisterClientScriptBlock(Pg.GetType(), "closeme", IIf(RefreshParent, "if (top.window.opener && !top.window.opener.closed) {if (top.window.opener.document.getElementById('hRefresh') != null) {top.window.opener.document.getElementById('hRefresh').value = '" & EncodeJsString(RefreshParentValue) & "';top.window.opener.document.forms[0].submit();}}", "") & IIf(Len(Message) > 0, "alert('" & EncodeJsString(Message) & "');", "") & "self.close();", True)
	End Sub

	Friend Sub RefreshParent(Pg As System.Web.UI.Page, Optional RefreshParentValue As String = "1")
		Pg.ClientScript.RegisterClientScriptBlock(Pg.GetType(), "refreshparent", "if (top.window.opener && !top.window.opener.closed) {if (top.window.opener.document.getElementById('hRefresh') != null) {top.window.opener.document.getElementById('hRefresh').value = '" & EncodeJsString(RefreshParentValue) & "';top.window.opener.document.forms[0].submit();}}", True)
	End Sub

	Friend Sub ModuleLog(ByVal strData As String, Optional NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ForceLogToTxtFile As Boolean = False, Optional ForceDoNotLogToDB As Boolean = False)
		' Every entry from this module is tagged "FacAssetMgmt2".
		Log("FacAssetMgmt2", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
	End Sub

End Module

Public Class StaffGuide
	Inherits System.Web.UI.Page

	Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

	End Sub

End Class
