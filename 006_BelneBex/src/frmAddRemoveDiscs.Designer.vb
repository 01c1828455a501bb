Partial Class frmAddRemoveDiscs
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblAvailable As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Public WithEvents lstAvailable As System.Windows.Forms.ListBox
    Friend WithEvents btnDeleteItem As System.Windows.Forms.Button
    Friend WithEvents btnAddItem As System.Windows.Forms.Button
    Friend WithEvents cmbLocationType As System.Windows.Forms.ComboBox
    Friend WithEvents lblLocationType As System.Windows.Forms.Label
    Friend WithEvents lblLocation As System.Windows.Forms.Label
    Friend WithEvents txtLocation As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents btnEditLocation As System.Windows.Forms.Button
    Friend WithEvents fbdDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmbChangers As System.Windows.Forms.ComboBox
    Friend WithEvents lblSlot As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAddRemoveDiscs))
        Me.lblAvailable = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lstAvailable = New System.Windows.Forms.ListBox
        Me.btnDeleteItem = New System.Windows.Forms.Button
        Me.btnAddItem = New System.Windows.Forms.Button
        Me.cmbLocationType = New System.Windows.Forms.ComboBox
        Me.lblLocationType = New System.Windows.Forms.Label
        Me.lblLocation = New System.Windows.Forms.Label
        Me.txtLocation = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.btnEditLocation = New System.Windows.Forms.Button
        Me.fbdDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.cmbChangers = New System.Windows.Forms.ComboBox
        Me.lblSlot = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblAvailable
        '
        Me.lblAvailable.Location = New System.Drawing.Point(8, 8)
        Me.lblAvailable.Name = "lblAvailable"
        Me.lblAvailable.Size = New System.Drawing.Size(200, 16)
        Me.lblAvailable.TabIndex = 10
        Me.lblAvailable.Text = "Available discs:"
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(256, 272)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(341, 272)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        '
        'lstAvailable
        '
        Me.lstAvailable.Location = New System.Drawing.Point(8, 24)
        Me.lstAvailable.Name = "lstAvailable"
        Me.lstAvailable.Size = New System.Drawing.Size(200, 225)
        Me.lstAvailable.Sorted = True
        Me.lstAvailable.TabIndex = 7
        '
        'btnDeleteItem
        '
        Me.btnDeleteItem.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDeleteItem.Location = New System.Drawing.Point(216, 227)
        Me.btnDeleteItem.Name = "btnDeleteItem"
        Me.btnDeleteItem.Size = New System.Drawing.Size(200, 23)
        Me.btnDeleteItem.TabIndex = 12
        Me.btnDeleteItem.Text = "Delete Disc"
        '
        'btnAddItem
        '
        Me.btnAddItem.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAddItem.Location = New System.Drawing.Point(216, 195)
        Me.btnAddItem.Name = "btnAddItem"
        Me.btnAddItem.Size = New System.Drawing.Size(200, 23)
        Me.btnAddItem.TabIndex = 11
        Me.btnAddItem.Text = "Add Disc"
        '
        'cmbLocationType
        '
        Me.cmbLocationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLocationType.Enabled = False
        Me.cmbLocationType.Location = New System.Drawing.Point(216, 64)
        Me.cmbLocationType.Name = "cmbLocationType"
        Me.cmbLocationType.Size = New System.Drawing.Size(200, 21)
        Me.cmbLocationType.TabIndex = 13
        '
        'lblLocationType
        '
        Me.lblLocationType.Location = New System.Drawing.Point(216, 48)
        Me.lblLocationType.Name = "lblLocationType"
        Me.lblLocationType.Size = New System.Drawing.Size(200, 16)
        Me.lblLocationType.TabIndex = 14
        Me.lblLocationType.Text = "Location type:"
        '
        'lblLocation
        '
        Me.lblLocation.Location = New System.Drawing.Point(216, 88)
        Me.lblLocation.Name = "lblLocation"
        Me.lblLocation.Size = New System.Drawing.Size(192, 16)
        Me.lblLocation.TabIndex = 15
        Me.lblLocation.Text = "Location:"
        '
        'txtLocation
        '
        Me.txtLocation.Enabled = False
        Me.txtLocation.Location = New System.Drawing.Point(216, 104)
        Me.txtLocation.Name = "txtLocation"
        Me.txtLocation.Size = New System.Drawing.Size(176, 20)
        Me.txtLocation.TabIndex = 16
        Me.txtLocation.Text = ""
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(216, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(200, 16)
        Me.lblName.TabIndex = 18
        Me.lblName.Text = "Name:"
        '
        'txtName
        '
        Me.txtName.Enabled = False
        Me.txtName.Location = New System.Drawing.Point(216, 24)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(200, 20)
        Me.txtName.TabIndex = 19
        Me.txtName.Text = ""
        '
        'btnEditLocation
        '
        Me.btnEditLocation.BackgroundImage = CType(resources.GetObject("btnEditLocation.BackgroundImage"), System.Drawing.Image)
        Me.btnEditLocation.Enabled = False
        Me.btnEditLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEditLocation.Location = New System.Drawing.Point(396, 104)
        Me.btnEditLocation.Name = "btnEditLocation"
        Me.btnEditLocation.Size = New System.Drawing.Size(20, 20)
        Me.btnEditLocation.TabIndex = 105
        '
        'cmbChangers
        '
        Me.cmbChangers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbChangers.Location = New System.Drawing.Point(216, 144)
        Me.cmbChangers.Name = "cmbChangers"
        Me.cmbChangers.Size = New System.Drawing.Size(200, 21)
        Me.cmbChangers.TabIndex = 106
        Me.cmbChangers.Visible = False
        '
        'lblSlot
        '
        Me.lblSlot.Location = New System.Drawing.Point(216, 128)
        Me.lblSlot.Name = "lblSlot"
        Me.lblSlot.Size = New System.Drawing.Size(192, 16)
        Me.lblSlot.TabIndex = 107
        Me.lblSlot.Text = "Slot:"
        Me.lblSlot.Visible = False
        '
        'frmAddRemoveDiscs
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(245, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(424, 302)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSlot)
        Me.Controls.Add(Me.cmbChangers)
        Me.Controls.Add(Me.btnEditLocation)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtLocation)
        Me.Controls.Add(Me.lblLocation)
        Me.Controls.Add(Me.lblLocationType)
        Me.Controls.Add(Me.cmbLocationType)
        Me.Controls.Add(Me.btnDeleteItem)
        Me.Controls.Add(Me.btnAddItem)
        Me.Controls.Add(Me.lblAvailable)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lstAvailable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmAddRemoveDiscs"
        Me.Text = "Select Discs"
        Me.ResumeLayout(False)

    End Sub

End Class
