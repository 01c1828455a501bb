Imports System.IO

''' <summary>
''' Takes a cover image from a file or the clipboard, with the title to search for; AddMovie
''' reads picCover and the text box txtSearch when the dialog returns OK.
''' </summary>
Public Class ImportCover
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Image stays Nothing until Open File or Paste sets one, and Zoom fits any picture into the
    ''' box keeping its proportions.
    ''' </summary>
    Friend WithEvents picCover As System.Windows.Forms.PictureBox
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnPaste As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents OpenCoverFile As System.Windows.Forms.OpenFileDialog

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.picCover = New System.Windows.Forms.PictureBox
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.lblSearch = New System.Windows.Forms.Label
        Me.btnOpen = New System.Windows.Forms.Button
        Me.btnPaste = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.OpenCoverFile = New System.Windows.Forms.OpenFileDialog
        Me.SuspendLayout()
        Me.picCover.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picCover.Location = New System.Drawing.Point(8, 8)
        Me.picCover.Name = "picCover"
        Me.picCover.Size = New System.Drawing.Size(200, 280)
        Me.picCover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.btnOpen.Location = New System.Drawing.Point(216, 8)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(96, 23)
        Me.btnOpen.Text = "Open File..."
        Me.btnPaste.Location = New System.Drawing.Point(216, 40)
        Me.btnPaste.Name = "btnPaste"
        Me.btnPaste.Size = New System.Drawing.Size(96, 23)
        Me.btnPaste.Text = "Paste"
        Me.lblSearch.Location = New System.Drawing.Point(8, 296)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(304, 16)
        Me.lblSearch.Text = "Title to search for:"
        Me.txtSearch.Location = New System.Drawing.Point(8, 314)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(304, 20)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(152, 344)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(237, 344)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        Me.OpenCoverFile.Filter = "Images|*.jpg;*.jpeg;*.png;*.gif;*.bmp"
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(320, 376)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.picCover, Me.btnOpen, Me.btnPaste, Me.lblSearch, Me.txtSearch, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ImportCover"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import Cover"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        If OpenCoverFile.ShowDialog(Me) = DialogResult.OK Then
            ' A copy in memory, so the file is not kept locked.
            Dim bytCover As Byte() = File.ReadAllBytes(OpenCoverFile.FileName)
            ' The stream stays open, since a Bitmap built from a stream needs it for the image's
            ' lifetime.
            picCover.Image = New Bitmap(New MemoryStream(bytCover))
            ' A typed title is never overwritten; for example Alien.jpg fills an empty box with
            ' Alien.
            If txtSearch.Text = "" Then txtSearch.Text = Path.GetFileNameWithoutExtension(OpenCoverFile.FileName)
        End If
    End Sub

    Private Sub btnPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste.Click
        ' Without an image on the clipboard nothing changes, and the search text is left alone.
        If Clipboard.ContainsImage() Then picCover.Image = Clipboard.GetImage()
    End Sub

End Class
