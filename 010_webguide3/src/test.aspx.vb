Public Class test
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub DataList1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles DataList1.ItemCommand

        Dim baseDir As String = System.IO.Path.GetFullPath("c:\wmdownloads\")
        Dim playPath As String = "c:\wmdownloads\" & e.CommandArgument
        Dim fullPath As String = System.IO.Path.GetFullPath(playPath)
        ' The resolved path must lie strictly inside the base folder, compared case-insensitively,
        ' so "..\" segments cannot reach outside it. The folder itself is rejected, and a rejected
        ' pick simply re-renders the list.
        If fullPath.Length <= baseDir.Length OrElse _
           String.Compare(fullPath, 0, baseDir, 0, baseDir.Length, True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            Return
        End If

        Response.ClearContent()
        ' Set both session values before Redirect, which ends the response.
        Session("stream") = True
        Session("playfile") = playPath
        Response.Redirect("sendFile.aspx")

    End Sub
End Class
