Imports System.web
Imports System.web.ui
Imports System.web.ui.webcontrols
Imports ehiProxy
Public Class program_info_popup
    Inherits System.Web.UI.Page
    Protected WithEvents program_info1 As webguide3.program_info
    Protected WithEvents script_holder As System.Web.UI.WebControls.PlaceHolder
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents program_info_recorded1 As webguide3.program_info_recorded1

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
        'Put user code to initialize the page here

        If Request.Item("recorded") = "1" Then
            Me.program_info_recorded1.showProgramDetails(Request.Item("guid"))
            Me.program_info_recorded1.Visible = True
            program_info1.Visible = False
        ElseIf Not Request.Item("guid") = "" Then
            If Not IsNumeric(Request.Item("guid")) Then
                program_info1.showProgramDetailsMCE(Request.Item("guid"))
                Me.program_info_recorded1.Visible = False
                program_info1.Visible = True
            Else
                'normal - js call in response to new channel/bp_id
            End If
        End If

    End Sub

    Private Sub program_info1_state_change() Handles program_info1.state_change

        If Not Request.Item("recorded") = "1" Then
            If Not Request.Item("guid") = "" Then
                program_info1.showProgramDetailsMCE(Request.Item("guid"))
            End If
        End If

        Me.script_holder.Visible = True
    End Sub

    Private Sub program_info_recorded1_state_change() Handles program_info_recorded1.state_change
        Me.script_holder.Visible = True
    End Sub
End Class
