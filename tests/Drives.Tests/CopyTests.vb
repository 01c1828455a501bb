' Copying the DVD in a drive to a folder on disk, as the copy page does it.
Public Class CopyTests
    Const D As String = Dir & "discs/D:\"

    Private Shared Function CopyAndWait(ByVal c As BelneBex.Collection, ByVal strTarget As String, Optional ByVal strDrive As String = D) As Boolean
        c.Copy(strDrive, strTarget)
        Assert.True(WaitFor(Function() c.IsFinished()))
        Return c.IsFailed()
    End Function

    <Fact> Public Sub CopyDvdToDisk()
        Dim c = NewCollection()
        Assert.Contains(D, c.DVDDrives().Split("|"c))
        Assert.Equal("Compact Disc", c.Drive_GetType(D))
        Assert.Equal(0, c.IsValidDVD(D))
        Assert.Equal({"MOON_OVER_LYON", "4192"}, {c.GetVolumeName(D), c.GetVolumeSize(D)})
        Assert.Contains(Dir & "hdd\", c.CopyFolders().Split("|"c))
        Dim strTarget As String = Dir & "hdd/" & c.GetValidFolderString("Moon: Lyon")
        Assert.Equal(Dir & "hdd/Moon_ Lyon", strTarget)
        Assert.False(c.FolderExists(strTarget))
        Assert.True(c.CreateTargetFolder(strTarget))
        Assert.Equal(0, c.IsCopyAllowed(D, Dir & "hdd"))
        Assert.False(CopyAndWait(c, strTarget))
        Assert.Equal({"4 KB / 4 KB", "0 MB / 0 MB", "100"}, {c.ProgressKiloBytes(), c.ProgressMegaBytes(), CStr(c.ProgressPercentage())})
        Assert.Equal(File.ReadAllBytes(Dir & "discs/D:/VIDEO_TS/VIDEO_TS.IFO"), File.ReadAllBytes(strTarget & "/VIDEO_TS/VIDEO_TS.IFO"))
        Assert.Equal(4096, New FileInfo(strTarget & "/VIDEO_TS/VTS_01_1.VOB").Length)
        Assert.Contains(strTarget & "\", c.SubDirectories(Dir & "hdd").Split("|"c))
    End Sub

    ' Only a video DVD in a CD/DVD drive to an existing folder; a copy that fails after one that did not
    ' reports it, and leaves no folder; a copy from a drive with no disc is reported as failed.
    <Fact> Public Sub CopyRefusesWhatIsNoDvdAndAFailedCopyLeavesNothing()
        Dim c = NewCollection()
        Assert.Equal({-1, -2, -3}, {c.IsValidDVD(Dir & "hdd"), c.IsValidDVD(Dir & "discs/E:\"), c.IsCopyAllowed(D, Dir & "missing")})
        Assert.False(CopyAndWait(c, Dir & "hdd/Good"))
        Assert.True(CopyAndWait(c, Dir & "hdd/NoDisc", Dir & "discs/F:\"))
        Assert.False(CopyAndWait(c, Dir & "hdd/Good"))
        Directory.CreateDirectory(Dir & "hdd/Bad/VIDEO_TS/VIDEO_TS.IFO")
        Assert.True(CopyAndWait(c, Dir & "hdd/Bad"))
        Assert.False(Directory.Exists(Dir & "hdd/Bad"))
    End Sub
End Class
