' modSettings: settings kept in browser cookies.

Public Module modSettings

    ''' <summary>
    ''' Reads sub-key SubKey of cookie Name; Default when the cookie or sub-key is missing or the
    ''' cookie was deleted in this response. A cookie set earlier in the same request is seen.
    ''' </summary>
    Public Function GetCookieSetting(ByVal Name As String, ByVal SubKey As Object, Optional ByVal [Default] As String = "") As String
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return [Default]
        Dim c As HttpCookie = Nothing
        If ctx.Response.Cookies.AllKeys.Contains(Name) Then
            c = ctx.Response.Cookies(Name)
            If c.Expires <> Date.MinValue AndAlso c.Expires < Now Then Return [Default]
        Else
            c = ctx.Request.Cookies(Name)
        End If
        If c Is Nothing Then Return [Default]
        Dim v As String = c.Values(CStr(SubKey))
        If v Is Nothing Then Return [Default]
        Return HttpUtility.UrlDecode(v)
    End Function

    ''' <summary>
    ''' Stores Value under sub-key SubKey of cookie Name, keeping its other sub-keys, for
    ''' ExpireDays days. Value Nothing removes the sub-key; ExpireDays below 0 deletes the cookie.
    ''' </summary>
    Public Sub SaveCookieSetting(ByVal Name As String, ByVal SubKey As Object, ByVal Value As String, Optional ByVal ExpireDays As Integer = 100)
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return
        Dim c As New HttpCookie(Name)
        Dim old As HttpCookie = Nothing
        If ctx.Response.Cookies.AllKeys.Contains(Name) Then
            old = ctx.Response.Cookies(Name)
        Else
            old = ctx.Request.Cookies(Name)
        End If
        If old IsNot Nothing AndAlso old.HasKeys Then c.Values.Add(old.Values)
        If Value Is Nothing Then
            c.Values.Remove(CStr(SubKey))
        Else
            c.Values(CStr(SubKey)) = HttpUtility.UrlEncode(Value)
        End If
        c.Path = "/"
        c.Expires = Now.AddDays(ExpireDays)
        ctx.Response.Cookies.Set(c)
    End Sub

End Module
