Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class pw_box
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ID = "pw_box"
    End Sub

    'This placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        message.Text = ""
        If System.Configuration.ConfigurationSettings.AppSettings.Item("password") = "" Then
            Response.Redirect("./default.aspx")
        End If

        If System.Configuration.ConfigurationSettings.AppSettings.Item("use_smart_nav") = "true" Then
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If

        Session.Timeout = CInt(System.Configuration.ConfigurationSettings.AppSettings.Item("session_timeout"))

        If password.Text <> "" Then
            doLogin()
        End If
    End Sub

    Private Sub doLogin()
        If password.Text = System.Configuration.ConfigurationSettings.AppSettings.Item("password") Then
            Session.Item("logged_in") = 1
            Response.Redirect("./default.aspx")
        Else
            message.Text = "Incorrect Password"
        End If
    End Sub

    Private Sub reload_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles reload_button.Click

    End Sub

End Class
