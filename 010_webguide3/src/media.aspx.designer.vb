Partial Public Class media

    '''<summary>
    '''error_row control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents error_row As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''header_label control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents header_label As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''channel_back control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents channel_back As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''channel_forward control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents channel_forward As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''item_list control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents item_list As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''videos_button control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents videos_button As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''music_button control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents music_button As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''picture_button control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents picture_button As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''video_row control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents video_row As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''videos_cell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents videos_cell As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''music_row control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents music_row As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''picture_row control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents picture_row As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''folder_list control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents folder_list As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''breadcrumb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents breadcrumb As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''error_label control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents error_label As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''items_placeholder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents items_placeholder As Global.System.Web.UI.WebControls.PlaceHolder
End Class
