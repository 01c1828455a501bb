Partial Public Class frmAddRemoveItems
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' Control variables
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Public WithEvents lstAdded As System.Windows.Forms.ListBox
    Public WithEvents lstAvailable As System.Windows.Forms.ListBox
    Friend WithEvents lblAvailable As System.Windows.Forms.Label
    Friend WithEvents lblAdded As System.Windows.Forms.Label
    Friend WithEvents btnAddItem As System.Windows.Forms.Button
    Friend WithEvents btnEditItem As System.Windows.Forms.Button
    Friend WithEvents btnDeleteItem As System.Windows.Forms.Button
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents lblFilterDescription As System.Windows.Forms.Label
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents chkExcludeHolder As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lstAvailable = New System.Windows.Forms.ListBox
        Me.lstAdded = New System.Windows.Forms.ListBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.lblAvailable = New System.Windows.Forms.Label
        Me.lblAdded = New System.Windows.Forms.Label
        Me.btnAddItem = New System.Windows.Forms.Button
        Me.btnEditItem = New System.Windows.Forms.Button
        Me.btnDeleteItem = New System.Windows.Forms.Button
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.lblFilter = New System.Windows.Forms.Label
        Me.lblFilterDescription = New System.Windows.Forms.Label
        Me.btnDown = New System.Windows.Forms.Button
        Me.btnUp = New System.Windows.Forms.Button
        Me.chkExcludeHolder = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lstAvailable
        '
        Me.lstAvailable.Location = New System.Drawing.Point(8, 24)
        Me.lstAvailable.Name = "lstAvailable"
        Me.lstAvailable.Size = New System.Drawing.Size(296, 303)
        Me.lstAvailable.Sorted = True
        Me.lstAvailable.TabIndex = 0
        '
        'lstAdded
        '
        Me.lstAdded.Location = New System.Drawing.Point(312, 24)
        Me.lstAdded.Name = "lstAdded"
        Me.lstAdded.Size = New System.Drawing.Size(258, 173)
        Me.lstAdded.Sorted = True
        Me.lstAdded.TabIndex = 1
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(524, 384)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(436, 384)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnAdd
        '
        Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAdd.Location = New System.Drawing.Point(312, 208)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(288, 23)
        Me.btnAdd.TabIndex = 4
        Me.btnAdd.Text = "Add >>"
        '
        'btnRemove
        '
        Me.btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRemove.Location = New System.Drawing.Point(312, 240)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(288, 23)
        Me.btnRemove.TabIndex = 5
        Me.btnRemove.Text = "<< Remove"
        '
        'lblAvailable
        '
        Me.lblAvailable.Location = New System.Drawing.Point(8, 8)
        Me.lblAvailable.Name = "lblAvailable"
        Me.lblAvailable.Size = New System.Drawing.Size(200, 16)
        Me.lblAvailable.TabIndex = 6
        Me.lblAvailable.Text = "Available items:"
        '
        'lblAdded
        '
        Me.lblAdded.Location = New System.Drawing.Point(312, 8)
        Me.lblAdded.Name = "lblAdded"
        Me.lblAdded.Size = New System.Drawing.Size(200, 16)
        Me.lblAdded.TabIndex = 7
        Me.lblAdded.Text = "Added items:"
        '
        'btnAddItem
        '
        Me.btnAddItem.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAddItem.Location = New System.Drawing.Point(312, 272)
        Me.btnAddItem.Name = "btnAddItem"
        Me.btnAddItem.Size = New System.Drawing.Size(288, 23)
        Me.btnAddItem.TabIndex = 8
        Me.btnAddItem.Text = "Add Item"
        '
        'btnEditItem
        '
        Me.btnEditItem.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnEditItem.Location = New System.Drawing.Point(312, 304)
        Me.btnEditItem.Name = "btnEditItem"
        Me.btnEditItem.Size = New System.Drawing.Size(288, 23)
        Me.btnEditItem.TabIndex = 9
        Me.btnEditItem.Text = "Edit Item"
        '
        'btnDeleteItem
        '
        Me.btnDeleteItem.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDeleteItem.Location = New System.Drawing.Point(312, 336)
        Me.btnDeleteItem.Name = "btnDeleteItem"
        Me.btnDeleteItem.Size = New System.Drawing.Size(288, 23)
        Me.btnDeleteItem.TabIndex = 10
        Me.btnDeleteItem.Text = "Delete Item"
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(88, 338)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(216, 20)
        Me.txtFilter.TabIndex = 11
        Me.txtFilter.Text = ""
        '
        'lblFilter
        '
        Me.lblFilter.Location = New System.Drawing.Point(8, 340)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(80, 14)
        Me.lblFilter.TabIndex = 12
        Me.lblFilter.Text = "Filter:"
        '
        'lblFilterDescription
        '
        Me.lblFilterDescription.Location = New System.Drawing.Point(8, 368)
        Me.lblFilterDescription.Name = "lblFilterDescription"
        Me.lblFilterDescription.Size = New System.Drawing.Size(424, 23)
        Me.lblFilterDescription.TabIndex = 13
        Me.lblFilterDescription.Text = "(Only 200 items shown, use filter to display unlisted items)"
        '
        'btnDown
        '
        Me.btnDown.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.btnDown.Location = New System.Drawing.Point(576, 176)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(24, 23)
        Me.btnDown.TabIndex = 14
        '
        'btnUp
        '
        Me.btnUp.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUp.Location = New System.Drawing.Point(576, 24)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnUp.Size = New System.Drawing.Size(24, 23)
        Me.btnUp.TabIndex = 15
        '
        'chkExcludeHolder
        '
        Me.chkExcludeHolder.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkExcludeHolder.Location = New System.Drawing.Point(8, 368)
        Me.chkExcludeHolder.Name = "chkExcludeHolder"
        Me.chkExcludeHolder.Size = New System.Drawing.Size(304, 46)
        Me.chkExcludeHolder.TabIndex = 16
        Me.chkExcludeHolder.Text = "Do not include holding title as part of the Series/Box set."
        Me.chkExcludeHolder.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'frmAddRemoveItems
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(236, Byte), CType(240, Byte), CType(245, Byte))
        Me.ClientSize = New System.Drawing.Size(610, 416)
        Me.ControlBox = False
        Me.Controls.Add(Me.chkExcludeHolder)
        Me.Controls.Add(Me.btnUp)
        Me.Controls.Add(Me.btnDown)
        Me.Controls.Add(Me.lblFilterDescription)
        Me.Controls.Add(Me.lblFilter)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.btnDeleteItem)
        Me.Controls.Add(Me.btnEditItem)
        Me.Controls.Add(Me.btnAddItem)
        Me.Controls.Add(Me.lblAdded)
        Me.Controls.Add(Me.lblAvailable)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lstAdded)
        Me.Controls.Add(Me.lstAvailable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmAddRemoveItems"
        Me.Text = "Select Items"
        Me.ResumeLayout(False)

    End Sub

End Class
