Imports BelneBex

''' <summary>
''' This class does not inherit WindowTest, so it prepares the install itself and gets its window
''' through Main.
''' </summary>
Public Class StartTests
    ' The program's own start: Sub Main runs the main window, whose Load fills it from the install and the database.
    <Fact> Public Sub SubMainOpensTheMainWindowAndItsLoadRuns()
        ' Setup returns at once after its first run in the process, so calling it again here is
        ' harmless. Errors is cleared so only exceptions from this start count.
        Installed.Setup()
        Installed.Errors.Clear()
        Dim shown As AddMovie = Nothing
        ' The timer ticks on the message loop that Main runs. Once a visible AddMovie exists, the
        ' timer stops itself and closes it so that Main can return; the closed window's fields are
        ' still read afterwards.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               shown = Application.OpenForms.OfType(Of AddMovie).FirstOrDefault(Function(x) x.Visible)
                               If shown IsNot Nothing Then t.Stop() : shown.Close()
                           End Sub
        t.Start()
        AddMovie.Main()
        t.Dispose()
        Assert.Equal("Manage Collection", shown.Text)
        ' The provider names are sorted before comparing, so the order in which they are loaded
        ' does not matter.
        Assert.Equal({"Allociné.fr", "Amazon DE", "OFDb.de"}, Items(shown, "cmbProvider").Cast(Of String).OrderBy(Function(s) s))
        Assert.StartsWith("Titles: ", Field(shown, "sbpTotalMovies").Text)
        ' Errors collects every exception that reached Application.ThreadException through Setup's
        ' handler, so an empty list means Load threw none.
        Assert.Empty(Installed.Errors)
    End Sub
End Class

