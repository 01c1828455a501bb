Partial Class FileImport
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Properties "

    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtTitles As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectFile As System.Windows.Forms.Button
    Friend WithEvents dlgOpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblDescription As System.Windows.Forms.Label

#End Region

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnImport = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtTitles = New System.Windows.Forms.TextBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.dlgOpenFile = New System.Windows.Forms.OpenFileDialog
        Me.btnSelectFile = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnImport
        '
        Me.btnImport.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnImport.Location = New System.Drawing.Point(8, 184)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.TabIndex = 0
        Me.btnImport.Text = "Import"
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(88, 184)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'txtTitles
        '
        Me.txtTitles.Location = New System.Drawing.Point(8, 80)
        Me.txtTitles.Multiline = True
        Me.txtTitles.Name = "txtTitles"
        Me.txtTitles.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTitles.Size = New System.Drawing.Size(288, 96)
        Me.txtTitles.TabIndex = 2
        Me.txtTitles.Text = ""
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(8, 8)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(208, 72)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Select a clear text file containing one column with movie title, and optionally " & _
        "a second column with disc id. Columns should be seperated with tab."
        '
        'btnSelectFile
        '
        Me.btnSelectFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectFile.Location = New System.Drawing.Point(224, 8)
        Me.btnSelectFile.Name = "btnSelectFile"
        Me.btnSelectFile.TabIndex = 4
        Me.btnSelectFile.Text = "Select File"
        '
        'FileImport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(236, Byte), CType(240, Byte), CType(245, Byte))
        Me.ClientSize = New System.Drawing.Size(304, 214)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnSelectFile)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.txtTitles)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnImport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FileImport"
        Me.Text = "Offline Title Import"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
