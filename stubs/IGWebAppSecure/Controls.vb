' Stand-in for IGWebAppSecure's web controls: RedirectLinkButton, TargetPickerTextBox, PersonPickerTextBox.
Imports System.Web.UI.WebControls

Namespace IGWebAppSecure
    ''' <summary>A link that goes to URL, or opens it in a popup window when PopupWidth/PopupHeight are set.</summary>
    Public Class RedirectLinkButton
        Inherits LinkButton

        Public Property URL As String
            Get
                Return CStr(If(ViewState("URL"), ""))
            End Get
            Set(value As String)
                ViewState("URL") = value
            End Set
        End Property

        Public Property PopupWidth As Integer
            Get
                Return CInt(If(ViewState("PopupWidth"), 0))
            End Get
            Set(value As Integer)
                ViewState("PopupWidth") = value
            End Set
        End Property

        Public Property PopupHeight As Integer
            Get
                Return CInt(If(ViewState("PopupHeight"), 0))
            End Get
            Set(value As Integer)
                ViewState("PopupHeight") = value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If URL.Length = 0 Then Exit Sub
            Dim target = ResolveClientUrl(URL)
            If PopupWidth > 0 OrElse PopupHeight > 0 Then
                OnClientClick = JSPopupWindowCall(target, "win" & ClientID, If(PopupWidth > 0, PopupWidth, 800), If(PopupHeight > 0, PopupHeight, 600), True, True, False, False) & ";return false;"
            Else
                OnClientClick = "window.location.href='" & target.Replace("'", "\'") & "';return false;"
            End If
        End Sub
    End Class

    ''' <summary>A text box holding a target string such as "{Ann Lee}{Staff}".</summary>
    Public Class TargetPickerTextBox
        Inherits TextBox
    End Class

    ''' <summary>A text box where a login name or display name is typed; LoginID is looked up from it.</summary>
    Public Class PersonPickerTextBox
        Inherits TextBox

        Public Property LoginID As Integer
            Get
                Return GetLoginID(Text)
            End Get
            Set(value As Integer)
                Text = GetDisplayName(value)
            End Set
        End Property
    End Class
End Namespace
