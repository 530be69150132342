' Stand-in for iControls' buttons (SingleClickButton, SingleClickConfirmationButton, ConfirmationLinkButton) and SkinResource.
Namespace iControls

    ''' <summary>A Button that disables itself in the browser once clicked, so a form is posted only once.</summary>
    <ToolboxData("<{0}:SingleClickButton runat=""server"" />")>
    Public Class SingleClickButton
        Inherits Button

        Public Sub New()
            UseSubmitBehavior = False
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            ' With UseSubmitBehavior off the button posts back through __doPostBack after this script.
            OnClientClick = SingleClickScript(Me, "")
            MyBase.AddAttributesToRender(writer)
        End Sub

        Friend Shared Function SingleClickScript(b As Button, confirmation As String) As String
            Dim s As String = ""
            If Not String.IsNullOrEmpty(confirmation) Then
                s = "if (!confirm('" & HttpUtility.JavaScriptStringEncode(confirmation) & "')) return false; "
            End If
            If b.CausesValidation Then
                s &= "if (typeof(Page_ClientValidate) == 'function' && !Page_ClientValidate('" & b.ValidationGroup & "')) return false; "
            End If
            Return s & "this.disabled = true;"
        End Function
    End Class

    ''' <summary>A single-click Button that first runs its own OnClientClick, then asks the user to confirm ConfirmationMessage.</summary>
    <ToolboxData("<{0}:SingleClickConfirmationButton runat=""server"" />")>
    Public Class SingleClickConfirmationButton
        Inherits Button

        Public Sub New()
            UseSubmitBehavior = False
        End Sub

        Public Property ConfirmationMessage As String
            Get
                Return If(CStr(ViewState("ConfirmationMessage")), "")
            End Get
            Set(value As String)
                ViewState("ConfirmationMessage") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = OnClientClick
            OnClientClick = own & SingleClickButton.SingleClickScript(Me, ConfirmationMessage)
            MyBase.AddAttributesToRender(writer)
            OnClientClick = own
        End Sub
    End Class

    ''' <summary>A LinkButton that posts back only when the user confirms ConfirmationMessage.</summary>
    <ToolboxData("<{0}:ConfirmationLinkButton runat=""server"" />")>
    Public Class ConfirmationLinkButton
        Inherits LinkButton

        Public Property ConfirmationMessage As String
            Get
                Return If(CStr(ViewState("ConfirmationMessage")), "")
            End Get
            Set(value As String)
                ViewState("ConfirmationMessage") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            If ConfirmationMessage.Length > 0 Then
                OnClientClick = "if (!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmationMessage) & "')) return false;"
            End If
            MyBase.AddAttributesToRender(writer)
        End Sub
    End Class

    ''' <summary>Links a stylesheet of the current skin: Session("SkinPath") + "/" + File; renders nothing without File.</summary>
    <ToolboxData("<{0}:SkinResource runat=""server"" />")>
    Public Class SkinResource
        Inherits Control

        ''' <summary>Path of the stylesheet under the skin folder, e.g. "css/tables.css".</summary>
        Public Property File As String
            Get
                Return If(CStr(ViewState("File")), "")
            End Get
            Set(value As String)
                ViewState("File") = value
            End Set
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If File.Length = 0 Then Return
            Dim skin As String = ""
            If Context IsNot Nothing AndAlso Context.Session IsNot Nothing Then skin = Convert.ToString(Context.Session("SkinPath"))
            writer.Write("<link rel=""stylesheet"" type=""text/css"" href=""" & HttpUtility.HtmlAttributeEncode(skin & "/" & File) & """ />")
        End Sub
    End Class

End Namespace
