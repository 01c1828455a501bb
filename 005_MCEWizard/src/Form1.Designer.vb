Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents share_page As System.Windows.Forms.TabPage
    Friend WithEvents ip_page As System.Windows.Forms.TabPage
    Friend WithEvents share_folder As System.Windows.Forms.Button
    Friend WithEvents ip_label As System.Windows.Forms.Label
    Friend WithEvents host_link As System.Windows.Forms.LinkLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents share_label As System.Windows.Forms.Label
    Friend WithEvents share_link As System.Windows.Forms.LinkLabel
    Friend WithEvents config_page As System.Windows.Forms.TabPage
    Friend WithEvents internal_host_link As System.Windows.Forms.LinkLabel
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents welcome_page As System.Windows.Forms.TabPage
    Friend WithEvents homepage_rows As System.Windows.Forms.ComboBox
    Friend WithEvents guide_rows As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents faq_link As System.Windows.Forms.LinkLabel
    Friend WithEvents media_share_panel As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents video_folder As System.Windows.Forms.TextBox
    Friend WithEvents save_button As System.Windows.Forms.Button
    Friend WithEvents video_folder_button As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents picture_folder As System.Windows.Forms.TextBox
    Friend WithEvents picture_folder_button As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents music_folder As System.Windows.Forms.TextBox
    Friend WithEvents music_folder_button As System.Windows.Forms.Button
    Friend WithEvents media_sharing_check As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents password_box As System.Windows.Forms.TextBox
    Friend WithEvents schedule_exchange As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents media_folder_dialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents color_grid As System.Windows.Forms.CheckBox
    Friend WithEvents Button2 As System.Windows.Forms.Button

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.welcome_page = New System.Windows.Forms.TabPage
        Me.Label5 = New System.Windows.Forms.Label
        Me.faq_link = New System.Windows.Forms.LinkLabel
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.share_page = New System.Windows.Forms.TabPage
        Me.share_link = New System.Windows.Forms.LinkLabel
        Me.share_label = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.share_folder = New System.Windows.Forms.Button
        Me.config_page = New System.Windows.Forms.TabPage
        Me.TabControl2 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label8 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.schedule_exchange = New System.Windows.Forms.CheckBox
        Me.color_grid = New System.Windows.Forms.CheckBox
        Me.homepage_rows = New System.Windows.Forms.ComboBox
        Me.guide_rows = New System.Windows.Forms.ComboBox
        Me.password_box = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.media_share_panel = New System.Windows.Forms.Panel
        Me.music_folder_button = New System.Windows.Forms.Button
        Me.music_folder = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.picture_folder_button = New System.Windows.Forms.Button
        Me.picture_folder = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.video_folder_button = New System.Windows.Forms.Button
        Me.video_folder = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.media_sharing_check = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.save_button = New System.Windows.Forms.Button
        Me.ip_page = New System.Windows.Forms.TabPage
        Me.Button2 = New System.Windows.Forms.Button
        Me.Label13 = New System.Windows.Forms.Label
        Me.internal_host_link = New System.Windows.Forms.LinkLabel
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.host_link = New System.Windows.Forms.LinkLabel
        Me.ip_label = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.media_folder_dialog = New System.Windows.Forms.FolderBrowserDialog
        Me.TabControl1.SuspendLayout()
        Me.welcome_page.SuspendLayout()
        Me.share_page.SuspendLayout()
        Me.config_page.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.media_share_panel.SuspendLayout()
        Me.ip_page.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.welcome_page)
        Me.TabControl1.Controls.Add(Me.config_page)
        Me.TabControl1.Controls.Add(Me.share_page)
        Me.TabControl1.Controls.Add(Me.ip_page)
        Me.TabControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.TabControl1.Location = New System.Drawing.Point(8, 64)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(560, 360)
        Me.TabControl1.TabIndex = 0
        '
        'welcome_page
        '
        Me.welcome_page.BackColor = System.Drawing.SystemColors.Control
        Me.welcome_page.Controls.Add(Me.Label5)
        Me.welcome_page.Controls.Add(Me.faq_link)
        Me.welcome_page.Controls.Add(Me.Label4)
        Me.welcome_page.Controls.Add(Me.Label16)
        Me.welcome_page.Controls.Add(Me.Label15)
        Me.welcome_page.Location = New System.Drawing.Point(4, 24)
        Me.welcome_page.Name = "welcome_page"
        Me.welcome_page.Size = New System.Drawing.Size(552, 332)
        Me.welcome_page.TabIndex = 4
        Me.welcome_page.Text = "Welcome"
        '
        'Label5
        '
        Me.Label5.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.Label5.Location = New System.Drawing.Point(8, 152)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(520, 40)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "If you have questions about WebGuide and the install process, please view the FAQ" & _
        " below."
        '
        'faq_link
        '
        Me.faq_link.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.faq_link.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.faq_link.Location = New System.Drawing.Point(8, 192)
        Me.faq_link.Name = "faq_link"
        Me.faq_link.Size = New System.Drawing.Size(496, 23)
        Me.faq_link.TabIndex = 5
        Me.faq_link.TabStop = True
        Me.faq_link.Text = "LinkLabel1"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Trebuchet MS", 10.25!, System.Drawing.FontStyle.Bold)
        Me.Label4.ForeColor = System.Drawing.Color.Navy
        Me.Label4.Location = New System.Drawing.Point(178, 12)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(12, 16)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "3"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label16
        '
        Me.Label16.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label16.Font = New System.Drawing.Font("Trebuchet MS", 18.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.Navy
        Me.Label16.Location = New System.Drawing.Point(8, 16)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(208, 23)
        Me.Label16.TabIndex = 1
        Me.Label16.Text = "MCE WebGuide"
        '
        'Label15
        '
        Me.Label15.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.Label15.Location = New System.Drawing.Point(8, 64)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(528, 48)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Welcome to the WebGuide 3 configuration wizard.  This wizard will walk you throug" & _
        "h the few steps required to setup WebGuide 3 on your machine."
        '
        'share_page
        '
        Me.share_page.Controls.Add(Me.share_link)
        Me.share_page.Controls.Add(Me.share_label)
        Me.share_page.Controls.Add(Me.Label3)
        Me.share_page.Controls.Add(Me.share_folder)
        Me.share_page.Location = New System.Drawing.Point(4, 24)
        Me.share_page.Name = "share_page"
        Me.share_page.Size = New System.Drawing.Size(552, 332)
        Me.share_page.TabIndex = 1
        Me.share_page.Text = "Recorded TV Share"
        '
        'share_link
        '
        Me.share_link.Location = New System.Drawing.Point(8, 184)
        Me.share_link.Name = "share_link"
        Me.share_link.Size = New System.Drawing.Size(296, 23)
        Me.share_link.TabIndex = 9
        Me.share_link.TabStop = True
        Me.share_link.Text = "LinkLabel1"
        '
        'share_label
        '
        Me.share_label.Location = New System.Drawing.Point(8, 80)
        Me.share_label.Name = "share_label"
        Me.share_label.Size = New System.Drawing.Size(376, 88)
        Me.share_label.TabIndex = 8
        Me.share_label.Text = "share_label"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label3.Location = New System.Drawing.Point(8, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(528, 64)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "MCE WebGuide has the ability to share your Recorded TV folder to other machines o" & _
        "n your LAN and to give the ability to view recorded shows.  In order for this fun" & _
        "ctionality to work, a ""network share"" must be created.  This can be done by clic" & _
        "king the button below."
        '
        'share_folder
        '
        Me.share_folder.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.share_folder.Location = New System.Drawing.Point(16, 224)
        Me.share_folder.Name = "share_folder"
        Me.share_folder.Size = New System.Drawing.Size(88, 23)
        Me.share_folder.TabIndex = 6
        Me.share_folder.Text = "Share Folder"
        '
        'config_page
        '
        Me.config_page.Controls.Add(Me.TabControl2)
        Me.config_page.Controls.Add(Me.save_button)
        Me.config_page.Location = New System.Drawing.Point(4, 24)
        Me.config_page.Name = "config_page"
        Me.config_page.Size = New System.Drawing.Size(552, 332)
        Me.config_page.TabIndex = 3
        Me.config_page.Text = "Configuration"
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabPage1)
        Me.TabControl2.Controls.Add(Me.TabPage2)
        Me.TabControl2.Location = New System.Drawing.Point(4, 4)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(536, 280)
        Me.TabControl2.TabIndex = 14
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.Button1)
        Me.TabPage1.Controls.Add(Me.schedule_exchange)
        Me.TabPage1.Controls.Add(Me.color_grid)
        Me.TabPage1.Controls.Add(Me.homepage_rows)
        Me.TabPage1.Controls.Add(Me.guide_rows)
        Me.TabPage1.Controls.Add(Me.password_box)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(528, 252)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label8.Location = New System.Drawing.Point(8, 8)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(512, 32)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "There are several settings that control how WebGuide works.  You can modify them h" & _
        "ere."
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button1.ForeColor = System.Drawing.Color.DarkGreen
        Me.Button1.Location = New System.Drawing.Point(364, 200)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 23)
        Me.Button1.TabIndex = 22
        Me.Button1.Text = "More Info"
        '
        'schedule_exchange
        '
        Me.schedule_exchange.Checked = True
        Me.schedule_exchange.CheckState = System.Windows.Forms.CheckState.Checked
        Me.schedule_exchange.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.schedule_exchange.Location = New System.Drawing.Point(4, 200)
        Me.schedule_exchange.Name = "schedule_exchange"
        Me.schedule_exchange.Size = New System.Drawing.Size(360, 24)
        Me.schedule_exchange.TabIndex = 21
        Me.schedule_exchange.Text = "Participate in the community recommendation exchange."
        '
        'color_grid
        '
        Me.color_grid.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.color_grid.Location = New System.Drawing.Point(4, 168)
        Me.color_grid.Name = "color_grid"
        Me.color_grid.Size = New System.Drawing.Size(360, 24)
        Me.color_grid.TabIndex = 20
        Me.color_grid.Text = "Colorize Guide (sports, movies & kids)"
        '
        'homepage_rows
        '
        Me.homepage_rows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.homepage_rows.Items.AddRange(New Object() {"2", "4", "6", "8", "10"})
        Me.homepage_rows.Location = New System.Drawing.Point(4, 136)
        Me.homepage_rows.Name = "homepage_rows"
        Me.homepage_rows.Size = New System.Drawing.Size(72, 23)
        Me.homepage_rows.TabIndex = 19
        '
        'guide_rows
        '
        Me.guide_rows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.guide_rows.Items.AddRange(New Object() {"25", "50", "75", "100", "125", "150", "175", "200", "250", "500", "1000"})
        Me.guide_rows.Location = New System.Drawing.Point(4, 96)
        Me.guide_rows.Name = "guide_rows"
        Me.guide_rows.Size = New System.Drawing.Size(72, 23)
        Me.guide_rows.TabIndex = 18
        '
        'password_box
        '
        Me.password_box.Location = New System.Drawing.Point(4, 56)
        Me.password_box.Name = "password_box"
        Me.password_box.Size = New System.Drawing.Size(72, 21)
        Me.password_box.TabIndex = 14
        Me.password_box.Text = "TextBox1"
        '
        'Label9
        '
        Me.Label9.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label9.Location = New System.Drawing.Point(84, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(416, 40)
        Me.Label9.TabIndex = 15
        Me.Label9.Text = "Password:  Leave it blank to disable password protection (not recommended  if your" & _
        " machine is exposed directly to the internet)."
        '
        'Label12
        '
        Me.Label12.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label12.Location = New System.Drawing.Point(84, 136)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(440, 32)
        Me.Label12.TabIndex = 17
        Me.Label12.Text = "Home Rows: How many programs to show on the home page."
        '
        'Label11
        '
        Me.Label11.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label11.Location = New System.Drawing.Point(84, 96)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(440, 32)
        Me.Label11.TabIndex = 16
        Me.Label11.Text = "Guide Rows: How many channels to show at a time in the guide."
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.media_share_panel)
        Me.TabPage2.Controls.Add(Me.media_sharing_check)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(528, 252)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Media Folders"
        '
        'media_share_panel
        '
        Me.media_share_panel.Controls.Add(Me.music_folder_button)
        Me.media_share_panel.Controls.Add(Me.music_folder)
        Me.media_share_panel.Controls.Add(Me.Label14)
        Me.media_share_panel.Controls.Add(Me.picture_folder_button)
        Me.media_share_panel.Controls.Add(Me.picture_folder)
        Me.media_share_panel.Controls.Add(Me.Label10)
        Me.media_share_panel.Controls.Add(Me.video_folder_button)
        Me.media_share_panel.Controls.Add(Me.video_folder)
        Me.media_share_panel.Controls.Add(Me.Label7)
        Me.media_share_panel.Location = New System.Drawing.Point(0, 88)
        Me.media_share_panel.Name = "media_share_panel"
        Me.media_share_panel.Size = New System.Drawing.Size(520, 160)
        Me.media_share_panel.TabIndex = 29
        '
        'music_folder_button
        '
        Me.music_folder_button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.music_folder_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!, System.Drawing.FontStyle.Bold)
        Me.music_folder_button.Location = New System.Drawing.Point(4, 138)
        Me.music_folder_button.Name = "music_folder_button"
        Me.music_folder_button.Size = New System.Drawing.Size(25, 21)
        Me.music_folder_button.TabIndex = 35
        Me.music_folder_button.Text = "..."
        '
        'music_folder
        '
        Me.music_folder.Location = New System.Drawing.Point(36, 138)
        Me.music_folder.Name = "music_folder"
        Me.music_folder.Size = New System.Drawing.Size(480, 21)
        Me.music_folder.TabIndex = 34
        Me.music_folder.Text = ""
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label14.Location = New System.Drawing.Point(4, 120)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(148, 18)
        Me.Label14.TabIndex = 36
        Me.Label14.Text = "Music Folder Location"
        '
        'picture_folder_button
        '
        Me.picture_folder_button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.picture_folder_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!, System.Drawing.FontStyle.Bold)
        Me.picture_folder_button.Location = New System.Drawing.Point(4, 82)
        Me.picture_folder_button.Name = "picture_folder_button"
        Me.picture_folder_button.Size = New System.Drawing.Size(25, 21)
        Me.picture_folder_button.TabIndex = 32
        Me.picture_folder_button.Text = "..."
        '
        'picture_folder
        '
        Me.picture_folder.Location = New System.Drawing.Point(36, 82)
        Me.picture_folder.Name = "picture_folder"
        Me.picture_folder.Size = New System.Drawing.Size(480, 21)
        Me.picture_folder.TabIndex = 31
        Me.picture_folder.Text = ""
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label10.Location = New System.Drawing.Point(4, 64)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(148, 18)
        Me.Label10.TabIndex = 33
        Me.Label10.Text = "Picture Folder Location"
        '
        'video_folder_button
        '
        Me.video_folder_button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.video_folder_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!, System.Drawing.FontStyle.Bold)
        Me.video_folder_button.Location = New System.Drawing.Point(4, 26)
        Me.video_folder_button.Name = "video_folder_button"
        Me.video_folder_button.Size = New System.Drawing.Size(25, 21)
        Me.video_folder_button.TabIndex = 29
        Me.video_folder_button.Text = "..."
        '
        'video_folder
        '
        Me.video_folder.Location = New System.Drawing.Point(36, 26)
        Me.video_folder.Name = "video_folder"
        Me.video_folder.Size = New System.Drawing.Size(480, 21)
        Me.video_folder.TabIndex = 28
        Me.video_folder.Text = ""
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label7.Location = New System.Drawing.Point(4, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(148, 18)
        Me.Label7.TabIndex = 30
        Me.Label7.Text = "Video Folder Location"
        '
        'media_sharing_check
        '
        Me.media_sharing_check.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.media_sharing_check.Location = New System.Drawing.Point(8, 60)
        Me.media_sharing_check.Name = "media_sharing_check"
        Me.media_sharing_check.Size = New System.Drawing.Size(208, 24)
        Me.media_sharing_check.TabIndex = 28
        Me.media_sharing_check.Text = "Enable Media Sharing"
        '
        'Label6
        '
        Me.Label6.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label6.Location = New System.Drawing.Point(8, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(520, 48)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "MCE WebGuide has preliminary support for sharing your media folders.  If you woul" & _
        "d like to have these available via WebGuide, choose them below. Note that this f" & _
        "unctionality is still under development."
        '
        'save_button
        '
        Me.save_button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.save_button.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.save_button.Location = New System.Drawing.Point(224, 296)
        Me.save_button.Name = "save_button"
        Me.save_button.Size = New System.Drawing.Size(120, 32)
        Me.save_button.TabIndex = 7
        Me.save_button.Text = "Save Settings"
        '
        'ip_page
        '
        Me.ip_page.Controls.Add(Me.Button2)
        Me.ip_page.Controls.Add(Me.Label13)
        Me.ip_page.Controls.Add(Me.internal_host_link)
        Me.ip_page.Controls.Add(Me.Label2)
        Me.ip_page.Controls.Add(Me.Label1)
        Me.ip_page.Controls.Add(Me.host_link)
        Me.ip_page.Controls.Add(Me.ip_label)
        Me.ip_page.Location = New System.Drawing.Point(4, 24)
        Me.ip_page.Name = "ip_page"
        Me.ip_page.Size = New System.Drawing.Size(552, 332)
        Me.ip_page.TabIndex = 2
        Me.ip_page.Text = "IP Address"
        '
        'Button2
        '
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button2.Location = New System.Drawing.Point(424, 96)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(72, 32)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Refresh"
        '
        'Label13
        '
        Me.Label13.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label13.Location = New System.Drawing.Point(16, 144)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(480, 24)
        Me.Label13.TabIndex = 5
        Me.Label13.Text = "If you just want to use WebGuide on your internal LAN, you can use the link below" & _
        ":"
        '
        'internal_host_link
        '
        Me.internal_host_link.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.internal_host_link.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.internal_host_link.Location = New System.Drawing.Point(16, 168)
        Me.internal_host_link.Name = "internal_host_link"
        Me.internal_host_link.Size = New System.Drawing.Size(448, 16)
        Me.internal_host_link.TabIndex = 4
        Me.internal_host_link.TabStop = True
        Me.internal_host_link.Text = "LinkLabel1"
        '
        'Label2
        '
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label2.Location = New System.Drawing.Point(8, 208)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(536, 120)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "You can try clicking the links above to see if your machine is accessible from the" & _
        " outside.  If it is not, you may have a firewall between your machine and the in" & _
        "ternet.  If so, you will need to configure your firewall to forward traffic to y" & _
        "our machine.  Most firewalls will allow you to forward requests for a certain po" & _
        "rt (port 80 is for web/HTTP requests) to a machine on your internal network.  Se" & _
        "e your firewall documentation for more information on how to set this up.  If you" & _
        " have the built-in Windows XP firewall enabled, you may have to manually add an " & _
        "exception for port 80.  You can do this in the Windows Firewall settings under C" & _
        "ontrol Panel."
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(528, 80)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "In order to access MCE WebGuide  when you are away from your machine, you need to " & _
        "know the external IP address or name of your machine.  We've looked up your exte" & _
        "rnal address (courtesy of ""whatismyip.com"") and displayed the results below.  We" & _
        "'ve also displayed the associated ""host name"" for the IP address.  This is the de" & _
        "fault host name associated with your IP address, however you may have others ass" & _
        "ociated via alternate DNS services."
        '
        'host_link
        '
        Me.host_link.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.host_link.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.host_link.Location = New System.Drawing.Point(16, 112)
        Me.host_link.Name = "host_link"
        Me.host_link.Size = New System.Drawing.Size(432, 16)
        Me.host_link.TabIndex = 1
        Me.host_link.TabStop = True
        Me.host_link.Text = "host_link"
        '
        'ip_label
        '
        Me.ip_label.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ip_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.ip_label.Location = New System.Drawing.Point(19, 96)
        Me.ip_label.Name = "ip_label"
        Me.ip_label.Size = New System.Drawing.Size(413, 16)
        Me.ip_label.TabIndex = 0
        Me.ip_label.Text = "ip_label"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(16, Byte), Integer), CType(CType(57, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(578, 60)
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(578, 432)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MCE WebGuide3 Configuration"
        Me.TabControl1.ResumeLayout(False)
        Me.welcome_page.ResumeLayout(False)
        Me.share_page.ResumeLayout(False)
        Me.config_page.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.media_share_panel.ResumeLayout(False)
        Me.ip_page.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
