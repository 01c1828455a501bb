Imports BelneBex
Imports Microsoft.Win32

' The main window's menus: File ▸ Database ▸ Open, Configure, Support, Exit.
Public Class MenuTests
    Inherits WindowTest

    ' An older database (version 29, as the upgrade code left it before its last two steps) is opened and upgraded.
    <Fact> Public Sub DatabaseOpenUpgradesAnOlderDatabase()
        Dim strOld = Installed.Temp & "old/"
        Dim strTrailer = NewFile("old trailer.avi")
        Directory.CreateDirectory(strOld & "Covers")
        Directory.CreateDirectory(strOld & "Photos")
        IO.File.Copy(Installed.Temp & "BelneBex.clean.mdb", strOld & "belnebex.mdb")
        For Each strSql In {"ALTER TABLE tblTitles DROP COLUMN intTrailerType", "ALTER TABLE tblTitleSeries DROP COLUMN bitExcludeHolder", "UPDATE tblDatabase SET intVersion = 29",
                            "INSERT INTO tblTitles (nvcLocalTitle, nvcTrailerUrl, intProductionYear, intCertification, bitWatched) VALUES ('Old Title', '" & strTrailer & "', 1990, 1, False)"}
            Scalar(strSql, strOld)
        Next
        Try
            Answering(Sub() Handle(f, "mitDatabaseOpen_Click"), File(strOld & "belnebex.mdb"))
            Assert.Equal(strOld, Common.GetDatabasePath())
            Assert.Equal(31, Scalar("SELECT intVersion FROM tblDatabase"))
            Assert.Equal(strTrailer & "|1", Scalar("SELECT nvcTrailerUrl FROM tblTitles") & "|" & Scalar("SELECT intTrailerType FROM tblTitles"))
            Assert.Equal(0, Scalar("SELECT COUNT(*) FROM tblTitleSeries WHERE bitExcludeHolder = True"))
            Assert.Equal({"Old Title"}, Items(f, "cmbMovies").Select(Function(i) i.ToString()))
        Finally
            Registry.LocalMachine.OpenSubKey("Software\BelneBex", True).SetValue("DatabasePath", Installed.Dir)
        End Try
    End Sub

    <Fact> Public Sub DvdChangersAreStored()
        Answering(Sub() Handle(f, "mitDVDChangers_Click"), Use(Of Form)(Sub(d)
                                                                           Handle(d, "btnAdd_Click")
                                                                           Field(d, "txtName").Text = "Living Room"
                                                                           Field(d, "cmbComPort").SelectedItem = Items(d, "cmbComPort").First(Function(i) i.Item = 3)
                                                                           Handle(d, "btnUpdate_Click")
                                                                       End Sub))
        Dim key = Registry.CurrentUser.OpenSubKey("Software\BelneBex\DVD Changers\Living Room")
        Assert.Equal("Sony DVP-CX777ES|3", key.GetValue("Type") & "|" & key.GetValue("COM"))
    End Sub

    <Fact> Public Sub ImageMounterIsStored()
        Dim strProgram = NewFile("Tools/mount.exe")
        Answering(Sub() Handle(f, "mitImageMounter_Click"), File(strProgram))
        Assert.Equal(strProgram & "|-mount 0,""{0}""|-unmount 0", String.Join("|", {"Path", "ParmsMount", "ParmsUnmount"}.Select(Function(s) Common.GetUserConfiguration(s, "ImageMounter", ""))))
    End Sub

    ' The version page of the web site (the web stand-in gives this program's own version) is compared with this program's.
    <Fact> Public Sub CheckForUpdatesReadsTheWebVersion()
        Dim shown As New List(Of String)
        Answering(Sub() Handle(f, "mitUpdates_Click"), Read(shown))
        Assert.Equal(CStr(f.LocalizationString(10492)), shown.Single())
    End Sub

    ' Support ▸ Forum, then About: its version, and the donate picture, which opens the donation page.
    <Fact> Public Sub ForumAndAboutWithItsDonateLink()
        Handle(f, "mitForum_Click")
        Assert.Equal("http://www.filmcatalog.example/forum.aspx", Opened(1).Last())
        Dim strVersion As String = Nothing
        Answering(Sub() Handle(f, "mitAbout_Click"), Use(Of About)(Sub(d)
                                                                      strVersion = Field(d, "lblVersion").Text & If(Field(d, "picDonate").Visible, "", " (no donate link)")
                                                                      Handle(d, "picDonate_Click")
                                                                      Handle(d, "About_Click")
                                                                  End Sub, ""))
        Assert.Matches("^BelneBex - Version [0-9]\.[0-9]+$", strVersion)
        Assert.StartsWith("https://www.paypal.com/", Opened(2).Last())
    End Sub

    <Fact> Public Sub ExitClosesTheWindow()
        Handle(f, "mitExit_Click")
        Assert.True(f.IsDisposed)
    End Sub
End Class
