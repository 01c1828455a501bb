''' <summary>
''' Shows the log of the last import (AddMovie.strImportStatus) after the import has run.
''' </summary>
Public Class ImportStatus
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.txtStatus.Location = New System.Drawing.Point(8, 8)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStatus.Size = New System.Drawing.Size(576, 320)
        Me.txtStatus.WordWrap = False
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Location = New System.Drawing.Point(504, 336)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 23)
        Me.btnClose.Text = "Close"
        Me.AcceptButton = Me.btnClose
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(592, 368)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ImportStatus"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import Status"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub ImportStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The log is copied once when the form loads, so it shows the status as it was at that
        ' moment.
        txtStatus.Text = AddMovie.strImportStatus
    End Sub

End Class
