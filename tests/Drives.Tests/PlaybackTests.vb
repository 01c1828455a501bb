Imports Microsoft.Win32

' Playing a title: what to play in its folder, and the external player, image mounter and DVD changer.
Public Class PlaybackTests

    ''' <summary>
    ''' Creates Dir/strName and fills it with five-byte files (New Byte(4) holds five bytes), then
    ''' returns the folder path with no trailing slash; running it on an existing folder just
    ''' overwrites those files.
    ''' </summary>
    Private Shared Function Folder(ByVal strName As String, ParamArray files() As String) As String
        Directory.CreateDirectory(Dir & strName)
        For Each strFile In files
            File.WriteAllBytes(Dir & strName & "/" & strFile, New Byte(4) {})
        Next
        Return Dir & strName
    End Function

    <Fact> Public Sub GetFirstCompatibleVideoFindsTheDvdThePlaylistTheVideosAndTheImage()
        Dim c = NewCollection()
        ' On a DVD folder the result is VIDEO_TS\VIDEO_TS.IFO, joined with backslashes onto the
        ' path as it was given.
        Assert.Equal(Dir & "discs/D:\VIDEO_TS\VIDEO_TS.IFO", c.GetFirstCompatibleVideo(Dir & "discs/D:", False, False, False))
        ' When a folder holds an .m3u playlist, that playlist is chosen over the video files next
        ' to it.
        Assert.Equal(Dir & "list/b.m3u", c.GetFirstCompatibleVideo(Folder("list", "a.avi", "b.m3u"), False, False, False))
        Dim strVideos = Folder("videos", "b.avi", "a.mpg", "notes.txt")
        Assert.Equal(strVideos & "\belnebex.wpl", c.GetFirstCompatibleVideo(strVideos, False, False, False))
        Assert.Contains("<seq><media src=""" & strVideos & "/a.mpg""/><media src=""" & strVideos & "/b.avi""/></seq>", File.ReadAllText(strVideos & "/belnebex.wpl"))
        ' An .iso image is returned, and the picture in the same folder is ignored.
        Assert.Equal(Dir & "image/film.iso", c.GetFirstCompatibleVideo(Folder("image", "film.iso", "cover.jpg"), False, False, False))
    End Sub

    ' Error codes, and a set-top extender, which gets the first video only.
    <Fact> Public Sub GetFirstCompatibleVideoErrorsAndTheSetTopExtender()
        Dim c = NewCollection()
        ' Nothing and the empty string give different codes, -5 and -4.
        Assert.Equal({"-5", "-4"}, {c.GetFirstCompatibleVideo(Nothing, False, False, False), c.GetFirstCompatibleVideo("", False, False, False)})
        ' A folder that does not exist gives "-2|" with more text after it.
        Assert.StartsWith("-2|", c.GetFirstCompatibleVideo(Dir & "missing", False, False, False))
        ' With the extender flag set, no playlist is written; the first video by name, a.mpg, is
        ' returned directly.
        Assert.Equal(Dir & "extender/a.mpg", c.GetFirstCompatibleVideo(Folder("extender", "b.avi", "a.mpg"), True, False, False))
    End Sub

    ' A file without an extension (in a path without a dot) does not stop the search for the video.
    <Fact> Public Sub GetFirstCompatibleVideoSkipsAFileWithoutExtension()
        Dim c = NewCollection()
        Assert.Equal(Dir & "noext/film.avi", c.GetFirstCompatibleVideo(Folder("noext", "README", "film.avi"), False, False, False))
    End Sub

    <Fact> Public Sub StartExternalPlayerPlaysUntilThePlayerExits()
        Dim c = NewCollection()
        c.SetUserConfigurationCommon("ExternalPlayerParms", "/play {0}")
        c.SetUserConfigurationCommon("ExternalPlayerPath", Dir & "none.exe")
        ' When ExternalPlayerPath names a file that does not exist, the result is localized string
        ' 10231 and no player is started.
        Assert.Equal(c.LocalizationStringCommon(10231), c.StartExternalPlayer(Dir & "videos/a.mpg"))

        Dim strMovie = Folder("movie", "my film.avi") & "/my film.avi"
        c.SetUserConfigurationCommon("ExternalPlayerPath", Dir & "Player/Player.exe")
        ' An empty result means the player was started; it runs on its own, so the test waits for
        ' it to exit.
        Assert.Equal("", c.StartExternalPlayer(strMovie))
        Assert.True(WaitFor(Function() c.IsExternalPlayerExited()))
        Assert.Equal("Play" & vbTab & "/play" & vbTab & strMovie & vbLf & "Played" & vbTab & strMovie & vbTab & "5" & vbLf, File.ReadAllText(Dir & "Player/Player.log"))
        ' a second playback is not reported exited before its player exits
        Assert.Equal("", c.StartExternalPlayer(strMovie))
        ' Checked right after the second start, so it fails if the exited state left by the first
        ' playback is still reported.
        Assert.False(c.IsExternalPlayerExited())
        Assert.True(WaitFor(Function() c.IsExternalPlayerExited()))
    End Sub

    ' A one-file ISO 9660 image: VIDEO_TS\VIDEO_TS.IFO.
    Private Shared Function Iso(ByVal bytIfo As Byte()) As Byte()
        ' Twenty-one 2048-byte sectors: 16 holds the volume descriptor, 18 the root directory, 19
        ' VIDEO_TS, and 20 the file data.
        Dim img(21 * 2048 - 1) As Byte
        ' Type 1 followed by "CD001" marks the primary volume descriptor in ISO 9660.
        img(16 * 2048) = 1
        Text.Encoding.ASCII.GetBytes("CD001").CopyTo(img, 16 * 2048 + 1)
        ' The root directory record sits at offset 156 of the descriptor and points to sector 18.
        Record(Chr(0), 18, 2, img, 16 * 2048 + 156)
        ' The root directory holds "." (Chr(0)) and ".." (Chr(1)), both pointing to sector 18,
        ' then the VIDEO_TS directory at sector 19; each inner call returns the offset where the
        ' next record starts.
        Record("VIDEO_TS", 19, 2, img, Record(Chr(1), 18, 2, img, Record(Chr(0), 18, 2, img, 18 * 2048)))
        ' VIDEO_TS holds "." pointing to 19, ".." pointing to 18, and the file at sector 20 with
        ' flags 0 and the real byte length.
        Record("VIDEO_TS.IFO;1", 20, 0, img, Record(Chr(1), 18, 2, img, Record(Chr(0), 19, 2, img, 19 * 2048)), bytIfo.Length)
        bytIfo.CopyTo(img, 20 * 2048)
        Return img
    End Function

    Private Shared Function Record(ByVal strName As String, ByVal intExtent As Integer, ByVal bytFlags As Byte, ByVal img As Byte(), ByVal at As Integer, Optional ByVal intSize As Integer = 2048) As Integer
        ' Record length is 33 plus the name length, padded to an even number; for "VIDEO_TS" that
        ' is 33 + 8 + 1 = 42, and for Chr(0) it is 33 + 1 + 0 = 34.
        img(at) = CByte(33 + strName.Length + (1 - strName.Length Mod 2))
        ' BitConverter writes the little-endian half of each both-endian field: the extent at
        ' offset 2 and the size at offset 10.
        BitConverter.GetBytes(intExtent).CopyTo(img, at + 2)
        BitConverter.GetBytes(intSize).CopyTo(img, at + 10)
        img(at + 25) = bytFlags
        img(at + 32) = CByte(strName.Length)
        Text.Encoding.ASCII.GetBytes(strName).CopyTo(img, at + 33)
        ' Returns the offset just past this record, which lets the calls in Iso be chained.
        Return at + img(at)
    End Function

    <Fact> Public Sub MountISOFileMountsTheImageWithTheMounter()
        Dim c = NewCollection()
        c.SetUserConfigurationCommon("Path", Dir & "none.exe", "ImageMounter")
        ' A mounter path that does not exist gives localized string 10129.
        Assert.Equal(c.LocalizationStringCommon(10129), c.MountISOFile(Dir & "image/film.iso"))

        ' as the Image Mounter dialog sets it
        c.SetUserConfigurationCommon("Path", Dir & "ImageMounter/ImageMounter.exe", "ImageMounter")
        ' The quotes around {0} keep an image path that contains a space together as one argument.
        c.SetUserConfigurationCommon("ParmsMount", "-mount 0,""{0}""", "ImageMounter")
        c.SetUserConfigurationCommon("ParmsUnmount", "-unmount 0", "ImageMounter")
        Dim strImage = Folder("iso") & "/my film.iso"
        Dim bytIfo = File.ReadAllBytes(Dir & "discs/D:/VIDEO_TS/VIDEO_TS.IFO")
        File.WriteAllBytes(strImage, Iso(bytIfo))
        Assert.Equal("", c.MountISOFile(strImage))
        Assert.True(WaitFor(Function() File.Exists(Dir & "ImageMounter/ImageMounter.log") AndAlso File.ReadAllText(Dir & "ImageMounter/ImageMounter.log").Split(vbLf).Length = 5))
        ' Only the argument lines start with "-": the unmount comes before the mount, and the
        ' quotes from ParmsMount have been removed from the path by the time it is logged.
        Assert.Equal({"-unmount 0", "-mount 0," & strImage}, File.ReadAllLines(Dir & "ImageMounter/ImageMounter.log").Where(Function(l) l.StartsWith("-")))
        Assert.Equal(bytIfo, File.ReadAllBytes(Dir & "ImageMounter/drive0:/VIDEO_TS/VIDEO_TS.IFO"))
    End Sub

    ' A mounter that cannot be started is logged; the program goes on.
    <Fact> Public Sub MountISOFileLogsAMounterThatCannotStart()
        Dim c = NewCollection()
        File.WriteAllText(Dir & "mounter.txt", "")
        c.SetUserConfigurationCommon("Path", Dir & "mounter.txt", "ImageMounter")
        ' A file that exists but cannot be run still gives "", and the failure shows up only in
        ' the program's log.
        Assert.Equal("", c.MountISOFile(Dir & "image/film.iso"))
        Assert.True(WaitFor(Function()
                                ' ReadWrite sharing lets the test read the log while the program
                                ' still has it open, and OpenOrCreate makes a missing log read as
                                ' empty instead of throwing.
                                Using r As New StreamReader(New FileStream(Install & "belnebex.log.txt", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite))
                                    Return r.ReadToEnd().Contains("Could not start ImageMounter")
                                End Using
                            End Function))
    End Sub

    ' The changers as the DVD Changers dialog stores them.
    <Fact> Public Sub LoadChangerDiscLoadsTheSlotThroughItsHandler()
        Dim c = NewCollection()
        ' Each pair is a changer name and its type; both changers are stored on COM 1, which maps
        ' to the changers/COM1 folder.
        For Each changer In {({"Living Room", "Sony DVP-CX777ES"}), ({"Attic", "Unknown Changer"})}
            Dim regChanger = Registry.CurrentUser.CreateSubKey("Software\BelneBex\DVD Changers\" & changer(0))
            regChanger.SetValue("Type", changer(1))
            regChanger.SetValue("COM", 1)
        Next
        Assert.Equal("", c.LoadChangerDisc("Living Room", "3"))
        ' Loading slot 3 copies that slot's disc into the changer's Drive: folder.
        Assert.Equal(File.ReadAllBytes(Dir & "changers/COM1/Slot3/VIDEO_TS/VIDEO_TS.IFO"), File.ReadAllBytes(Dir & "changers/COM1/Drive:/VIDEO_TS/VIDEO_TS.IFO"))

        ' Only Slot3 holds a disc, so slot 4 gets the handler's own message about an empty slot.
        Assert.Equal("Slot 4 of Living Room is empty.", c.LoadChangerDisc("Living Room", "4"))
        Assert.Equal(c.LocalizationStringCommon(10581), c.LoadChangerDisc("Kitchen", "1"))
        Assert.Equal(c.LocalizationStringCommon(10580), c.LoadChangerDisc("Attic", "1"))
        ' Only the Living Room calls reach the changer log, so the unknown name and the unknown
        ' type are turned away before any handler runs.
        Assert.Equal("LoadDisc Living Room 3" & vbLf & "LoadDisc Living Room 4" & vbLf, File.ReadAllText(Dir & "changers/COM1/changer.log"))
    End Sub
End Class
