Public Class mobile_program_info_popup
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents program_info1 As mobile_program_info
    Protected WithEvents program_info_recorded1 As program_info_recorded1
    Protected WithEvents script_holder As System.Web.UI.WebControls.PlaceHolder

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A "recorded" value of "1" takes precedence over guid: the details control is hidden and
        ' no lookup is made.
        If Request.Item("recorded") = "1" Then
            program_info1.Visible = False
            Exit Sub
        Else
            ' A missing guid reads as Nothing, which VB compares equal to "", so the details
            ' control keeps its markup visibility.
            If Request.Item("guid") <> "" Then
                program_info1.showProgramDetailsMCE(Request.Item("guid"))
                program_info1.Visible = True
            End If
        End If
    End Sub

    Private Sub program_info1_state_change() Handles program_info1.state_change

        If Request.Item("recorded") <> "1" Then
            If Request.Item("guid") <> "" Then
                program_info1.showProgramDetailsMCE(Request.Item("guid"))
            End If
        End If
        ' Redirect ends the response here, sending the popup back to the mobile guide grid.
        Response.Redirect("epg_grid_mobile.aspx")
    End Sub


    Private Sub program_info_recorded1_state_change() Handles program_info_recorded1.state_change
        Response.Redirect("epg_grid_mobile.aspx")
    End Sub

End Class
