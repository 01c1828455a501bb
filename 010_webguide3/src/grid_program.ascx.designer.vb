Partial Public Class grid_program

    '''<summary>
    '''icons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents icons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''left_continue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents left_continue As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''gc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gc As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''right_continue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents right_continue As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''pt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pt As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''pc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pc As Global.System.Web.UI.HtmlControls.HtmlTableCell
End Class
