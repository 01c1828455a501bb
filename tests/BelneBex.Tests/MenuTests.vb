Imports BelneBex
Imports Microsoft.Win32

' The main window's menus: File ▸ Database ▸ Open, Configure, Support, Exit.
Public Class MenuTests
    Inherits WindowTest

    ' An older database (version 29, as the upgrade code left it before its last two steps) is opened and upgraded.
    ' A later Open, refused and then cancelled, keeps it.
    <Fact> Public Sub DatabaseOpenUpgradesAnOlderDatabase()
        ' The old database starts as a copy of the clean database taken during Setup. Scalar is
        ' given strOld, so the statements change that copy and not the open one.
        Dim strOld = Installed.Temp & "old/"
        Dim strTrailer = NewFile("old trailer.avi")
        Directory.CreateDirectory(strOld & "Covers")
        Directory.CreateDirectory(strOld & "Photos")
        IO.File.Copy(Installed.Temp & "BelneBex.clean.mdb", strOld & "belnebex.mdb")
        For Each strSql In {"ALTER TABLE tblTitles DROP COLUMN intTrailerType", "ALTER TABLE tblTitleSeries DROP COLUMN bitExcludeHolder", "UPDATE tblDatabase SET intVersion = 29",
                            "INSERT INTO tblTitles (nvcLocalTitle, nvcTrailerUrl, intProductionYear, intCertification, bitWatched) VALUES ('Old Title', '" & strTrailer & "', 1990, 1, False)"}
            ' The statements drop the two columns the last steps add, set version 29, and add one
            ' title whose trailer path points at a real file.
            Scalar(strSql, strOld)
        Next
        ' Finally puts the install folder back as DatabasePath in the registry, whether or not the
        ' assertions pass.
        Try
            Answering(Sub() Handle(f, "mitDatabaseOpen_Click"), File(strOld & "belnebex.mdb"))
            Assert.Equal(strOld, Common.GetDatabasePath())
            ' Opening the file runs the upgrade from 29 to 31.
            Assert.Equal(31, Scalar("SELECT intVersion FROM tblDatabase"))
            ' The trailer path is kept and its re-added type column reads 1.
            Assert.Equal(strTrailer & "|1", Scalar("SELECT nvcTrailerUrl FROM tblTitles") & "|" & Scalar("SELECT intTrailerType FROM tblTitles"))
            Assert.Equal(0, Scalar("SELECT COUNT(*) FROM tblTitleSeries WHERE bitExcludeHolder = True"))
            Assert.Equal({"Old Title"}, Items(f, "cmbMovies").Select(Function(i) i.ToString()))
            ' A pick without Covers and Photos beside it is refused once; Cancel then keeps the open database.
            Dim shown As New List(Of String)
            ' Nothing is created beside bad/belnebex.mdb. The one message is read and Cancel
            ' pressed, and the database path must still be strOld.
            Answering(Sub() Handle(f, "mitDatabaseOpen_Click"), File(NewFile("bad/belnebex.mdb")), Read(shown), Press("Cancel"))
            Assert.Equal({CStr(f.LocalizationString(10444))}, shown)
            Assert.Equal(strOld, Common.GetDatabasePath())
        Finally
            Registry.LocalMachine.OpenSubKey("Software\BelneBex", True).SetValue("DatabasePath", Installed.Dir)
        End Try
    End Sub

    ' An early database (before its version table: the tables and columns the upgrade steps go on to add or drop)
    ' is upgraded through every step to 31, its questions answered, and its title then opened and saved. The title's
    ' page names no cast; of its four photos only one is missing (two are stored as bare identifiers).
    <Fact> Public Sub DatabaseOpenUpgradesAnEarlyDatabase()
        Dim strOld = Installed.Temp & "early/"
        Directory.CreateDirectory(strOld & "Covers")
        Directory.CreateDirectory(strOld & "Photos")
        ' An empty file is put at the path first; the statements below then give it the early
        ' schema.
        IO.File.WriteAllBytes(strOld & "belnebex.mdb", {})
        ' The director's photo exists under its stored name with an extension, while the actor's
        ' gone.jpg is never created.
        IO.File.Copy(NewFile("director.jpg"), strOld & "Photos/director.jpg")
        ' photos stored as a bare identifier, their files named without an extension
        Dim strBare = {Guid.NewGuid.ToString, Guid.NewGuid.ToString}
        For Each strId In strBare
            ' These two files keep the bare identifier as their whole name, with no extension.
            IO.File.Copy(NewFile("director.jpg"), strOld & "Photos/" & strId)
        Next
        ' Directors and actors share the same early column list.
        Dim strPerson = "(intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255), nvcImage TEXT(255), intImageWidth LONG, intImageHeight LONG, nvcUrl TEXT(255), nvcImageUrl TEXT(255))"
        ' The early title row has year 0, runtime -1, offline number 7 and a cover stored as an
        ' absolute path outside Covers.
        For Each strSql In {"CREATE TABLE tblTitles (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcLocalTitle TEXT(255), nvcOriginalTitle TEXT(255), ntxDescription MEMO, nvcDirector TEXT(255), intDirector LONG, intProductionYear LONG, datDVDRelease DATETIME, intRating LONG, intRuntime LONG, nvcCover TEXT(255), intCoverWidth LONG, intCoverHeight LONG, bitWatched YESNO, nvcUrl TEXT(255), intGenre LONG, nvcFolder TEXT(255), bitOnline YESNO, intOfflineNumber LONG)",
                            "CREATE TABLE tblDirectors " & strPerson, "CREATE TABLE tblActors " & strPerson, "CREATE TABLE tblTitleActor (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, intTitle LONG, intActor LONG)",
                            "CREATE TABLE tblGenres (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))", "INSERT INTO tblGenres (nvcName) VALUES ('Komedie')",
                            "INSERT INTO tblDirectors (nvcName, nvcImage) VALUES ('Early Director', 'director.jpg')",
                            "INSERT INTO tblActors (nvcName, nvcImage) VALUES ('Early Actor', 'gone.jpg')",
                            "INSERT INTO tblDirectors (nvcName, nvcImage) VALUES ('Bare Director', '" & strBare(0) & "')", "INSERT INTO tblActors (nvcName, nvcImage) VALUES ('Bare Actor', '" & strBare(1) & "')", "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (1, 1)",
                            "INSERT INTO tblTitles (nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, intRating, intRuntime, nvcCover, bitWatched, nvcUrl, intGenre, bitOnline, intOfflineNumber) " &
                            "VALUES ('Early Title', 'Early Title', 'Kept.', 'Early Director', 1, 0, 6, -1, '" & NewFile("early cover.jpg") & "', False, 'http://www.filmcatalog.example/', 1, False, 7)"}
            Scalar(strSql, strOld)
        Next
        Try
            Dim shown As New List(Of String)
            ' The file is answered first, then 15 OK presses, one message read and answered Yes,
            ' then 9 more OK presses. This sequence must match the dialogs the upgrade steps show.
            Answering(Sub() Handle(f, "mitDatabaseOpen_Click"), {File(strOld & "belnebex.mdb")}.Concat(Enumerable.Repeat(Press("OK"), 15)).Concat({Read(shown, "Yes")}).Concat(Enumerable.Repeat(Press("OK"), 9)).ToArray())
            Assert.Equal(31, Scalar("SELECT intVersion FROM tblDatabase"))
            ' The one message read is localized string 10456 formatted with 1 and 4.
            Assert.Equal({String.Format(CStr(f.LocalizationString(10456)), 1, 4)}, shown)
            ' The actor's bare-identifier file must now exist with a .jpg extension.
            Assert.True(IO.File.Exists(strOld & "Photos/" & strBare(1) & ".jpg"))
            Pick(f, "cmbMovies", "Early Title")
            ' The stored year 0 must show as an empty year box.
            Assert.Equal("Kept.|Early Director|", Text(f, "txtDescription") & "|" & Text(f, "txtDirector") & "|" & Text(f, "txtProductionYear"))
            Assert.NotNull(Field(f, "picCover").Image)
            Field(f, "txtRating").Text = "8"
            Handle(f, "btnAddTitle_Click")
            ' The upgraded database holds only this title, so a query with no WHERE reads it.
            Assert.Equal(8, Scalar("SELECT intRating FROM tblTitles"))
        Finally
            Registry.LocalMachine.OpenSubKey("Software\BelneBex", True).SetValue("DatabasePath", Installed.Dir)
        End Try
    End Sub

    <Fact> Public Sub DvdChangersAreStored()
        ' The changer dialog is found as a plain Form. In it, Add is pressed, a name typed, the
        ' port item whose value is 3 chosen, and Update pressed.
        Answering(Sub() Handle(f, "mitDVDChangers_Click"), Use(Of Form)(Sub(d)
                                                                           Handle(d, "btnAdd_Click")
                                                                           Field(d, "txtName").Text = "Living Room"
                                                                           Field(d, "cmbComPort").SelectedItem = Items(d, "cmbComPort").First(Function(i) i.Item = 3)
                                                                           Handle(d, "btnUpdate_Click")
                                                                       End Sub))
        Dim key = Registry.CurrentUser.OpenSubKey("Software\BelneBex\DVD Changers\Living Room")
        ' The changer is stored under HKCU in a key named after it, with the dialog's default type
        ' and the port number.
        Assert.Equal("Sony DVP-CX777ES|3", key.GetValue("Type") & "|" & key.GetValue("COM"))
    End Sub

    <Fact> Public Sub ImageMounterIsStored()
        Dim strProgram = NewFile("Tools/mount.exe")
        Answering(Sub() Handle(f, "mitImageMounter_Click"), File(strProgram))
        ' The program path is stored under ImageMounter together with the default mount and
        ' unmount parameter strings.
        Assert.Equal(strProgram & "|-mount 0,""{0}""|-unmount 0", String.Join("|", {"Path", "ParmsMount", "ParmsUnmount"}.Select(Function(s) Common.GetUserConfiguration(s, "ImageMounter", ""))))
    End Sub

    ' The version page of the web site (the web stand-in gives this program's own version) is compared with this program's.
    <Fact> Public Sub CheckForUpdatesReadsTheWebVersion()
        Dim shown As New List(Of String)
        Answering(Sub() Handle(f, "mitUpdates_Click"), Read(shown))
        ' A single message, localized string 10492, is expected.
        Assert.Equal(CStr(f.LocalizationString(10492)), shown.Single())
    End Sub

    ' Support ▸ Forum, then About: its version, and the donate picture, which opens the donation page.
    <Fact> Public Sub ForumAndAboutWithItsDonateLink()
        Handle(f, "mitForum_Click")
        ' Opened waits for up to 50 polls of 100 ms each, five seconds in all, for the log to
        ' reach the given count; Last is the newest address.
        Assert.Equal("http://www.filmcatalog.example/forum.aspx", Opened(1).Last())
        Dim strVersion As String = Nothing
        Answering(Sub() Handle(f, "mitAbout_Click"), Use(Of About)(Sub(d)
                                                                      ' The version label is read, and a marker is added
                                                                      ' when the donate picture is hidden, so the pattern
                                                                      ' below fails in that case.
                                                                      strVersion = Field(d, "lblVersion").Text & If(Field(d, "picDonate").Visible, "", " (no donate link)")
                                                                      Handle(d, "picDonate_Click")
                                                                      Handle(d, "About_Click")
                                                                  End Sub, ""))
        ' The pattern accepts one digit, a dot and one or more digits after the product name.
        Assert.Matches("^BelneBex - Version [0-9]\.[0-9]+$", strVersion)
        ' The second address opened is the donation page.
        Assert.StartsWith("https://www.paypal.com/", Opened(2).Last())
    End Sub

    <Fact> Public Sub ExitClosesTheWindow()
        Handle(f, "mitExit_Click")
        ' Exit must leave the window disposed, not merely hidden.
        Assert.True(f.IsDisposed)
    End Sub
End Class
