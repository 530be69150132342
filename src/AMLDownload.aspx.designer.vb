Partial Public Class AMLDownload

    '''<summary>
    '''dgBookings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgBookings As Global.System.Web.UI.WebControls.DataGrid
End Class
