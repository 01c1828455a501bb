Partial Class ExtendedMessageBoxDialog
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnButton1 As System.Windows.Forms.Button
    Friend WithEvents btnButton2 As System.Windows.Forms.Button
    Friend WithEvents btnButton3 As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnButton1 = New System.Windows.Forms.Button
        Me.btnButton2 = New System.Windows.Forms.Button
        Me.btnButton3 = New System.Windows.Forms.Button
        Me.lblMessage = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnButton1
        '
        Me.btnButton1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnButton1.Location = New System.Drawing.Point(88, 80)
        Me.btnButton1.Name = "btnButton1"
        Me.btnButton1.TabIndex = 0
        Me.btnButton1.Text = "Online"
        '
        'btnButton2
        '
        Me.btnButton2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnButton2.Location = New System.Drawing.Point(176, 80)
        Me.btnButton2.Name = "btnButton2"
        Me.btnButton2.TabIndex = 1
        Me.btnButton2.Text = "Offline"
        '
        'btnButton3
        '
        Me.btnButton3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnButton3.Location = New System.Drawing.Point(264, 80)
        Me.btnButton3.Name = "btnButton3"
        Me.btnButton3.TabIndex = 2
        Me.btnButton3.Text = "Cancel"
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(8, 8)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(416, 72)
        Me.lblMessage.TabIndex = 3
        Me.lblMessage.Text = "At least one disc must be added to the title before saving it. Do you whish to ad" & _
        "d an Online (On Harddrive) or an Offline (On DVD Disc) title?"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ExtendedMessageBoxDialog
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(432, 118)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.btnButton3)
        Me.Controls.Add(Me.btnButton2)
        Me.Controls.Add(Me.btnButton1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ExtendedMessageBoxDialog"
        Me.Text = "Add Disc"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
