Imports System.Reflection
Imports BelneBex

' File ▸ Import: a DVD Profiler collection, online titles (a folder tree), offline titles from a text file and from
' data-provider ids; each import shows its log in the ImportStatus window afterwards.
Public Class ImportTests
    Inherits WindowTest

    ''' <summary>
    ''' Reads one column of the title whose local title matches exactly. It goes through Scalar, so
    ''' a missing title and a NULL column both come back as Nothing. Both arguments are pasted into
    ''' the SQL text as they are, so strColumn may also be an expression.
    ''' </summary>
    Private Function Title(ByVal strTitle As String, ByVal strColumn As String) As Object
        Return Scalar("SELECT " & strColumn & " FROM tblTitles WHERE nvcLocalTitle = '" & strTitle & "'")
    End Function

    ' Runs an import from a menu item through its FileImport dialog with this file; returns the log it shows.
    Private Function ImportFile(ByVal strMenu As String, ByVal strFile As String) As String
        Dim strLog As String = Nothing
        ' The answers run in the order the dialogs appear. The menu handler opens FileImport,
        ' where the file picker is answered with strFile and btnImport is pressed. The
        ' ImportStatus window that follows has its text copied out before btnClose.
        Answering(Sub() Handle(f, strMenu), Use(Of FileImport)(Sub(d) Answering(Sub() Handle(d, "btnSelectFile_Click"), File(strFile)), "btnImport"),
                  Use(Of ImportStatus)(Sub(d) strLog = Field(d, "txtStatus").Text, "btnClose"))
        ' Checks that the status window shows exactly the text held in the shared
        ' AddMovie.strImportStatus after the import.
        Assert.Equal(AddMovie.strImportStatus, strLog)
        Return strLog
    End Function

    ''' <summary>
    ''' Wraps the given DVD elements in one Collection root. Every call writes to
    ''' profiler/collection.xml, the same folder the first test fills with IMAGES and HEADSHOTS.
    ''' </summary>
    Private Shared Function DvdProfiler(ByVal ParamArray dvds() As String) As String
        Return NewFile("profiler/collection.xml", "<Collection>" & String.Concat(dvds) & "</Collection>")
    End Function

    ''' <summary>
    ''' Builds the smallest DVD element the tests use: owned, with an id, a title and empty Discs.
    ''' strMore is spliced in raw before the closing tag, so it must already be well-formed XML.
    ''' </summary>
    Private Shared Function Dvd(ByVal strId As String, ByVal strTitle As String, Optional ByVal strMore As String = "") As String
        Return "<DVD><CollectionType>Owned</CollectionType><ID>" & strId & "</ID><Title>" & strTitle & "</Title><Discs/>" & strMore & "</DVD>"
    End Function

    <Fact> Public Sub DvdProfilerCollectionWithImagesHeadshotsBoxSetsAndRemovals()
        ' Two GetDirectoryName calls climb from the image file to the folder the import is pointed
        ' at, for example from profiler/IMAGES/P1f.jpg to profiler/IMAGES and then to profiler.
        Dim strFolder = Path.GetDirectoryName(NewFile("profiler/IMAGES/P1f.jpg"))
        strFolder = Path.GetDirectoryName(strFolder)
        ' The headshots are named by first and last name as the credits give them, and the Photos
        ' loop below expects a copied photo for each person.
        NewFile("profiler/HEADSHOTS/Dana Holm.jpg")
        NewFile("profiler/HEADSHOTS/Eli Stone.jpg")
        ' P1 carries every mapped field. Its BoxSetChild P2 makes Harbour Box the series that P1's
        ' tblTitleSeries row points to, as the fourth joined value below checks.
        Dim strP1 = Dvd("P1", "Harbour Lights", "<Overview>Boats at night.</Overview><Credits><Credit><CreditType>Direction</CreditType><FirstName>Dana</FirstName><LastName>Holm</LastName></Credit></Credits>" &
                        "<ProductionYear>2003</ProductionYear><Released>2004-05-14</Released><Review><ReviewFilm>8</ReviewFilm></Review><RunningTime>95</RunningTime><CollectionNumber>40</CollectionNumber>" &
                        "<Rating>PG</Rating><Genres><Genre>Drama</Genre></Genres><Actors><Actor><FirstName>Eli</FirstName><LastName>Stone</LastName><Role>Captain</Role></Actor></Actors>" &
                        "<BoxSet><BoxSetChild>P2</BoxSetChild></BoxSet>")
        ' The same folder is answered on both runs, so the second run sees the same images and
        ' headshots.
        Dim import = Sub(strXml As String) Answering(Sub() Handle(f, "mitDVDProfiler_Click"), File(strXml), Folder(strFolder))
        import(DvdProfiler(strP1, Dvd("P2", "Harbour Box"), Dvd("P3", "Gone Later")))
        ' ReviewFilm 8 ends up in intRating, RunningTime 95 in intRuntime and CollectionNumber 40
        ' in intCollectionNumber. The release date is read back as a Date and formatted as
        ' yyyy-MM-dd, so the expected text does not depend on the culture.
        Assert.Equal("Boats at night.|Dana Holm|2003|8|95|40|2004-05-14", String.Join("|", {"ntxDescription", "nvcDirector", "intProductionYear", "intRating", "intRuntime", "intCollectionNumber"}.Select(Function(c) Title("Harbour Lights", c))) & "|" & CDate(Title("Harbour Lights", "datDVDRelease")).ToString("yyyy-MM-dd"))
        Dim intP1 = Title("Harbour Lights", "intId")
        ' The cover is stored under Covers in the install folder, named by nvcCover plus .jpg.
        Assert.True(IO.File.Exists(Installed.Dir & "Covers/" & Title("Harbour Lights", "nvcCover") & ".jpg"))
        Assert.Equal("PG|Drama|Captain|" & Title("Harbour Box", "intId"), String.Join("|", Scalar("SELECT nvcName FROM tblCertifications WHERE intId = " & Title("Harbour Lights", "intCertification")),
            Scalar("SELECT nvcName FROM tblGenres, tblTitleGenre WHERE tblGenres.intId = intGenre AND intTitle = " & intP1), Scalar("SELECT nvcCharacter FROM tblTitleActor WHERE intTitle = " & intP1),
            Scalar("SELECT intTitleSerie FROM tblTitleSeries WHERE intTitle = " & intP1)))
        For Each strPerson In {"tblDirectors WHERE nvcName = 'Dana Holm'", "tblActors WHERE nvcName = 'Eli Stone'"}
            Assert.True(IO.File.Exists(Installed.Dir & "Photos/" & Scalar("SELECT nvcImage FROM " & strPerson) & ".jpg"), strPerson)
        Next

        ' The second export leaves out P3. Its title must be removed, while P1 must be updated in
        ' place: the count of Harbour Lights rows stays at 1.
        import(DvdProfiler(strP1, Dvd("P2", "Harbour Box")))
        Assert.Null(Title("Gone Later", "intId"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM tblTitles WHERE nvcLocalTitle = 'Harbour Lights'"))
        ' The import refills the title list, so the box-set title appears in it.
        Assert.Contains("Harbour Box", Items(f, "cmbMovies").Select(Function(i) i.ToString()))
    End Sub

    ' Video folders are found in the tree, searched with the selected provider and added with their folder.
    <Fact> Public Sub OnlineTitlesFromAFolderTree()
        ' strRoot keeps its trailing slash. It is trimmed only for the folder answer, while the
        ' expected stored locations are strRoot followed by the relative folder.
        Dim strRoot = Installed.Temp & "files/online/"
        NewFile("online/Die stille Stadt/film.avi")
        NewFile("online/Nothing Here/readme.txt")
        ' Nothing Here holds no video of its own but has a nested folder with a VIDEO_TS VOB, so
        ' the walk must go a level deeper. The parent folder's name is expected in the log.
        NewFile("online/Nothing Here/Der letzte Orbit/VIDEO_TS/VTS_01_1.VOB")
        Field(f, "cmbProvider").SelectedItem = "Amazon DE"
        Dim strLog As String = Nothing
        ' This import has no FileImport dialog: the folder picker is answered and the status
        ' window is read and closed.
        Answering(Sub() Handle(f, "mitOnlineTitles_Click"), Folder(strRoot.TrimEnd("/"c)), Use(Of ImportStatus)(Sub(d) strLog = Field(d, "txtStatus").Text, "btnClose"))
        For Each strFolder In {"Die stille Stadt", "Nothing Here/Der letzte Orbit"}
            ' Online titles carry intLocation 1, and each is matched by the last segment of its
            ' folder. For example, Nothing Here/Der letzte Orbit is looked up as Der letzte Orbit,
            ' while its stored location keeps the full nested path.
            Assert.Equal(strRoot & strFolder, Scalar("SELECT nvcLocation FROM tblDiscs, tblTitles WHERE tblTitles.intId = intTitle AND intLocation = 1 AND nvcLocalTitle = '" & Path.GetFileName(strFolder) & "'"))
        Next
        Assert.Contains("Nothing Here", strLog)
    End Sub

    ' Title⇥number lines: a malformed number takes the next collection number, a blank line is skipped, a title the
    ' provider does not know is logged.
    <Fact> Public Sub OfflineTitlesFromATextFile()
        Field(f, "cmbProvider").SelectedItem = "Amazon DE"
        ' There are four lines: a valid number 12, a word in place of a number, an empty line, and
        ' a title with no tab that the provider is expected not to know.
        Dim strLog = ImportFile("mitTextFile_Click", NewFile("titles.txt", "Der Mond über Lyon" & vbTab & "12" & vbLf & "Sturm im Wasserglas" & vbTab & "zwölf" & vbLf & vbLf & "Gibt es nicht" & vbLf))
        Assert.Equal(12, Title("Der Mond über Lyon", "intCollectionNumber"))
        ' The title whose number could not be read gets the highest collection number in the table
        ' once the import is done.
        Assert.Equal(Scalar("SELECT MAX(intCollectionNumber) FROM tblTitles"), Title("Sturm im Wasserglas", "intCollectionNumber"))
        ' Text-file titles are stored with intLocation 3, where the folder import stores 1.
        Assert.Equal(3, Scalar("SELECT intLocation FROM tblDiscs WHERE intTitle = " & Title("Sturm im Wasserglas", "intId")))
        ' The log holds localized string 10280 followed directly by the quoted title.
        Assert.Contains(f.LocalizationString(10280) & """Gibt es nicht""", strLog)
    End Sub

    <Fact> Public Sub OfflineTitlesFromDataProviderIds()
        Field(f, "cmbProvider").SelectedItem = "OFDb.de"
        ' The first id has a collection number after a tab; the second has none and is still
        ' imported.
        Dim strLog = ImportFile("mitTextDataProviderId_Click", NewFile("ids.txt", "7003" & vbTab & "21" & vbLf & "7002" & vbLf))
        ' Titles are found by provider name and provider id rather than by title, since the file
        ' holds only ids.
        Dim id = Function(strId As String, strColumn As String) Scalar("SELECT " & strColumn & " FROM tblTitles WHERE nvcDataProvider = 'OFDb.de' AND nvcDataProviderId = '" & strId & "'")
        Assert.Equal("Sturm im Wasserglas|21", id("7003", "nvcLocalTitle") & "|" & id("7003", "intCollectionNumber"))
        Assert.Equal("Die stille Stadt", id("7002", "nvcLocalTitle"))
        ' The id given without a number appears in quotes in the log.
        Assert.Contains("""7002""", strLog)
    End Sub

    ' A text file gone before the import ends in FileNotFoundException; a DVD Profiler export that is no XML ends in
    ' XmlException; one beside no IMAGES folder is refused with a message. Nothing is imported.
    <Fact> Public Sub ImportErrorPaths()
        ' This count, taken before the three failing imports, must still hold at the end.
        Dim n = Scalar("SELECT COUNT(*) FROM tblTitles")
        Dim strFile = NewFile("gone.txt", "Der Mond über Lyon")
        ' The file is selected and then deleted inside the dialog before btnImport, so the import
        ' reads a path that no longer exists.
        Dim ex = Record.Exception(Sub() Answering(Sub() Handle(f, "mitTextFile_Click"), Use(Of FileImport)(Sub(d)
                                                                                                               Answering(Sub() Handle(d, "btnSelectFile_Click"), File(strFile))
                                                                                                               IO.File.Delete(strFile)
                                                                                                           End Sub, "btnImport")))
        ' The recorded exception wraps the real one, so InnerException is the one checked.
        Assert.IsType(Of FileNotFoundException)(ex.InnerException)

        ' An IMAGES folder exists beside this export, so the folder check passes and the unclosed
        ' XML reaches the parser.
        Dim strFolder = Path.GetDirectoryName(Path.GetDirectoryName(NewFile("bad/IMAGES/x.jpg")))
        ex = Record.Exception(Sub() Answering(Sub() Handle(f, "mitDVDProfiler_Click"), File(NewFile("bad/collection.xml", "<Collection><DVD>")), Folder(strFolder)))
        Assert.IsType(Of Xml.XmlException)(ex.InnerException)

        Dim shown As New List(Of String)
        ' The chosen folder is the root of the test files, not the export's own folder. Read
        ' collects each message shown.
        Answering(Sub() Handle(f, "mitDVDProfiler_Click"), File(DvdProfiler(Dvd("P9", "No Images"))), Folder(Installed.Temp & "files"), Read(shown))
        ' Exactly one message is shown, localized string 10489, and the count check below shows
        ' nothing was added.
        Assert.Equal(CStr(f.LocalizationString(10489)), shown.Single())
        Assert.Equal(n, Scalar("SELECT COUNT(*) FROM tblTitles"))
    End Sub
End Class
