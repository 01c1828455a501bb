Partial Class frmConfigureChangers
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

    Friend WithEvents lblAddedChangers As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents cmbType As System.Windows.Forms.ComboBox
    Friend WithEvents cmbComPort As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lstChangers As System.Windows.Forms.ListBox
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblChangerType As System.Windows.Forms.Label
    Friend WithEvents lblComPort As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
Me.lstChangers = New System.Windows.Forms.ListBox
Me.lblAddedChangers = New System.Windows.Forms.Label
Me.lblName = New System.Windows.Forms.Label
Me.txtName = New System.Windows.Forms.TextBox
Me.lblChangerType = New System.Windows.Forms.Label
Me.cmbType = New System.Windows.Forms.ComboBox
Me.lblComPort = New System.Windows.Forms.Label
Me.cmbComPort = New System.Windows.Forms.ComboBox
Me.btnSave = New System.Windows.Forms.Button
Me.btnAdd = New System.Windows.Forms.Button
Me.btnRemove = New System.Windows.Forms.Button
Me.btnOK = New System.Windows.Forms.Button
Me.btnCancel = New System.Windows.Forms.Button
Me.SuspendLayout()
'
'lstChangers
'
Me.lstChangers.Location = New System.Drawing.Point(8, 24)
Me.lstChangers.Name = "lstChangers"
Me.lstChangers.Size = New System.Drawing.Size(200, 225)
Me.lstChangers.TabIndex = 0
'
'lblAddedChangers
'
Me.lblAddedChangers.Location = New System.Drawing.Point(8, 8)
Me.lblAddedChangers.Name = "lblAddedChangers"
Me.lblAddedChangers.Size = New System.Drawing.Size(192, 16)
Me.lblAddedChangers.TabIndex = 1
Me.lblAddedChangers.Text = "Added Changers:"
'
'lblName
'
Me.lblName.Location = New System.Drawing.Point(216, 8)
Me.lblName.Name = "lblName"
Me.lblName.Size = New System.Drawing.Size(200, 16)
Me.lblName.TabIndex = 2
Me.lblName.Text = "Name:"
'
'txtName
'
Me.txtName.Location = New System.Drawing.Point(216, 24)
Me.txtName.Name = "txtName"
Me.txtName.Size = New System.Drawing.Size(200, 20)
Me.txtName.TabIndex = 3
Me.txtName.Text = ""
'
'lblChangerType
'
Me.lblChangerType.Location = New System.Drawing.Point(216, 48)
Me.lblChangerType.Name = "lblChangerType"
Me.lblChangerType.Size = New System.Drawing.Size(200, 16)
Me.lblChangerType.TabIndex = 4
Me.lblChangerType.Text = "Changer Type:"
'
'cmbType
'
Me.cmbType.Location = New System.Drawing.Point(216, 64)
Me.cmbType.Name = "cmbType"
Me.cmbType.Size = New System.Drawing.Size(200, 21)
Me.cmbType.TabIndex = 5
'
'lblComPort
'
Me.lblComPort.Location = New System.Drawing.Point(216, 88)
Me.lblComPort.Name = "lblComPort"
Me.lblComPort.Size = New System.Drawing.Size(200, 16)
Me.lblComPort.TabIndex = 6
Me.lblComPort.Text = "COM Port:"
'
'cmbComPort
'
Me.cmbComPort.Location = New System.Drawing.Point(216, 104)
Me.cmbComPort.Name = "cmbComPort"
Me.cmbComPort.Size = New System.Drawing.Size(200, 21)
Me.cmbComPort.TabIndex = 7
'
'btnSave
'
Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.System
Me.btnSave.Location = New System.Drawing.Point(216, 128)
Me.btnSave.Name = "btnSave"
Me.btnSave.TabIndex = 8
Me.btnSave.Text = "Save"
'
'btnAdd
'
Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.System
Me.btnAdd.Location = New System.Drawing.Point(216, 195)
Me.btnAdd.Name = "btnAdd"
Me.btnAdd.Size = New System.Drawing.Size(200, 23)
Me.btnAdd.TabIndex = 9
Me.btnAdd.Text = "Add Changer"
'
'btnRemove
'
Me.btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.System
Me.btnRemove.Location = New System.Drawing.Point(216, 227)
Me.btnRemove.Name = "btnRemove"
Me.btnRemove.Size = New System.Drawing.Size(200, 23)
Me.btnRemove.TabIndex = 10
Me.btnRemove.Text = "Remove Changer"
'
'btnOK
'
Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
Me.btnOK.Location = New System.Drawing.Point(256, 272)
Me.btnOK.Name = "btnOK"
Me.btnOK.TabIndex = 12
Me.btnOK.Text = "OK"
'
'btnCancel
'
Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
Me.btnCancel.Location = New System.Drawing.Point(341, 272)
Me.btnCancel.Name = "btnCancel"
Me.btnCancel.TabIndex = 11
Me.btnCancel.Text = "Cancel"
'
'frmConfigureChangers
'
Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(245, Byte), Integer))
Me.ClientSize = New System.Drawing.Size(426, 304)
Me.ControlBox = False
Me.Controls.Add(Me.btnOK)
Me.Controls.Add(Me.btnCancel)
Me.Controls.Add(Me.btnRemove)
Me.Controls.Add(Me.btnAdd)
Me.Controls.Add(Me.btnSave)
Me.Controls.Add(Me.cmbComPort)
Me.Controls.Add(Me.lblComPort)
Me.Controls.Add(Me.cmbType)
Me.Controls.Add(Me.lblChangerType)
Me.Controls.Add(Me.txtName)
Me.Controls.Add(Me.lblName)
Me.Controls.Add(Me.lblAddedChangers)
Me.Controls.Add(Me.lstChangers)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.Name = "frmConfigureChangers"
Me.Text = "Configure DVD Changers"
Me.ResumeLayout(False)

End Sub

End Class
