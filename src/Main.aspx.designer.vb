Option Strict On
Option Explicit On


Partial Public Class Main

    '''<summary>
    '''pnlAdminFac control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAdminFac As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlUserFac control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUserFac As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlAdminAst control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAdminAst As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlUserAst control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUserAst As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblUserFac control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUserFac As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAdminFac control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAdminFac As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAdminAst control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAdminAst As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblUserAst control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUserAst As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litFM1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFM1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFM2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFM2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFM3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFM3 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFM4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFM4 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFU1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFU1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFU2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFU2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''SqlConnection1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlConnection1 As Global.System.Data.SqlClient.SqlConnection

    '''<summary>
    '''litAM1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAM1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAM2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAM2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAM3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAM3 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAM4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAM4 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAU1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAU1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAU2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAU2 As Global.System.Web.UI.WebControls.Literal
End Class
