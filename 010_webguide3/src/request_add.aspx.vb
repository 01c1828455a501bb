Imports System.xml
Public Class request_add
    Inherits System.Web.UI.Page

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Redirects to the password page unless the session is logged in, the client address
        ' is listed as a whole entry in the exclude_ips setting, or the password setting is empty.
        If (Not Session("logged_in") = 1) And (Not isExcludedAddress(Request.UserHostAddress)) And Not (System.Configuration.ConfigurationSettings.AppSettings("password") = "") Then
            SmartNavigation = False
            Response.Redirect("password.aspx")
        End If
        If System.Configuration.ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            SmartNavigation = True
        Else
            SmartNavigation = False
        End If

        ' Hands req_id from the request to the user control as an attribute.
        Add_request1.Attributes.Add("req_id", Request("req_id"))
    End Sub

End Class
