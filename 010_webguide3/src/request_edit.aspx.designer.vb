Option Strict On
Option Explicit On


Partial Public Class request_edit

    '''<summary>
    '''script_holder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents script_holder As Global.System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    '''edit_request1 control.
    ''' </summary>
    ''' <remarks>
    ''' Auto-generated field.
    ''' To modify move field declaration from designer file to code-behind file.
    ''' </remarks>
    Protected edit_request1 As Global.webguide3.edit_request

End Class
