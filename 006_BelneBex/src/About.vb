''' <summary>
''' Shows an about box whose version label is built from the running assembly's version number and
''' that closes when the form itself is clicked. The donation picture is hidden when
''' Common.GrantedInstaller() returns True.
''' </summary>
Public Class About
    Inherits Form

    Private Sub About_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Close()
    End Sub

    'Applies to Me
    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strVersion As String
        Dim shtVersion As String

        strVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        shtVersion = (Integer.Parse(strVersion.Replace(".", "")) / 10) - 100
        strVersion = shtVersion.ToString
        strVersion = strVersion.Insert(1, ".")

        If Common.GrantedInstaller() Then
            picDonate.Visible = False
        End If
        lblVersion.Text = "BelneBex - Version " & strVersion
    End Sub

    'Applies to picDonate
    Private Sub picDonate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picDonate.Click
        ' Hands the donation address to explorer, which opens it in a separate process.
        System.Diagnostics.Process.Start("explorer", "https://www.paypal.com/xclick/business=donations%40mail.example&item_name=My+Movies&item_number=1&no_note=1&tax=0")
    End Sub
End Class
