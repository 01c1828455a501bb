Imports Microsoft.Win32

''' <summary>
''' Example setup host, run as: SetupHost.exe InstallDir/ [--uninstall] [/Name=Value ...]
''' It does the Windows Installer's part of the setup and no more: creates belnebex.mdb (with Covers\ and
''' Photos\) from the schema Database\belnebex.sql in the install folder, writes HKLM Software\BelneBex\InstallPath,
''' then runs the project's Installer (Install and Commit, or Uninstall) with the parameters the setup
''' passes it. /Name=Value overrides a parameter (defaults: AllUsers=0, StartPageMenu=1, Donation=0).
''' Where the registry lacks what Windows (Media Center) would hold, it is seeded first: the machine
''' language, the Media Center extensibility key and the perceived type of the usual video files.
''' </summary>
Module SetupHost

    Function Main(ByVal args() As String) As Integer
        Dim strTargetDir As String = args(0)
        Dim objInstaller As New belnebexdeployment.belnebexdeployment()
        objInstaller.Context = New System.Configuration.Install.InstallContext()
        objInstaller.Context.Parameters("TargetDir") = strTargetDir
        objInstaller.Context.Parameters("AllUsers") = "0"
        objInstaller.Context.Parameters("StartPageMenu") = "1"
        objInstaller.Context.Parameters("Donation") = "0"
        For Each strArg As String In args
            If strArg.StartsWith("/") And strArg.Contains("=") Then
                objInstaller.Context.Parameters(strArg.Substring(1, strArg.IndexOf("=") - 1)) = strArg.Substring(strArg.IndexOf("=") + 1)
            End If
        Next

        Dim hshState As New Hashtable
        If Array.IndexOf(args, "--uninstall") >= 0 Then
            objInstaller.Uninstall(hshState)
        Else
            SeedWindows()
            CreateDatabase(strTargetDir, objInstaller)
            Registry.LocalMachine.CreateSubKey("Software\BelneBex").SetValue("InstallPath", strTargetDir)
            objInstaller.Install(hshState)
            objInstaller.Commit(hshState)
            ' Mono's Installer.Commit does not raise OnCommitted, as the Windows one does
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                objInstaller.GetType().GetMethod("OnCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objInstaller, New Object() {hshState})
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' belnebex.mdb from the Jet statements of Database\belnebex.sql, through the installer's Jet stand-in; an existing database is kept.
    ''' </summary>
    Private Sub CreateDatabase(ByVal strTargetDir As String, ByVal objInstaller As Object)
        Directory.CreateDirectory(strTargetDir & "Covers")
        Directory.CreateDirectory(strTargetDir & "Photos")
        If File.Exists(strTargetDir & "belnebex.mdb") Then Return
        File.WriteAllBytes(strTargetDir & "belnebex.mdb", New Byte() {})
        Dim objConnection As Object = Activator.CreateInstance(objInstaller.GetType().Assembly.GetType("System.Data.OleDb.OleDbConnection"), _
            "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strTargetDir & "belnebex.mdb;")
        objConnection.Open()
        For Each strLine As String In File.ReadAllLines(Path.Combine(strTargetDir, "Database", "belnebex.sql"))
            If strLine.Trim() <> "" And Not strLine.StartsWith("--") Then
                Dim objCommand As Object = objConnection.CreateCommand()
                objCommand.CommandText = strLine.TrimEnd().TrimEnd(";"c)
                objCommand.ExecuteNonQuery()
            End If
        Next
        objConnection.Close()
    End Sub

    ''' <summary>
    ''' What a Windows Media Center PC holds in its registry and the installer relies on, written only where absent.
    ''' </summary>
    Private Sub SeedWindows()
        Dim regLanguage As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\Nls\Language")
        If regLanguage.GetValue("Default") Is Nothing Then regLanguage.SetValue("Default", "0409")
        Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\Extensibility")
        For Each strExtension As String In New String() {"avi", "mpg", "mpeg", "mpe", "m1v", "m2v", "wmv", "asf", "mkv", "mp4", "m4v", "mov", "vob", "divx", "xvid", "ogm", "ts"}
            Dim regType As RegistryKey = Registry.ClassesRoot.CreateSubKey("." & strExtension)
            If regType.GetValue("PerceivedType") Is Nothing Then regType.SetValue("PerceivedType", "video")
        Next
    End Sub

End Module
