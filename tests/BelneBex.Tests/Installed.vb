Imports System.Data.OleDb
Imports System.Reflection

' The windows share one database and one registry: the tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' An install of its own for this test run, made as the start script makes it: the build's install folder copied,
' SetupHost run on it (database, registry), and the web stand-in on a free port, reached through the proxy setting.
Friend Module Installed
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Friend ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "belnebex-tests-" & Process.GetCurrentProcess().Id) & "/"
    Friend ReadOnly Dir As String = Temp & "BelneBex/"
    ' exceptions that reached the message loop of a window under test
    Friend ReadOnly Errors As New List(Of Exception)
    Private bolDone As Boolean

    Friend Function Setup() As String
        SyncLock Errors
            If bolDone Then Return Dir
            bolDone = True
            ' WinForms connects to the X display first (a first connection made later, after the setup, failed now and then)
            Dim screen = SystemInformation.WorkingArea
            ' Mono's file dialogs open on the desktop folder and stop on a message when it is missing
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
            ' HKLM follows MONO_REGISTRY_PATH when first used; HKCU lives under HOME, which Mono reads once at start,
            ' so its folder is set in Mono's registry directly (the child SetupHost gets the same through HOME).
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Temp & "registry")
            Environment.SetEnvironmentVariable("HOME", Temp)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Temp & "config")
            ' the browser: the Windows tools' stand-in "explorer", which records the addresses it is given
            Environment.SetEnvironmentVariable("PATH", Root & "/stubs/WindowsTools:" & Environment.GetEnvironmentVariable("PATH"))
            Environment.SetEnvironmentVariable("EXPLORER_LOG", Temp & "opened")
            GetType(Object).Assembly.GetType("Microsoft.Win32.KeyHandler").GetField("user_store", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Temp & ".mono/registry")
            For Each strFolder In {"Modules", "Localization", "ListViews", "Images", "Database"}
                For Each strFile In Directory.GetFiles(Root & "/out/BelneBex/" & strFolder, "*", SearchOption.AllDirectories)
                    Dim strTarget = Dir & strFile.Substring(Root.Length + "/out/BelneBex/".Length)
                    Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                    IO.File.Copy(strFile, strTarget)
                Next
            Next
            IO.File.Copy(Root & "/out/BelneBex/belnebex.mcl", Dir & "belnebex.mcl")
            Directory.CreateDirectory(Dir & "Temp")
            Dim p As New ProcessStartInfo("mono", """" & Root & "/002_belnebexdeployment/src/SetupHost/bin/SetupHost.exe"" """ & Dir & """") With {.UseShellExecute = False, .RedirectStandardError = True}
            Using c = Process.Start(p)
                Dim strError = c.StandardError.ReadToEnd()
                c.WaitForExit()
                Assert.True(c.ExitCode = 0, strError)
            End Using
            IO.File.Copy(Dir & "belnebex.mdb", Temp & "BelneBex.clean.mdb")
            StartWebStandIn(FreePort(), Root & "/stubs/WebStandIn/data.xml")
            ' the culture the start script gives the program: English with day/month dates, as Allocine writes them
            Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("en-GB")
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            AddHandler Application.ThreadException, Sub(s, e) Errors.Add(e.Exception)
        End SyncLock
        Return Dir
    End Function

    ' The addresses the browser was given so far (waits for the n-th).
    Friend Function Opened(ByVal n As Integer) As String()
        For i = 1 To 50
            If IO.File.Exists(Temp & "opened") AndAlso IO.File.ReadAllLines(Temp & "opened").Length >= n Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return If(IO.File.Exists(Temp & "opened"), IO.File.ReadAllLines(Temp & "opened"), {})
    End Function

    ' The first column of the first row a query gives (Nothing for none), on the database the program uses.
    Friend Function Scalar(ByVal strSql As String, Optional ByVal strFolder As String = Nothing) As Object
        Dim cnn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & If(strFolder, BelneBex.Common.GetDatabasePath()) & "belnebex.mdb;")
        cnn.Open()
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = strSql
        Dim o = cmd.ExecuteScalar()
        cnn.Close()
        Return If(TypeOf o Is DBNull, Nothing, o)
    End Function
End Module
