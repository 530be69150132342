' Stand-in for IGWebAppSecure.Main: the sign-in and security layer's helper module (login identity, target conditions, access links, popup script).
Imports System.Text
Imports System.Web
Imports System.Web.UI

Namespace IGWebAppSecure
    Public Module Main
        ''' <summary>The login the SignInModule signed in for this request (Session "LoginID"); 0 when none.</summary>
        Public Function GetCurrentLoginID() As Integer
            Dim ctx = HttpContext.Current
            If ctx Is Nothing OrElse ctx.Session Is Nothing Then Return 0
            Dim v = ctx.Session("LoginID")
            If v Is Nothing OrElse Not IsNumeric(v) Then Return 0
            Return CInt(v)
        End Function

        Public Function GetCurrentDispName() As String
            Return GetDisplayName(GetCurrentLoginID())
        End Function

        Public Function GetDisplayName(LoginID As Integer) As String
            If LoginID <= 0 Then Return ""
            Dim v = Scalar("SELECT DispName FROM tblSecLogins WHERE LoginID = @id", "@id", LoginID)
            Return If(v Is Nothing, "", CStr(v))
        End Function

        ''' <summary>The login whose LoginName or DispName is Name; 0 when none.</summary>
        Public Function GetLoginID(Name As String) As Integer
            If String.IsNullOrWhiteSpace(Name) Then Return 0
            Dim v = Scalar("SELECT LoginID FROM tblSecLogins WHERE LoginName = @n OR DispName = @n ORDER BY LoginID", "@n", Name.Trim())
            Return If(v Is Nothing, 0, CInt(v))
        End Function

        Public Function GetSecGroupID(GroupName As String) As Integer
            If String.IsNullOrWhiteSpace(GroupName) Then Return 0
            Dim v = Scalar("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName = @n", "@n", GroupName.Trim())
            Return If(v Is Nothing, 0, CInt(v))
        End Function

        ''' <summary>The login's own display name followed by the names of its security groups.</summary>
        Friend Function GetRecipientNames(LoginID As Integer) As List(Of String)
            Dim names As New List(Of String)
            If LoginID <= 0 Then Return names
            Dim disp = GetDisplayName(LoginID)
            If disp.Length > 0 Then names.Add(disp)
            For Each r As DataRow In Query("SELECT G.SecGroupName FROM tblSecGroupPersons GP INNER JOIN tblSecGroups G ON G.SecGroupID = GP.SecGroupID WHERE GP.LoginID = @id", "@id", LoginID).Rows
                If Not IsDBNull(r(0)) AndAlso CStr(r(0)).Length > 0 Then names.Add(CStr(r(0)))
            Next
            Return names
        End Function

        ''' <summary>
        ''' SQL condition matching FieldName against "{DispName}" and each "{GroupName}" of the login, e.g.
        ''' (Target LIKE '%{Ann Lee}%' OR Target LIKE '%{Staff}%'). A login with no names gives (1=0).
        ''' </summary>
        Public Function GenerateRecipientQueryStringForLoginID(LoginID As Integer, Optional FieldName As String = "Target") As String
            Dim parts As New List(Of String)
            For Each n In GetRecipientNames(LoginID)
                parts.Add(FieldName & " LIKE '%{" & n.Replace("'", "''") & "}%'")
            Next
            If parts.Count = 0 Then Return "(1=0)"
            Return "(" & String.Join(" OR ", parts) & ")"
        End Function

        ''' <summary>
        ''' True when tblAccessLinks has a row for Path whose Target names the login or one of its groups.
        ''' DenyUnlisted: when False, a path with no row at all is allowed.
        ''' </summary>
        Public Function CheckMyAccess(Path As String, DenyUnlisted As Boolean) As Boolean
            Dim rows = Query("SELECT Target FROM tblAccessLinks WHERE LinkURL = @p", "@p", Path)
            If rows.Rows.Count = 0 Then Return Not DenyUnlisted
            Dim names = GetRecipientNames(GetCurrentLoginID())
            For Each r As DataRow In rows.Rows
                Dim target = If(IsDBNull(r(0)), "", CStr(r(0)))
                For Each n In names
                    If target.IndexOf("{" & n & "}", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>A window.open(...) expression opening url centred on screen.</summary>
        Public Function JSPopupWindowCall(url As String, windowID As String, width As Integer, height As Integer,
                                          resizable As Boolean, scrollbars As Boolean, toolbar As Boolean, status As Boolean) As String
            Dim yn = Function(b As Boolean) If(b, "yes", "no")
            Return "window.open('" & JsQuote(url) & "','" & JsQuote(windowID) & "','width=" & width & ",height=" & height &
                ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height & ")/2+',resizable=" & yn(resizable) &
                ",scrollbars=" & yn(scrollbars) & ",toolbar=" & yn(toolbar) & ",status=" & yn(status) & "')"
        End Function

        Private Function JsQuote(s As String) As String
            Return If(s, "").Replace("\", "\\").Replace("'", "\'")
        End Function

        ''' <summary>Registers a script that brings a popup page's window to the front.</summary>
        Public Sub PopUpWindowInit(pg As Page)
            If pg Is Nothing Then Exit Sub
            pg.ClientScript.RegisterStartupScript(GetType(Main), "IGWAS_PopUpInit", "window.focus();", True)
        End Sub

        ''' <summary>The request's application path without a trailing slash ("" at the site root, and outside a request).</summary>
        Public Function GetReqAppPath() As String
            Dim ctx = HttpContext.Current
            If ctx Is Nothing Then Return ""
            Return If(ctx.Request.ApplicationPath, "").TrimEnd("/"c)
        End Function
    End Module
End Namespace
