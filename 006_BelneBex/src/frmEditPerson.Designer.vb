<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditPerson
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblBiography As System.Windows.Forms.Label
    Friend WithEvents txtBiography As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectPicture As System.Windows.Forms.Button
    Friend WithEvents picPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents SelectFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblCharacter As System.Windows.Forms.Label
    Friend WithEvents txtCharacter As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.lblBiography = New System.Windows.Forms.Label
        Me.txtBiography = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.picPhoto = New System.Windows.Forms.PictureBox
        Me.btnSelectPicture = New System.Windows.Forms.Button
        Me.SelectFile = New System.Windows.Forms.OpenFileDialog
        Me.lblCharacter = New System.Windows.Forms.Label
        Me.txtCharacter = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(96, 8)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(304, 20)
        Me.txtName.TabIndex = 0
        Me.txtName.Text = ""
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(8, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(88, 23)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "Name:"
        '
        'lblBiography
        '
        Me.lblBiography.Location = New System.Drawing.Point(8, 56)
        Me.lblBiography.Name = "lblBiography"
        Me.lblBiography.Size = New System.Drawing.Size(88, 23)
        Me.lblBiography.TabIndex = 2
        Me.lblBiography.Text = "Biography:"
        '
        'txtBiography
        '
        Me.txtBiography.Location = New System.Drawing.Point(96, 56)
        Me.txtBiography.Multiline = True
        Me.txtBiography.Name = "txtBiography"
        Me.txtBiography.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtBiography.Size = New System.Drawing.Size(304, 152)
        Me.txtBiography.TabIndex = 5
        Me.txtBiography.Text = ""
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(376, 224)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(464, 224)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'picPhoto
        '
        Me.picPhoto.BackColor = System.Drawing.Color.Transparent
        Me.picPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picPhoto.Location = New System.Drawing.Point(416, 40)
        Me.picPhoto.Name = "picPhoto"
        Me.picPhoto.Size = New System.Drawing.Size(120, 168)
        Me.picPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPhoto.TabIndex = 60
        Me.picPhoto.TabStop = False
        '
        'btnSelectPicture
        '
        Me.btnSelectPicture.BackColor = System.Drawing.Color.White
        Me.btnSelectPicture.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectPicture.ForeColor = System.Drawing.Color.Navy
        Me.btnSelectPicture.Location = New System.Drawing.Point(416, 8)
        Me.btnSelectPicture.Name = "btnSelectPicture"
        Me.btnSelectPicture.Size = New System.Drawing.Size(120, 23)
        Me.btnSelectPicture.TabIndex = 61
        Me.btnSelectPicture.Text = "Select Picture"
        '
        'SelectFile
        '
        Me.SelectFile.Filter = "JPEG Image|*.jpg|GIF Image|*.gif"
        '
        'lblCharacter
        '
        Me.lblCharacter.Location = New System.Drawing.Point(8, 32)
        Me.lblCharacter.Name = "lblCharacter"
        Me.lblCharacter.Size = New System.Drawing.Size(88, 23)
        Me.lblCharacter.TabIndex = 62
        Me.lblCharacter.Text = "Character:"
        '
        'txtCharacter
        '
        Me.txtCharacter.Location = New System.Drawing.Point(96, 32)
        Me.txtCharacter.Name = "txtCharacter"
        Me.txtCharacter.Size = New System.Drawing.Size(304, 20)
        Me.txtCharacter.TabIndex = 63
        Me.txtCharacter.Text = ""
        '
        'frmEditPerson
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(245, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(546, 256)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtCharacter)
        Me.Controls.Add(Me.lblCharacter)
        Me.Controls.Add(Me.btnSelectPicture)
        Me.Controls.Add(Me.picPhoto)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtBiography)
        Me.Controls.Add(Me.lblBiography)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmEditPerson"
        Me.Text = "Edit Person"
        Me.ResumeLayout(False)

    End Sub

End Class
