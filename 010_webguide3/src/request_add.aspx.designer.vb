Option Strict On
Option Explicit On


Partial Public Class request_add

    '''<summary>
    '''script_holder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents script_holder As Global.System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    '''Add_request1 control.
    ''' </summary>
    ''' <remarks>
    ''' Auto-generated field.
    ''' To modify move field declaration from designer file to code-behind file.
    ''' </remarks>
    Protected Add_request1 As Global.webguide3.add_request

End Class
