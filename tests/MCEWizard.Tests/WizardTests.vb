Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports MCE_Wizard
Imports Microsoft.Win32
Imports Xunit

' The wizard reads the web.config one folder above its own program (Application.StartupPath). In the test host that
' is the SDK's folder, so each test runs again in a child process started from this exe in bin/site/bin, with the
' web guide's web.config copied to bin/site.
Public Class WizardTests
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Site is the folder above Bin, where the wizard looks for web.config; Root is five folders
    ''' above Bin.
    ''' </summary>
    Shared ReadOnly Site As String = Path.GetFullPath(Path.Combine(Bin, ".."))
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Bin, "../../../../.."))
    Shared ReadOnly Recorded As String = Path.Combine(Site, "Recorded TV")

    ''' <summary>
    ''' Entry point of the child process: args(0) names the test to run.
    ''' </summary>
    <STAThread> Public Shared Sub Main(args As String())
        Directory.CreateDirectory(Recorded)
        ' written to disk at once, as the start script seeds it: the wizard opens it by a path Mono finds only there
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center\Service\Recording")
            ' Flush writes the key to the registry files at once, before the wizard reads it in
            ' the same process.
            key.SetValue("RecordPath", Recorded) : key.Flush()
        End Using
        ' aspnet_regiis laid as the start script lays it for every wizard Load: its name as written in the working folder, and /Windows/...
        Process.Start("sh", "-c ""mkdir -p /Windows/Microsoft.NET/Framework/v1.1.4322 && for l in /Windows/Microsoft.NET/Framework/v1.1.4322/ '\Windows\Microsoft.NET\Framework\v1.1.4322\aspnet_regiis.exe'; do ln -sf '" & Root & "/stubs/WindowsTools/aspnet_regiis.exe' $l; done""").WaitForExit()
        ' A failing assertion escapes Main, so the child exits with a nonzero code and the error
        ' on standard error, which RanInChild puts into its own failure message.
        GetType(WizardTests).GetMethod(args(0)).Invoke(New WizardTests, Nothing)
    End Sub

    ' In the test host: runs the calling test in the child and returns True. In the child: returns False.
    Private Shared Function RanInChild(<CallerMemberName> Optional name As String = "") As Boolean
        ' In the child, this test exe is the entry assembly; in the test host it is not, so the
        ' code below runs only in the host.
        If Assembly.GetEntryAssembly() Is GetType(WizardTests).Assembly Then Return False
        Dim screen = SystemInformation.WorkingArea ' holds an X connection, so that Xvfb does not reset between children
        ' Overwriting web.config lets each child start from the unchanged file, so a save made by
        ' an earlier test does not carry over.
        File.Copy(Path.Combine(Root, "010_webguide3/src/web.config"), Path.Combine(Site, "web.config"), True)
        ' CallerMemberName fills in the calling test's method name, and Main looks that method up
        ' by this name.
        Dim p As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "MCEWizard.Tests.exe") & """ " & name) With {.UseShellExecute = False, .RedirectStandardError = True}
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths, ignoring case and treating
        ' backslashes as separators.
        p.EnvironmentVariables("MONO_IOMAP") = "all"
        p.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Site, "registry")
        p.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs/WindowsTools") & ":" & p.EnvironmentVariables("PATH")
        p.EnvironmentVariables("NET_SHARES") = Path.Combine(Site, "shares")
        p.EnvironmentVariables("EXPLORER_LOG") = Path.Combine(Site, "opened")
        p.EnvironmentVariables("HOST_SETUP_LOG") = Path.Combine(Site, "host-setup")
        File.Delete(Path.Combine(Site, "shares")) : File.Delete(Path.Combine(Site, "opened"))
        Using c = Process.Start(p)
            ' Reading standard error asynchronously before waiting keeps the child from blocking
            ' on a full pipe.
            Dim err = c.StandardError.ReadToEndAsync()
            ' A child that hangs is killed after 60 s, and the HasExited check below then reports
            ' the failure.
            If Not c.WaitForExit(60000) Then c.Kill()
            Assert.True(c.HasExited AndAlso c.ExitCode = 0, name & ": " & err.Result)
        End Using
        Return True
    End Function

    ' Shows the wizard; its Load reads web.config and the Recorded TV folder and looks up the addresses.
    Private Shared Function Open() As Form1
        Dim f As New Form1
        ' DoEvents runs the queued messages, so Load has finished before the test reads the
        ' controls.
        f.Show() : Application.DoEvents()
        Return f
    End Function

    Private Shared Function Ctl(f As Form, name As String) As Object
        ' Searches nested containers such as tab pages; a wrong name throws, and the Object result
        ' is accessed late-bound by the callers.
        Return f.Controls.Find(name, True)(0)
    End Function

    ' Calls one of Form1's own event handlers, as a click would.
    Private Shared Sub Handle(f As Form1, handler As String, Optional e As EventArgs = Nothing)
        ' Handlers take (sender, e); the form is passed as the sender, and e defaults to
        ' EventArgs.Empty.
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f, If(e, EventArgs.Empty)})
    End Sub

    ' Runs action and presses the button captioned button in the dialog it opens; returns the dialog's title.
    Private Shared Function Answer(button As String, action As Action) As String
        Dim title As String = Nothing
        ' A Tick handler runs on the UI thread while action waits in a modal dialog, whose message
        ' loop keeps the timer ticking.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each d As Form In Application.OpenForms
                                       ' Any visible form that is not the wizard is treated as the
                                       ' dialog; the timer stops at the first one found, so only
                                       ' one button is pressed.
                                       If TypeOf d Is Form1 OrElse Not d.Visible Then Continue For
                                       t.Stop() : title = d.Text
                                       For Each b As Control In d.Controls
                                           ' Removing "&" lets a caption with an access key, such
                                           ' as "&Yes", match "Yes".
                                           If TypeOf b Is Button AndAlso b.Text.Replace("&", "") = button Then CType(b, Button).PerformClick()
                                       Next
                                       Exit For
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        ' Stays Nothing if no dialog appeared.
        Return title
    End Function

    Private Shared Function Setting(key As String) As String
        Dim x As New XmlDocument
        x.Load(Path.Combine(Site, "web.config"))
        ' Throws if the key is missing, because SelectSingleNode then returns Nothing.
        Return x.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']/@value").Value
    End Function

    <Fact> Public Sub SubMainOpensTheWizardWindowWithItsBanner()
        ' In the host this returns after the child has passed, so the rest of each test runs only
        ' in the child.
        If RanInChild() Then Return
        Dim banner As Object = Nothing
        Dim t As New Timer With {.Interval = 500}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim f As Form = Application.OpenForms(0)
                               If f.Visible Then banner = Ctl(f, "PictureBox1").Image
                               ' If closing the form asks a question, Answer presses No.
                               Answer("No", AddressOf f.Close)
                           End Sub
        t.Start()
        ' Form1.Main runs the message loop and blocks; the timer reads the banner and closes the
        ' form, which ends the loop.
        Form1.Main()
        Assert.NotNull(banner)
    End Sub

    <Fact> Public Sub LoadShowsTheWebGuideSettings()
        If RanInChild() Then Return
        Dim f = Open()
        Assert.Equal(Setting("password"), Ctl(f, "password_box").Text)
        Assert.Equal(Setting("guide_rows"), Ctl(f, "guide_rows").Text)
        Assert.Equal(Setting("homepage_rows"), Ctl(f, "homepage_rows").Text)
        Assert.Equal(CBool(Setting("color_grid")), Ctl(f, "color_grid").Checked)
        Assert.Equal(CBool(Setting("schedule_exchange")), Ctl(f, "schedule_exchange").Checked)
        Assert.Equal(Setting("video_folder"), Ctl(f, "video_folder").Text)
    End Sub

    <Fact> Public Sub SaveSettingsWritesTheWebGuidesWebConfig()
        If RanInChild() Then Return
        Dim f = Open()
        Ctl(f, "password_box").Text = "changed"
        Ctl(f, "guide_rows").SelectedItem = "1000"
        ' The box is set to the opposite of the stored value, so the save makes a visible change.
        Ctl(f, "schedule_exchange").Checked = Not CBool(Setting("schedule_exchange"))
        ' Taken from the control with ToString, this string ("True" or "False") is the form the
        ' value is expected to have in web.config.
        Dim exchange = Ctl(f, "schedule_exchange").Checked.ToString()
        Handle(f, "save_button_Click")
        Assert.Equal({"changed", "1000", exchange}, {Setting("password"), Setting("guide_rows"), Setting("schedule_exchange")})
    End Sub

    <Fact> Public Sub FolderPickersFillTheirBoxes()
        If RanInChild() Then Return
        Dim f = Open()
        Dim starts = {Environment.SpecialFolder.Personal, Environment.SpecialFolder.MyPictures, Environment.SpecialFolder.MyMusic}
        For Each i In {0, 1, 2}
            Dim box = {"video_folder", "picture_folder", "music_folder"}(i)
            Ctl(f, box).Text = ""
            ' Pressing OK without picking a folder accepts the starting folder, so the box
            ' receives that folder.
            Answer("OK", Sub() Handle(f, box & "_button_Click"))
            Assert.Equal(Environment.GetFolderPath(starts(i)), Ctl(f, box).Text)
        Next
    End Sub

    <Fact> Public Sub FolderPickerCancelLeavesAnEmptyBoxEmpty()
        If RanInChild() Then Return
        Dim f = Open()
        Ctl(f, "video_folder").Text = ""
        Answer("Cancel", Sub() Handle(f, "video_folder_button_Click"))
        Assert.Equal("", Ctl(f, "video_folder").Text)
    End Sub

    <Fact> Public Sub ShareFolderSharesTheRecordedTvFolder()
        If RanInChild() Then Return
        Dim f = Open()
        Answer("Yes", Sub() Handle(f, "share_folder_Click"))
        Assert.Equal("Recorded TV=" & Recorded, File.ReadAllText(Path.Combine(Site, "shares")).Trim())
        ' The link reports Visible only while its tab is selected.
        Ctl(f, "TabControl1").SelectedTab = Ctl(f, "share_page")
        Assert.True(Ctl(f, "share_link").Visible)
        Handle(f, "share_link_LinkClicked", New LinkLabelLinkClickedEventArgs(Ctl(f, "share_link").Links(0)))
        Assert.Equal({"\\" & Net.Dns.GetHostName() & "\Recorded TV"}, Lines(Path.Combine(Site, "opened"), 1))
    End Sub

    ' The lines a stand-in has written to log so far, once there are n of them (waits at most 5 s).
    Private Shared Function Lines(log As String, n As Integer) As String()
        ' At most 50 waits of 100 ms; if fewer than n lines appear, whatever is there is returned,
        ' so the assertion shows the actual lines.
        For i = 1 To 50
            If File.Exists(log) AndAlso File.ReadAllLines(log).Length >= n Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return If(File.Exists(log), File.ReadAllLines(log), {})
    End Function

    <Fact> Public Sub LoadPreparesTheHostThroughTheWindowsTools()
        If RanInChild() Then Return
        Dim log = Path.Combine(Site, "host-setup")
        File.Delete(log)
        Open()
        ' Each logged command starts with a number; the lines are sorted by that number, and the
        ' number is then removed before comparing.
        Assert.Equal({"cscript \InetPub\AdminScripts\adsutil.vbs set w3svc/MaxConnections 40", "aspnet_regiis.exe -i", "cacls.exe " & Site & "\web.config /E /G ASPNET:F",
                      "dcomperm -al {FA018B44-5E9F-4875-B127-5085A1B02ABD} set aspnet permit level:la"},
                     Lines(log, 4).OrderBy(Function(l) CInt(l.Split(" "c)(0))).Select(Function(l) l.Substring(l.IndexOf(" "c) + 1)))
    End Sub

    <Fact> Public Sub RefreshLooksUpTheAddresses()
        If RanInChild() Then Return
        ' the web stand-in, as the start script starts it for the wizard, answers whatismyip.com with the address it sees
        StartWebStandIn(FreePort(), Path.Combine(Root, "stubs/WebStandIn/data.xml"))
        Dim f = Open()
        ' Clearing the labels means the assertions can pass only if Button2 fills them again.
        Ctl(f, "ip_label").Text = "" : Ctl(f, "host_link").Text = "" : Ctl(f, "internal_host_link").Text = ""
        Handle(f, "Button2_Click")
        Assert.Contains("127.0.0.1", Ctl(f, "ip_label").Text)
        Assert.Equal("http://" & Net.Dns.GetHostName() & "/site", Ctl(f, "internal_host_link").Text)
        Handle(f, "host_link_LinkClicked", New LinkLabelLinkClickedEventArgs(Ctl(f, "host_link").Links(0)))
        Assert.Equal({"http://" & Net.Dns.GetHostByAddress("127.0.0.1").HostName & "/site"}, Lines(Path.Combine(Site, "opened"), 1))
    End Sub

    <Fact> Public Sub MoreInfoExplainsTheExchange()
        If RanInChild() Then Return
        Assert.Equal("Feature Info", Answer("OK", Sub() Handle(Open(), "Button1_Click")))
    End Sub

    <Fact> Public Sub LinksOpenTheBrowser()
        If RanInChild() Then Return
        Dim f = Open()
        For Each link In {"faq_link", "internal_host_link"}
            Handle(f, link & "_LinkClicked", New LinkLabelLinkClickedEventArgs(Ctl(f, link).Links(0)))
        Next
        Dim opened = Lines(Path.Combine(Site, "opened"), 2)
        Assert.Contains("http://lanrorio.com/webguide/faq.aspx", opened)
        Assert.Contains("http://" & Net.Dns.GetHostName() & "/site", opened)
    End Sub

    <Fact> Public Sub ClosingWithUnsavedChangesAsksToSave()
        If RanInChild() Then Return
        Dim f = Open()
        Ctl(f, "password_box").Text = "at close"
        ' Cancel in the save question keeps the form open with its change still in place.
        Answer("Cancel", AddressOf f.Close)
        Assert.True(f.Visible)
        ' Yes saves the change and closes the form, so web.config now holds the new password.
        Answer("Yes", AddressOf f.Close)
        Assert.Equal("at close", Setting("password"))
    End Sub
End Class
