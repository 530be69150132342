' Stand-in for Telerik.Web.UI's page helpers RadScriptManager, RadStyleSheetManager and RadScriptBlock: plain controls.
Namespace Telerik.Web.UI

    ''' <summary>Holds the place of the AJAX script manager; the stand-in controls need no client scripts, so it renders nothing.</summary>
    <ToolboxData("<{0}:RadScriptManager runat=""server"" />")>
    Public Class RadScriptManager
        Inherits Control

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>Holds the place of the skin stylesheet combiner; renders nothing.</summary>
    <ToolboxData("<{0}:RadStyleSheetManager runat=""server"" />")>
    Public Class RadStyleSheetManager
        Inherits Control

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>A block of markup and script rendered as it stands (its child controls).</summary>
    <ToolboxData("<{0}:RadScriptBlock runat=""server""></{0}:RadScriptBlock>")>
    Public Class RadScriptBlock
        Inherits Control
    End Class

End Namespace
