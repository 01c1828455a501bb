Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The machine the jobs run on, made once under the folder Drives.runsettings names: an install folder laid out as
''' the build does and set up by SetupHost, as the start script does; discs as folders in the drive table; the web
''' stand-in on port 8189, reached through the proxy setting; the stand-in player, mounter and DVD changer.
''' </summary>
Friend Module Machine
    Friend Const Dir As String = "/tmp/drives-tests/"
    Friend Const Install As String = Dir & "BelneBex/"
    Friend Const Cache As String = Dir & "home/.config/MCE/BelneBex/DvdInfoCache/"
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Machine).Assembly.CodeBase).LocalPath), "../../../../.."))
    Private ReadOnly Made As New Lazy(Of Boolean)(AddressOf Make)

    Friend Function NewCollection() As BelneBex.Collection
        Assert.True(Made.Value)
        Return New BelneBex.Collection
    End Function

    ' The web stand-in knows the disc made with region byte 254 (data.xml: disc ea43ed895d71e7dc).
    Friend Sub MakeDisc(ByVal strFolder As String, Optional ByVal bytRegion As Byte = 254)
        Directory.CreateDirectory(strFolder & "/VIDEO_TS")
        Dim bytIfo(95) As Byte
        Text.Encoding.ASCII.GetBytes("DVDVIDEO-VMG").CopyTo(bytIfo, 0)
        bytIfo(35) = bytRegion
        Text.Encoding.ASCII.GetBytes("SAMPLE".PadRight(32)).CopyTo(bytIfo, 64)
        File.WriteAllBytes(strFolder & "/VIDEO_TS/VIDEO_TS.IFO", bytIfo)
        File.WriteAllBytes(strFolder & "/VIDEO_TS/VTS_01_1.VOB", New Byte(4095) {})
    End Sub

    Friend Function WaitFor(ByVal f As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 300
            If f() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Function Make() As Boolean
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        For Each strFile In Directory.GetFiles(Root & "/006_BelneBex/src/Install", "*", SearchOption.AllDirectories).Concat(Directory.GetFiles(Root & "/006_BelneBex/src/Database"))
            Dim strTarget = Install & strFile.Substring(Root.Length + 18).Replace("Install/", "")
            Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
            File.Copy(strFile, strTarget)
        Next
        Directory.CreateDirectory(Install & "Modules/DVD Changers")
        File.Copy(Root & "/out/BelneBex/Modules/DVD Changers/DvdChanger.dll", Install & "Modules/DVD Changers/DvdChanger.dll")
        Using p = Process.Start(New ProcessStartInfo("mono", """" & Root & "/002_belnebexdeployment/src/SetupHost/bin/SetupHost.exe"" """ & Install & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
        For Each strProgram In {"Player", "ImageMounter"}
            Directory.CreateDirectory(Dir & strProgram)
            File.Copy(Root & "/stubs/" & strProgram & "/bin/" & strProgram & ".exe", Dir & strProgram & "/" & strProgram & ".exe")
        Next
        ' D: the known disc, E: a disc without video, F: no disc, G: a disc the service does not know, hdd a hard disk
        MakeDisc(Dir & "discs/D:")
        Directory.CreateDirectory(Dir & "discs/E:")
        MakeDisc(Dir & "discs/G:", 1)
        Directory.CreateDirectory(Dir & "hdd")
        MakeDisc(Dir & "changers/COM1/Slot3")
        File.WriteAllText(Dir & "drives.txt", "discs/D:|5|MOON_OVER_LYON" & vbLf & "discs/E:|5|DATA_CD" & vbLf & "discs/F:|5|" & vbLf & "discs/G:|5|OTHER_DISC" & vbLf & "hdd|3|DATA" & vbLf)

        Return StartWebStandIn(8189, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml"))
    End Function
End Module
