' A single-instance Windows Forms wizard that sets up the local web server for a web application
' and edits that application's web.config, found in the parent of the wizard's folder. On load it
' starts system commands that adjust server and permission settings. It then fills the form with
' the machine's external and internal addresses, the recorded TV folder and its share, and the
' values read from web.config. Saving reloads web.config, overwrites the values of its existing
' keyed "add" rows from the controls, and writes the file back. hasSaved links the Save button to
' the prompt shown on closing.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' loadConfig and updateConfig each replace this with a fresh load from disk, so no parsed
    ''' state is carried from one to the other.
    ''' </summary>
    Private web_config As XmlDataDocument
    ''' <summary>
    ''' Set by updateConfig and read by Form1_Closing; nothing resets it, so edits made after a
    ''' first save close without a prompt.
    ''' </summary>
    Dim hasSaved As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' WaitOne(0) returns at once, so a second copy that cannot own the named mutex skips
    ''' Application.Run and exits. Themes are set up before the form is created, because visual
    ''' styles must be enabled before controls are made.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()

        Dim m As New System.Threading.Mutex(False, "MCE WebGuide Wizard")

        InitThemes()

        Application.DoEvents()

        If m.WaitOne(0, False) Then
            Application.Run(New Form1)
        End If

        m.Close()

    End Sub


    ''' <summary>
    ''' Shell is called without waiting, so the commands started by setExternalSettings may still be
    ''' running when loadConfig reads web.config. getIP and getShare catch their own errors, but
    ''' loadConfig does not, so a missing or unreadable web.config raises out of this handler.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Errors from the external setup commands are reported, and the form still loads and the
        ' steps below still run.
        Try
            setExternalSettings()

        Catch ex As Exception
            MsgBox("There was an error applying the system settings:" + ControlChars.NewLine + ex.Message, MsgBoxStyle.Critical)
        End Try


        faq_link.Text = "http://lanrorio.com/webguide/faq.aspx"
        faq_link.Links(0).LinkData = "http://lanrorio.com/webguide/faq.aspx"

        getIP()

        getShare()

        loadConfig()

    End Sub

    ''' <summary>
    ''' Visual styles are enabled only on NT systems at version 5.1 or later and only when the
    ''' Themes feature is present. For example, Major 5 with Minor 1 passes, but Major 5 with Minor
    ''' 0 does not.
    ''' </summary>
    Private Shared Sub InitThemes()

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            If Environment.OSVersion.Version.Major > 5 OrElse (Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor > 0) Then
                If (System.Windows.Forms.OSFeature.Feature.IsPresent(OSFeature.Themes)) Then
                    Application.EnableVisualStyles()
                End If
                Application.DoEvents()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each command runs hidden and Shell returns at once, so exit codes are never seen; an
    ''' exception comes only when a program cannot be started. Paths that begin with a backslash
    ''' resolve against the root of the current drive.
    ''' </summary>
    Private Sub setExternalSettings()

        Shell("cscript \InetPub\AdminScripts\adsutil.vbs set w3svc/MaxConnections 40", AppWinStyle.Hide)

        Shell("\Windows\Microsoft.NET\Framework\v1.1.4322\aspnet_regiis.exe -i", AppWinStyle.Hide)

        Console.WriteLine("cacls.exe " + Directory.GetParent(Application.StartupPath).FullName + "\web.config /E /G: ASPNET:F")

        ' The web.config path is quoted because the parent folder may contain spaces, and /E edits
        ' the existing access list instead of replacing it.
        Shell("cacls.exe """ + Directory.GetParent(Application.StartupPath).FullName + "\web.config"" /E /G ASPNET:F", AppWinStyle.Hide)

        ' The first check looks in the wizard folder. The second looks in its parent folder.
        If File.Exists(Application.StartupPath + "\dcomperm.exe") Then
            Shell(Application.StartupPath + "\dcomperm -al {FA018B44-5E9F-4875-B127-5085A1B02ABD} set aspnet permit level:la", AppWinStyle.Hide)
        ElseIf File.Exists(Directory.GetParent(Application.StartupPath).FullName + "\dcomperm.exe") Then
            Shell("""" + Directory.GetParent(Application.StartupPath).FullName + "\dcomperm.exe"" -al {FA018B44-5E9F-4875-B127-5085A1B02ABD} set aspnet permit level:la", AppWinStyle.Hide)
        Else
            ' Only a message is shown, not an exception, so Form1_Load's error box is not
            ' triggered for this case.
            MsgBox("Couldn't find 'dcomperm.exe', which should be in the Wizard folder.")
        End If

    End Sub

    ''' <summary>
    ''' The schema is inferred from web.config itself before loading, which gives the DataSet an
    ''' "add" table with "key" and "value" columns for getSetting to scan.
    ''' </summary>
    Private Sub loadConfig()

        web_config = New System.Xml.XmlDataDocument()
        web_config.DataSet.ReadXmlSchema(Directory.GetParent(Application.StartupPath).FullName + "\web.config")
        web_config.Load(Directory.GetParent(Application.StartupPath).FullName + "\web.config")

        password_box.Text = getSetting(web_config, "password")
        ' This depends on converting the stored text to Boolean, so the value must read as True or
        ' False, which is how updateConfig writes it.
        schedule_exchange.Checked = getSetting(web_config, "schedule_exchange")

        video_folder.Text = getSetting(web_config, "video_folder")
        music_folder.Text = getSetting(web_config, "music_folder")
        picture_folder.Text = getSetting(web_config, "picture_folder")

        ' Sharing is first guessed from whether any folder is set, and a non-empty share_media
        ' value then overrides that guess.
        If video_folder.Text <> "" Or music_folder.Text <> "" Or picture_folder.Text <> "" Then
            media_sharing_check.Checked = True
        End If

        If getSetting(web_config, "share_media") <> "" Then
            media_sharing_check.Checked = getSetting(web_config, "share_media")
        End If

        color_grid.Checked = getSetting(web_config, "color_grid")


        Dim tempSetting As String = getSetting(web_config, "guide_rows")

        Try
            ' The saved text is compared with each list item and the last match is selected. For
            ' example, a stored "20" selects the item "20". With no match, or if a comparison
            ' throws into the empty Catch, the current selection stays.
            For i As Integer = 0 To guide_rows.Items.Count - 1
                If guide_rows.Items(i) = getSetting(web_config, "guide_rows") Then
                    guide_rows.SelectedIndex = i
                End If
            Next
        Catch ex As Exception

        End Try

        Try
            For i As Integer = 0 To homepage_rows.Items.Count - 1
                If homepage_rows.Items(i) = getSetting(web_config, "homepage_rows") Then
                    homepage_rows.SelectedIndex = i
                End If
            Next
        Catch ex As Exception

        End Try


        ' Set directly because CheckedChanged does not fire when the loaded value equals the
        ' current one.
        media_share_panel.Enabled = media_sharing_check.Checked


    End Sub

    ''' <summary>
    ''' Returns the value of the first "add" row whose key matches. A DBNull value or a missing key
    ''' falls off the end and returns Nothing, which VB string comparisons treat as equal to "". If
    ''' the file has no "add" table, Tables("add") is Nothing and the loop throws.
    ''' </summary>
    Private Function getSetting(ByVal source As XmlDataDocument, ByVal key As String) As String

        For Each row As DataRow In source.DataSet.Tables("add").Rows
            If row.Item("key") = key Then
                If row.Item("value") IsNot DBNull.Value Then
                    Return row.Item("value")
                End If
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Reloading from disk keeps entries the form does not show exactly as they are in the file.
    ''' Only keys already in the file change, because saveSetting never adds rows.
    ''' </summary>
    Private Sub updateConfig()

        hasSaved = True

        web_config = New System.Xml.XmlDataDocument()
        web_config.DataSet.ReadXmlSchema(Directory.GetParent(Application.StartupPath).FullName + "\web.config")
        web_config.Load(Directory.GetParent(Application.StartupPath).FullName + "\web.config")

        Console.WriteLine(web_config.DataSet.Tables.Count)

        Dim dt As DataTable
        For Each dt In web_config.DataSet.Tables
            Console.WriteLine(dt.TableName)
        Next

        ' Clearing the folders when sharing is off means the next loadConfig leaves the checkbox
        ' off, unless share_media says otherwise.
        If media_sharing_check.Checked = True Then

            saveSetting(web_config, "video_folder", video_folder.Text)
            saveSetting(web_config, "music_folder", music_folder.Text)
            saveSetting(web_config, "picture_folder", picture_folder.Text)

        Else

            saveSetting(web_config, "video_folder", "")
            saveSetting(web_config, "music_folder", "")
            saveSetting(web_config, "picture_folder", "")

        End If

        saveSetting(web_config, "password", password_box.Text)
        saveSetting(web_config, "guide_rows", guide_rows.Text)

        saveSetting(web_config, "homepage_rows", homepage_rows.Text)
        ' The Boolean becomes the text "True" or "False" when it is passed as a String, which is
        ' the form loadConfig reads back.
        saveSetting(web_config, "schedule_exchange", schedule_exchange.Checked)

        saveSetting(web_config, "color_grid", color_grid.Checked)

        ' XmlDataDocument keeps its XML in step with the DataSet, so the row edits made by
        ' saveSetting are part of what is saved.
        web_config.Save(Directory.GetParent(Application.StartupPath).FullName + "\web.config")

    End Sub

    ''' <summary>
    ''' Every row with the key is updated, not only the first, and a key absent from the file is
    ''' skipped without notice.
    ''' </summary>
    Private Sub saveSetting(ByVal dest As XmlDataDocument, ByVal key As String, ByVal value As String)

        For Each row As DataRow In dest.DataSet.Tables("add").Rows
            If row.Item("key") = key Then
                row.Item("value") = value
            End If
        Next

    End Sub


    Private Sub save_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save_button.Click

        updateConfig()

    End Sub

    ''' <summary>
    ''' The share command waits for completion (third argument True) so that getShare afterwards can
    ''' see the new share. A path containing a quote is skipped because it would break the quoted
    ''' net share argument. A missing registry key makes key Nothing, and the resulting exception is
    ''' reported by the Catch.
    ''' </summary>
    Private Sub share_folder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles share_folder.Click

        Try

            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\\Windows\CurrentVersion\Media Center\Service\Recording")
            If MsgBox("It looks like your Recorded TV is here: " & key.GetValue("RecordPath") & ControlChars.NewLine & "Do you want to share this folder on your local network?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                If Not CStr(key.GetValue("RecordPath")).Contains("""") Then
                    Shell("net share ""Recorded TV""=""" & key.GetValue("RecordPath") & """", AppWinStyle.Hide, True)
                End If
            End If
            key.Close()


            getShare()

        Catch ex As Exception
            MsgBox("There was an error sharing the folder:" + ControlChars.NewLine + ex.Message, MsgBoxStyle.Critical)

        End Try


    End Sub


    ''' <summary>
    ''' The link points to the UNC path \\host\Recorded TV and is shown only when that path already
    ''' exists as a reachable directory. Any error hides both the link and the share button.
    ''' </summary>
    Private Sub getShare()

        Try

            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\\Windows\CurrentVersion\Media Center\Service\Recording")

            share_label.Text = "It appears the your recorded TV shows are saved to this folder: " + ControlChars.NewLine
            share_label.Text &= key.GetValue("RecordPath") & ControlChars.NewLine
            key.Close()

            share_label.Text += "If you click the button below, the folder will be shared on your network as 'Recorded TV'."

            share_link.Text = "\\" + System.Net.Dns.GetHostName() + "\Recorded TV"
            share_link.Links(0).LinkData = "\\" + System.Net.Dns.GetHostName() + "\Recorded TV"

            If Directory.Exists("\\" + System.Net.Dns.GetHostName() + "\Recorded TV") Then
                share_link.Visible = True
            Else
                share_link.Visible = False
            End If


        Catch ex As Exception
            MsgBox("There was an error finding your Recorded TV folder.  Is this a Media Center PC?" + ControlChars.NewLine + ex.Message, MsgBoxStyle.Critical)
            share_link.Visible = False
            share_folder.Visible = False
        End Try

    End Sub

    Private Sub getIP()

        Dim ip_address As String
        Dim wc As New WebClient

        Try
            ' Get the external IP info
            Dim tmp As String = System.Text.Encoding.ASCII.GetString(wc.DownloadData("http://whatismyip.com"))

            Dim i As Integer = tmp.ToLower.IndexOf("displaycopy('") + 13
            Dim i2 As Integer = InStr(i, tmp, "')") - 1
            ip_address = tmp.Substring(i, i2 - i).Trim


            Dim host As IPHostEntry
            Dim alias_name, host_name As String


            host = Dns.GetHostByAddress(ip_address)

            host_name = host.HostName

            For Each alias_name In host.Aliases
                Console.WriteLine(Me.Name)
            Next

            If host_name <> "" Then
                ip_label.Text = host_name + " (" + ip_address.Replace("WhatIsMyIP.com", "") + ")"
                host_link.Text = "http://" + host_name + "/" + Directory.GetParent(Application.StartupPath).Name
                host_link.Links(0).LinkData = "http://" + host_name + "/" + Directory.GetParent(Application.StartupPath).Name
            Else
                ip_label.Text = ip_address
                host_link.Text = "http://" + ip_address + "/" + Directory.GetParent(Application.StartupPath).Name
                host_link.Links(0).LinkData = "http://" + ip_address + "/" + Directory.GetParent(Application.StartupPath).Name
            End If


        Catch ex As Exception

            ip_label.Text = "unknown"
            host_link.Text = "unknown"

        End Try

        ' The internal link is built separately, so it still gets set when the external lookup
        ' fails.
        Try
            internal_host_link.Text = "http://" + System.Net.Dns.GetHostName() + "/" + Directory.GetParent(Application.StartupPath).Name
            internal_host_link.Links(0).LinkData = "http://" + System.Net.Dns.GetHostName() + "/" + Directory.GetParent(Application.StartupPath).Name
        Catch ex As Exception
            internal_host_link.Text = "unknown"
        End Try


    End Sub

    ''' <summary>
    ''' explorer opens the LinkData, whether it is a URL or a UNC path; the other link handlers work
    ''' the same way.
    ''' </summary>
    Private Sub host_link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles host_link.LinkClicked

        Shell("explorer " & e.Link.LinkData, AppWinStyle.NormalFocus)

    End Sub

    Private Sub share_link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles share_link.LinkClicked
        Shell("explorer " & e.Link.LinkData, AppWinStyle.NormalFocus)
    End Sub

    Private Sub internal_host_link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles internal_host_link.LinkClicked
        Shell("explorer " & e.Link.LinkData, AppWinStyle.NormalFocus)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        MsgBox("This feature allows for program recommendations and 'top 10' lists based on other users' recording choices." + ControlChars.NewLine + "Note: This requires sending anonymous data on your recording choices to a central server.  All data is anonymous and only used in aggregate form.", MsgBoxStyle.Information, "Feature Info")
    End Sub

    ''' <summary>
    ''' Runs the address lookup again, for example after the connection changes.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        getIP()

    End Sub

    Private Sub faq_link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles faq_link.LinkClicked

        Shell("explorer " & e.Link.LinkData, AppWinStyle.NormalFocus)

    End Sub

    ''' <summary>
    ''' The dialog starts at the current folder or, when that is empty, at Documents. Resetting
    ''' SelectedPath afterwards keeps one folder's choice from becoming the start of another
    ''' folder's dialog.
    ''' </summary>
    Private Sub video_folder_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles video_folder_button.Click


        media_folder_dialog.SelectedPath = video_folder.Text
        If media_folder_dialog.SelectedPath = "" Then
            media_folder_dialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If
        ' SelectedPath is copied back only when the dialog is confirmed.
        If media_folder_dialog.ShowDialog(Me) = DialogResult.OK Then
            video_folder.Text = media_folder_dialog.SelectedPath
        End If

        media_folder_dialog.SelectedPath = ""

    End Sub

    Private Sub media_sharing_check_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles media_sharing_check.CheckedChanged
        media_share_panel.Enabled = media_sharing_check.Checked
    End Sub

    Private Sub picture_folder_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picture_folder_button.Click
        media_folder_dialog.SelectedPath = picture_folder.Text
        If media_folder_dialog.SelectedPath = "" Then
            media_folder_dialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        End If

        If media_folder_dialog.ShowDialog(Me) = DialogResult.OK Then
            picture_folder.Text = media_folder_dialog.SelectedPath
        End If

        media_folder_dialog.SelectedPath = ""

    End Sub

    Private Sub music_folder_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles music_folder_button.Click

        media_folder_dialog.SelectedPath = music_folder.Text
        If media_folder_dialog.SelectedPath = "" Then
            media_folder_dialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
        End If

        If media_folder_dialog.ShowDialog(Me) = DialogResult.OK Then
            music_folder.Text = media_folder_dialog.SelectedPath
        End If

        media_folder_dialog.SelectedPath = ""

    End Sub

    ''' <summary>
    ''' Yes saves and then closes, No closes without saving, and Cancel keeps the form open by
    ''' setting e.Cancel.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        If Not hasSaved Then
            Dim result As MsgBoxResult = MsgBox("You have not saved your settings.  Would you like to save now?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Save Settings")
            If result = MsgBoxResult.Yes Then
                updateConfig()
            ElseIf result = MsgBoxResult.Cancel Then
                e.Cancel = True
            End If
        End If

    End Sub
End Class