' The main window's own jobs: titles typed by hand, edited and deleted; titles from the data providers.
Public Class MainWindowTests
    Inherits WindowTest

    ''' <summary>
    ''' Queries each column separately with Scalar and joins the answers with a bar, so a NULL
    ''' column gives empty text. For example, Row(5, "intRating", "nvcCover") gives "9|" followed by
    ''' the cover name.
    ''' </summary>
    Private Shared Function Row(ByVal intId As Integer, ParamArray columns() As String) As String
        Return String.Join("|", columns.Select(Function(c) Scalar("SELECT " & c & " FROM tblTitles WHERE intId = " & intId)))
    End Function

    <Fact> Public Sub AddTitleTypedByHand()
        ' The number shown before the add is the one the title must be stored with; afterwards the
        ' box must show it plus one.
        Dim strNumber = Text(f, "txtCollectionNumber")
        Dim strFolder = Path.GetDirectoryName(NewFile("Typed Title/film.avi"))
        ' The expected original title, year, rating, runtime, description and certification are
        ' the values AddTyped enters.
        Dim intId = AddTyped(f, "Typed Title", strFolder)
        Assert.Equal("Typed Title (original)|1999|7|101|Typed by hand.|" & strNumber, Row(intId, "nvcOriginalTitle", "intProductionYear", "intRating", "intRuntime", "ntxDescription", "intCollectionNumber"))
        Assert.Equal("PG-13", Scalar("SELECT nvcName FROM tblCertifications, tblTitles WHERE tblCertifications.intId = intCertification AND tblTitles.intId = " & intId))
        ' A typed title with a folder is stored with intLocation 1 and that folder path.
        Assert.Equal("1 " & strFolder, Scalar("SELECT intLocation FROM tblDiscs WHERE intTitle = " & intId) & " " & Scalar("SELECT nvcLocation FROM tblDiscs WHERE intTitle = " & intId))
        Assert.Contains("Typed Title", Items(f, "cmbMovies").Select(Function(i) i.ToString()))
        Assert.Equal("", Text(f, "txtLocalTitle"))
        ' For example, 41 before the add becomes 42 after it.
        Assert.Equal(CStr(CInt(strNumber) + 1), Text(f, "txtCollectionNumber"))
    End Sub

    ' Two titles typed with a director each: each title is linked to the director of the name typed.
    <Fact> Public Sub TypedDirectorIsStoredByName()
        ' ToList runs each add exactly once and in order. Left lazy, the Select would add the
        ' titles again each time ids is enumerated.
        Dim ids = {"Anna Brook", "Tom Reyes"}.Select(Function(s)
                                                        Field(f, "txtDirector").Text = s
                                                        Return AddTyped(f, "Directed by " & s)
                                                    End Function).ToList()
        Assert.Equal("Anna Brook|Tom Reyes", String.Join("|", ids.Select(Function(i) Scalar("SELECT tblDirectors.nvcName FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & i))))
    End Sub

    <Fact> Public Sub AnEmptyTitleIsRefused()
        Dim n = Scalar("SELECT COUNT(*) FROM tblTitles")
        Dim shown As New List(Of String)
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Read(shown))
        ' A single message, localized string 10067, is shown, and the count check shows no row was
        ' written.
        Assert.Equal(CStr(f.LocalizationString(10067)), shown.Single())
        Assert.Equal(n, Scalar("SELECT COUNT(*) FROM tblTitles"))
    End Sub

    <Fact> Public Sub PickedTitleIsSavedCancelledAndDeletedWithItsCovers()
        ' The cover is chosen before AddTyped, so the new title takes it.
        Answering(Sub() Handle(f, "btnSelectCover_Click"), File(NewFile("Covers Film/front.jpg")))
        Dim intId = AddTyped(f, "Edited Title")
        Dim strCover As String = Scalar("SELECT nvcCover FROM tblTitles WHERE intId = " & intId)
        Pick(f, "cmbMovies", "Edited Title")
        Assert.Equal("Typed by hand.", Text(f, "txtDescription"))
        Assert.NotNull(Field(f, "picCover").Image)
        Field(f, "txtRating").Text = "9"
        Field(f, "txtDirector").Text = "Ann Director"
        ' Saving a picked title updates the same row: the rating and director change, and the
        ' cover name stays as it was.
        Handle(f, "btnAddTitle_Click")
        Assert.Equal("9|" & strCover, Row(intId, "intRating", "nvcCover"))
        Assert.Equal("Ann Director", Scalar("SELECT nvcName FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & intId))

        Pick(f, "cmbMovies", "Edited Title")
        Field(f, "txtLocalTitle").Text = "Not saved"
        Handle(f, "btnCancelEdit_Click")
        ' Cancel empties the title box and sets intTitleEditing back to -1, and the row keeps its
        ' old title.
        Assert.Equal("|-1", Text(f, "txtLocalTitle") & "|" & Field(f, "intTitleEditing"))
        Assert.Equal("Edited Title", Row(intId, "nvcLocalTitle"))

        Pick(f, "cmbMovies", "Edited Title")
        Answering(Sub() Handle(f, "btnDeleteTitle_Click"), Press("Yes"))
        Assert.Null(Scalar("SELECT intId FROM tblTitles WHERE intId = " & intId))
        Assert.DoesNotContain("Edited Title", Items(f, "cmbMovies").Select(Function(i) i.ToString()))
        ' No file in Covers may contain the cover name, which covers both the image and its
        ' tmb-prefixed thumbnail.
        Assert.Empty(Directory.GetFiles(Installed.Dir & "Covers", "*" & strCover & "*"))
    End Sub

    ' Each provider: search with the search box (Enter), pick the result, add the loaded title.
    <Theory>
    <InlineData("Amazon DE", "stille Stadt", "Die stille Stadt", "B000SI0002")>
    <InlineData("Allociné.fr", "lune lyon", "La Lune sur Lyon", "5001")>
    <InlineData("OFDb.de", "Orbit", "Der letzte Orbit", "7004")>
    Public Sub ProviderTitleIsSearchedLoadedAndAdded(ByVal strProvider As String, ByVal strSearch As String, ByVal strTitle As String, ByVal strId As String)
        Field(f, "cmbProvider").SelectedItem = strProvider
        Field(f, "txtSearch").Text = strSearch
        ' Enter is sent as a KeyPress carrying the character of Keys.Return, which is 13.
        Handle(f, "txtSearch_KeyPressed", f, New KeyPressEventArgs(ChrW(Keys.Return)))
        ' The result is chosen by the id in its Item and picked by its display text.
        Pick(f, "lstResults", Items(f, "lstResults").First(Function(i) i.Item = strId).ToString())
        Assert.Equal(strTitle, Text(f, "txtLocalTitle"))
        Assert.NotNull(Field(f, "picCover").Image)
        Assert.NotEqual("", Text(f, "txtDirector"))
        ' persons new to the collection, so that the provider's data on them is fetched
        Scalar("DELETE FROM tblDirectors WHERE nvcName = '" & Text(f, "txtDirector") & "'")
        ' The actor names are joined into one IN list, for example ('A', 'B').
        Scalar("DELETE FROM tblActors WHERE nvcName IN ('" & String.Join("', '", Items(f, "lstActors").Select(Function(a) a.Name)) & "')")
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Press("btnButton2"))
        ' ORDER BY intId DESC takes the newest row should the same provider id exist more than
        ' once.
        Dim intId = Scalar("SELECT intId FROM tblTitles WHERE nvcDataProviderId = '" & strId & "' ORDER BY intId DESC")
        Dim strCover As String = Scalar("SELECT nvcCover FROM tblTitles WHERE intId = " & intId)
        Assert.Equal(strProvider & "|" & strTitle, Row(intId, "nvcDataProvider", "nvcLocalTitle"))
        Assert.True(IO.File.Exists(Installed.Dir & "Covers/" & strCover & ".jpg") And IO.File.Exists(Installed.Dir & "Covers/tmb" & strCover & ".jpg"))
        Assert.True(Scalar("SELECT COUNT(*) FROM tblTitleActor WHERE intTitle = " & intId) > 0)
        Assert.Equal(Row(intId, "nvcDirector"), Scalar("SELECT tblDirectors.nvcName FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & intId))
        Assert.NotEqual("", Row(intId, "datDVDRelease"))
        ' the photos the provider gave (Allocine's director and actors) are kept under Photos
        Dim strPhoto As String = Scalar("SELECT tblDirectors.nvcImage FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & intId) & Scalar("SELECT MAX(nvcImage) FROM tblActors, tblTitleActor WHERE tblActors.intId = intActor AND intTitle = " & intId)
        ' Photos must be stored for the provider compared here and for no other.
        Assert.Equal(strProvider = "Allociné.fr", strPhoto <> "")
        ' Each stored photo name is counted as 36 characters: a 72-character join means two names,
        ' and that many Photos files must contain one of them.
        Assert.Equal(strPhoto.Length \ 36, Directory.GetFiles(Installed.Dir & "Photos").Count(Function(p) strPhoto.Contains(Path.GetFileNameWithoutExtension(p))))
        ' Files fetched during the add must not remain in the install's Temp folder.
        Assert.Empty(Directory.GetFiles(Installed.Dir & "Temp"))
    End Sub
End Class
