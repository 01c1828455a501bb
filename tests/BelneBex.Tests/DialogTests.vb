Imports BelneBex
Imports Microsoft.Win32

' The title-editing dialogs of the main window, each answered as a user would, then the title added.
Public Class DialogTests
    Inherits WindowTest

    ''' <summary>
    ''' Runs a single-value query limited to one title by appending " AND intTitle = " and the id,
    ''' so the query passed in must already end in a WHERE clause. For example, Linked("SELECT x
    ''' FROM t WHERE a = b", 5) runs "SELECT x FROM t WHERE a = b AND intTitle = 5".
    ''' </summary>
    Private Shared Function Linked(ByVal strSql As String, ByVal intTitle As Integer) As String
        Return Scalar(strSql & " AND intTitle = " & intTitle)
    End Function

    <Fact> Public Sub GenresAreChosen()
        ' Handle calls the main form's click handler by name, and the lambda given to Use works
        ' inside the dialog that click opens, passed in as d.
        Answering(Sub() Handle(f, "btnGenres_Click"), Use(Of Form)(Sub(d)
                                                                      Pick(d, "lstAvailable", "Drama")
                                                                      Handle(d, "btnAdd_Click")
                                                                  End Sub))
        ' AddTyped returns the new title's id, which Linked then uses to find that title's rows in
        ' the link table.
        Dim intId = AddTyped(f, "Genre Title")
        Assert.Equal("Drama", Linked("SELECT nvcName FROM tblGenres, tblTitleGenre WHERE tblGenres.intId = intGenre", intId))
    End Sub

    ''' <summary>
    ''' Each item button opens a text prompt that Type answers. Edit and delete act on the item then
    ''' current, so the final count of 0 shows that Kids was renamed rather than copied and that Old
    ''' was deleted.
    ''' </summary>
    <Fact> Public Sub CategoriesAreCreatedRenamedDeletedAndChosen()
        Answering(Sub() Handle(f, "btnCategories_Click"), Use(Of Form)(Sub(d)
                                                                          Answering(Sub() Handle(d, "btnAddItem_Click"), Type("Kids"))
                                                                          Answering(Sub() Handle(d, "btnEditItem_Click"), Type("Family Night"))
                                                                          Answering(Sub() Handle(d, "btnAddItem_Click"), Type("Old"))
                                                                          Handle(d, "btnDeleteItem_Click")
                                                                          Pick(d, "lstAvailable", "Family Night")
                                                                          Handle(d, "btnAdd_Click")
                                                                      End Sub))
        Dim intId = AddTyped(f, "Category Title")
        Assert.Equal("Family Night", Linked("SELECT nvcName FROM tblCategories, tblTitleCategory WHERE tblCategories.intId = intCategory", intId))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM tblCategories WHERE nvcName IN ('Kids', 'Old')"))
    End Sub

    ' A title in a box set whose holder is excluded needs no disc of its own.
    <Fact> Public Sub SeriesWithExcludedHolder()
        ' The holder must already exist as a saved title so that it is listed in lstAvailable when
        ' the series dialog opens.
        Dim intHolder = AddTyped(f, "Box Set Holder")
        Answering(Sub() Handle(f, "btnSeries_Click"), Use(Of Form)(Sub(d)
                                                                      Pick(d, "lstAvailable", "Box Set Holder")
                                                                      Handle(d, "btnAdd_Click")
                                                                      Field(d, "chkExcludeHolder").Checked = True
                                                                  End Sub))
        Dim intId = AddTyped(f, "Box Set Part")
        ' The join row must name the holder's id with the exclude flag set.
        Assert.Equal(intHolder, Linked("SELECT intTitleSerie FROM tblTitleSeries WHERE bitExcludeHolder = True", intId))
        ' "WHERE 1 = 1" gives Linked's appended " AND" a clause to join. Null means the title got
        ' no disc row.
        Assert.Null(Linked("SELECT intId FROM tblDiscs WHERE 1 = 1", intId))
    End Sub

    <Fact> Public Sub DiscsInAFolderOnAShelfAndInAChanger()
        ' A registered changer makes an entry for cmbChangers to offer once location type 4 is
        ' chosen.
        Registry.CurrentUser.CreateSubKey("Software\BelneBex\DVD Changers\Changer A").SetValue("Type", "Sony DVP-CX777ES")
        ' The chosen folder is the VIDEO_TS folder itself, ".../Disc Folder/VIDEO_TS", because
        ' GetDirectoryName strips only the VOB file name.
        Dim strFolder = Path.GetDirectoryName(NewFile("Disc Folder/VIDEO_TS/VTS_01_1.VOB"))
        ' Selects the location-type entry whose Item equals i. First throws if no entry has that
        ' number, so the test fails at once on an unknown type.
        Dim kind = Sub(d As Form, i As Integer) Field(d, "cmbLocationType").SelectedItem = Items(d, "cmbLocationType").First(Function(x) x.Item = i)
        Answering(Sub() Handle(f, "btnDiscs_Click"), Use(Of Form)(Sub(d)
                                                                     Handle(d, "btnAddItem_Click")
                                                                     ' Choosing type 1 opens a folder picker, which
                                                                     ' Folder answers. Types 3 and 4 take their location
                                                                     ' from text and the changer box instead.
                                                                     Answering(Sub() kind(d, 1), Folder(strFolder))
                                                                     Handle(d, "btnAddItem_Click")
                                                                     kind(d, 3)
                                                                     Field(d, "txtLocation").Text = "Shelf 3"
                                                                     ' The third disc is set to a changer, and
                                                                     ' txtLocation then holds its slot rather than a
                                                                     ' place.
                                                                     Handle(d, "btnAddItem_Click")
                                                                     kind(d, 4)
                                                                     Pick(d, "cmbChangers", "changer a") ' Mono's registry keeps key names in lower case
                                                                     Field(d, "txtLocation").Text = "12"
                                                                 End Sub))
        ' Only the first two characters are checked. Substring throws if the label is shorter than
        ' two characters.
        Assert.Equal("3 ", Text(f, "lblLocation").Substring(0, 2))
        Dim intId = AddTyped(f, "Disc Title")
        ' For each of the types 1, 3 and 4 this reads the title's disc location, and for type 4
        ' also its slot. The expected value is "1 <folder>|3 Shelf 3|4 changer a 12", so each disc
        ' was saved with its own type.
        Assert.Equal("1 " & strFolder & "|3 Shelf 3|4 changer a 12", String.Join("|", {1, 3, 4}.Select(Function(i) i & " " & Linked("SELECT nvcLocation FROM tblDiscs WHERE intLocation = " & i, intId) & If(i = 4, " " & Linked("SELECT nvcSlot FROM tblDiscs WHERE intLocation = 4", intId), ""))))
    End Sub

    ' New actors (one with photo and biography) given characters, one then edited; then the title's actors filtered, edited
    ' (a picture picked, then a file that is no picture) and ordered.
    <Fact> Public Sub ActorsAreCreatedAddedEditedAndOrdered()
        Dim strPhoto = NewFile("nina.jpg")
        ' A .jpg file whose content is plain text, used later as the file that is no picture.
        Dim strBroken = Installed.Temp & "files/broken.jpg"
        IO.File.WriteAllText(strBroken, "no picture")
        ' Each new actor is made in the actor dialog with a name and biography. Only Nina Actor
        ' gets a photo. btnAdd then puts the actor in the cast, and the character is typed into
        ' the prompt it opens.
        Dim create = Sub(d As Form, strName As String, strCharacter As String)
                         Answering(Sub() Handle(d, "btnAddItem_Click"), Use(Of Form)(Sub(p)
                                                                                        Field(p, "txtName").Text = strName
                                                                                        Field(p, "txtBiography").Text = "Born on stage."
                                                                                        If strName = "Nina Actor" Then Answering(Sub() Handle(p, "btnSelectPicture_Click"), File(strPhoto))
                                                                                    End Sub))
                         Answering(Sub() Handle(d, "btnAdd_Click"), Type(strCharacter))
                     End Sub
        Answering(Sub() Handle(f, "btnEditActors_Click"), Use(Of Form)(Sub(d)
                                                                          create(d, "Nina Actor", "The Hero")
                                                                          create(d, "Omar Actor", "The Friend")
                                                                          ' editing an actor of the Available list leaves the character in the cast
                                                                          Pick(d, "lstAvailable", "Nina Actor")
                                                                          ' Pressing OK leaves the actor unchanged, so the
                                                                          ' check below shows that the edit kept Nina's
                                                                          ' character.
                                                                          Answering(Sub() Handle(d, "btnEditItem_Click"), Press("btnOK"))
                                                                      End Sub))
        Dim intId = AddTyped(f, "Actor Title")
        Assert.Equal("The Hero", Linked("SELECT nvcCharacter FROM tblTitleActor, tblActors WHERE tblActors.intId = intActor AND nvcName = 'Nina Actor'", intId))
        ' The photo is stored under Photos and named by the actor's nvcImage value plus ".jpg".
        Assert.True(IO.File.Exists(Installed.Dir & "Photos/" & Scalar("SELECT nvcImage FROM tblActors WHERE nvcName = 'Nina Actor'") & ".jpg"))

        ' Selecting the saved title reopens it, so the second round of edits works on the cast
        ' already stored.
        Pick(f, "cmbMovies", "Actor Title")
        Answering(Sub() Handle(f, "btnEditActors_Click"), Use(Of Form)(Sub(d)
                                                                          Field(d, "txtFilter").Text = "nina"
                                                                          ' The lower-case filter "nina" still matches "Nina
                                                                          ' Actor", and the filter leaves only that actor
                                                                          ' listed.
                                                                          Assert.Equal({"Nina Actor"}, Items(d, "lstAvailable").Select(Function(i) i.Name))
                                                                          Pick(d, "lstAvailable", "Nina Actor")
                                                                          Answering(Sub() Handle(d, "btnEditItem_Click"), Use(Of Form)(Sub(p)
                                                                                                                                          ' The stored photo is loaded again when the actor is
                                                                                                                                          ' edited.
                                                                                                                                          Assert.NotNull(Field(p, "picPhoto").Image)
                                                                                                                                          Field(p, "txtBiography").Text = "Now on screen."
                                                                                                                                          ' a picture picked, then a file that is no picture
                                                                                                                                          Answering(Sub() Handle(p, "btnSelectPicture_Click"), File(strPhoto))
                                                                                                                                          Answering(Sub() Handle(p, "btnSelectPicture_Click"), File(strBroken))
                                                                                                                                      End Sub))
                                                                          ' Index 1 is Omar Actor, the second in the cast.
                                                                          ' Moving him up puts him first.
                                                                          Field(d, "lstAdded").SelectedIndex = 1
                                                                          Handle(d, "btnUp_Click")
                                                                      End Sub))
        ' Saves the title again, so the biography edit and the new cast order reach the database.
        Handle(f, "btnAddTitle_Click")
        Assert.Equal("Now on screen.", Scalar("SELECT ntxBiography FROM tblActors WHERE nvcName = 'Nina Actor'"))
        ' Scalar takes the first row, and ordering by the link row's id shows the cast order that
        ' was saved, with Omar Actor first.
        Assert.Equal("Omar Actor", Scalar("SELECT nvcName FROM tblActors, tblTitleActor WHERE tblActors.intId = intActor AND intTitle = " & intId & " ORDER BY tblTitleActor.intId"))
    End Sub

    <Fact> Public Sub LocalTrailerFileOrFolder()
        Dim strFile = NewFile("Trailers/clip.avi")
        ' The click opens a choice of two buttons before the picker. Button 1 leads to a file
        ' picker, which records the trailer as type 1.
        Answering(Sub() Handle(f, "btnLocalTrailer_Click"), Press("btnButton1"), File(strFile))
        Assert.Equal(strFile & "|1", Text(f, "txtLocalTrailer") & "|" & Field(f, "intLocalTrailerType"))
        ' Button 2 leads to a folder picker, and the assertion below shows it stored as type 2.
        Answering(Sub() Handle(f, "btnLocalTrailer_Click"), Press("btnButton2"), Folder(Path.GetDirectoryName(strFile)))
        Dim intId = AddTyped(f, "Trailer Title")
        ' Only the later pick, the folder, is saved, together with its type.
        Assert.Equal(Path.GetDirectoryName(strFile) & "|2", Scalar("SELECT nvcTrailerUrl FROM tblTitles WHERE intId = " & intId) & "|" & Scalar("SELECT intTrailerType FROM tblTitles WHERE intId = " & intId))
    End Sub

    ' From a file with the button or a click on the picture (the search box takes the file's folder name), or
    ' through the Import Cover dialog.
    <Fact> Public Sub CoverFromFilePictureOrImportDialog()
        ' The search box takes the name of the folder that holds the cover file, here "Alien".
        Answering(Sub() Handle(f, "btnSelectCover_Click"), File(NewFile("Alien/cover.jpg")))
        Assert.Equal("Alien", Text(f, "txtSearch"))
        ' Cleared so the next pick starts from an empty search box.
        Field(f, "txtSearch").Text = ""
        Answering(Sub() Handle(f, "picCover_Click"), File(NewFile("Brazil/cover.jpg")))
        Assert.Equal("Brazil", Text(f, "txtSearch"))
        ' The first image is kept so that the import can later be shown to replace it.
        Dim first = Field(f, "picCover").Image
        Answering(Sub() Handle(f, "btnImportCover_Click"), Use(Of ImportCover)(Sub(d)
                                                                                  ' Through the Import Cover dialog, the search box
                                                                                  ' gets the file's own name without its extension,
                                                                                  ' "Casablanca".
                                                                                  Answering(Sub() Handle(d, "btnOpen_Click"), File(NewFile("Casablanca.jpg")))
                                                                              End Sub))
        Assert.Equal("Casablanca", Text(f, "txtSearch"))
        ' A new image object stands in the picture box after the import.
        Assert.NotSame(first, Field(f, "picCover").Image)
        Dim intId = AddTyped(f, "Cover Title")
        ' The cover is stored under Covers and named by the title's nvcCover value plus ".jpg".
        Assert.True(IO.File.Exists(Installed.Dir & "Covers/" & Scalar("SELECT nvcCover FROM tblTitles WHERE intId = " & intId) & ".jpg"))
    End Sub
End Class
