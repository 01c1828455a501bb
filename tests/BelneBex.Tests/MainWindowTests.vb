Imports BelneBex

' The main window "Manage Collection": each job through the window's own handlers, on a database of its own.
Public Class MainWindowTests
    Implements IDisposable

    Public Sub New()
        Installed.Setup()
        Installed.Errors.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            f.Close()
        Next
        Assert.Empty(Installed.Errors)
    End Sub

    Private Shared Function Text(ByVal f As Form, ByVal strName As String) As String
        Return Field(f, strName).Text
    End Function

    ' Adds a title typed by hand, kept "offline" (no disc folder); returns its id.
    Private Shared Function AddTyped(ByVal f As AddMovie, ByVal strTitle As String) As Integer
        Field(f, "txtLocalTitle").Text = strTitle
        Field(f, "txtOriginalTitle").Text = strTitle & " (original)"
        Field(f, "txtProductionYear").Text = "1999"
        Field(f, "txtRating").Text = "7"
        Field(f, "txtRuntime").Text = "101"
        Field(f, "cmbMPAARating").SelectedItem = "PG-13"
        Field(f, "txtDescription").Text = "Typed by hand."
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Press("btnButton2"))
        Return Scalar("SELECT intId FROM tblTitles WHERE nvcLocalTitle = '" & strTitle & "'")
    End Function

    Private Shared Sub Pick(ByVal f As AddMovie, ByVal strTitle As String)
        Dim cmb As ComboBox = Field(f, "cmbMovies")
        cmb.SelectedItem = cmb.Items.Cast(Of ListItem).First(Function(i) i.Text = strTitle)
    End Sub

    <Fact> Public Sub SubMainOpensTheMainWindowAndItsLoadRuns()
        Dim shown As AddMovie = Nothing
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               shown = Application.OpenForms.OfType(Of AddMovie).FirstOrDefault(Function(x) x.Visible)
                               If shown IsNot Nothing Then t.Stop() : shown.Close()
                           End Sub
        t.Start()
        AddMovie.Main()
        Assert.Equal("Manage Collection", shown.Text)
        Assert.Equal(3, Field(shown, "cmbProvider").Items.Count)
        Assert.StartsWith("Titles", Field(shown, "sbpTotalMovies").Text)
    End Sub

    <Fact> Public Sub AddTitleTypedByHand()
        Dim f = Open()
        Dim strNumber = Text(f, "txtCollectionNumber")
        Dim intId = AddTyped(f, "Typed Title")
        Assert.Equal("Typed Title (original)|1999|7|101|PG-13|" & strNumber, String.Join("|", Scalar("SELECT nvcOriginalTitle FROM tblTitles WHERE intId = " & intId), Scalar("SELECT intProductionYear FROM tblTitles WHERE intId = " & intId),
            Scalar("SELECT intRating FROM tblTitles WHERE intId = " & intId), Scalar("SELECT intRuntime FROM tblTitles WHERE intId = " & intId),
            Scalar("SELECT nvcName FROM tblCertifications, tblTitles WHERE tblCertifications.intId = intCertification AND tblTitles.intId = " & intId), Scalar("SELECT intCollectionNumber FROM tblTitles WHERE intId = " & intId)))
        Assert.Equal(3, Scalar("SELECT intLocation FROM tblDiscs WHERE intTitle = " & intId))
        Assert.Contains("Typed Title", CType(Field(f, "cmbMovies"), ComboBox).Items.Cast(Of ListItem).Select(Function(i) i.Text))
        Assert.Equal("", Text(f, "txtLocalTitle"))
    End Sub

    <Fact> Public Sub AnEmptyTitleIsRefused()
        Dim f = Open()
        Dim n = Scalar("SELECT COUNT(*) FROM tblTitles")
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Press("OK"))
        Assert.Equal(n, Scalar("SELECT COUNT(*) FROM tblTitles"))
    End Sub

    <Fact> Public Sub PickedTitleIsSavedCancelledAndDeleted()
        Dim f = Open()
        Dim intId = AddTyped(f, "Edited Title")
        Pick(f, "Edited Title")
        Assert.Equal("Typed by hand.", Text(f, "txtDescription"))
        Field(f, "txtRating").Text = "9"
        Field(f, "txtDirector").Text = "Ann Director"
        Handle(f, "btnAddTitle_Click")
        Assert.Equal(9, Scalar("SELECT intRating FROM tblTitles WHERE intId = " & intId))
        Assert.Equal("Ann Director", Scalar("SELECT nvcName FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & intId))

        Pick(f, "Edited Title")
        Field(f, "txtLocalTitle").Text = "Not saved"
        Handle(f, "btnCancelEdit_Click")
        Assert.Equal("", Text(f, "txtLocalTitle"))
        Assert.Equal(-1, Field(f, "intTitleEditing"))
        Assert.Equal("Edited Title", Scalar("SELECT nvcLocalTitle FROM tblTitles WHERE intId = " & intId))

        Pick(f, "Edited Title")
        Answering(Sub() Handle(f, "btnDeleteTitle_Click"), Press("Yes"))
        Assert.Null(Scalar("SELECT intId FROM tblTitles WHERE intId = " & intId))
        Assert.DoesNotContain("Edited Title", CType(Field(f, "cmbMovies"), ComboBox).Items.Cast(Of ListItem).Select(Function(i) i.Text))
    End Sub

    ' Each provider: search with the search box, pick the result, add the loaded title.
    <Theory>
    <InlineData("Amazon DE", "stille Stadt", "Die stille Stadt", "B000SI0002")>
    <InlineData("Allociné.fr", "lune lyon", "La Lune sur Lyon", "5001")>
    <InlineData("OFDb.de", "Orbit", "Der letzte Orbit", "7004")>
    Public Sub ProviderTitleIsSearchedLoadedAndAdded(ByVal strProvider As String, ByVal strSearch As String, ByVal strTitle As String, ByVal strId As String)
        Dim f = Open()
        Field(f, "cmbProvider").SelectedItem = strProvider
        Field(f, "txtSearch").Text = strSearch
        Handle(f, "txtSearch_KeyPressed", f, New KeyPressEventArgs(ChrW(Keys.Return)))
        Dim lst As ListBox = Field(f, "lstResults")
        Assert.True(lst.Items.Count > 0)
        lst.SelectedItem = lst.Items.Cast(Of ListItem).First(Function(i) i.Item = strId)
        Assert.Equal(strTitle, Text(f, "txtLocalTitle"))
        Assert.NotNull(Field(f, "picCover").Image)
        Assert.NotEqual("", Text(f, "txtDirector"))
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Press("btnButton2"))
        Dim intId = Scalar("SELECT intId FROM tblTitles WHERE nvcDataProviderId = '" & strId & "'")
        Assert.Equal(strProvider, Scalar("SELECT nvcDataProvider FROM tblTitles WHERE intId = " & intId))
        Dim strCover As String = Scalar("SELECT nvcCover FROM tblTitles WHERE intId = " & intId)
        Assert.True(IO.File.Exists(Installed.Dir & "Covers/" & strCover & ".jpg") And IO.File.Exists(Installed.Dir & "Covers/tmb" & strCover & ".jpg"))
        Assert.True(Scalar("SELECT COUNT(*) FROM tblTitleActor WHERE intTitle = " & intId) > 0)
        Assert.Equal(strProvider, Scalar("SELECT nvcDataProvider FROM tblDirectors, tblTitles WHERE tblDirectors.intId = intDirector AND tblTitles.intId = " & intId))
        Assert.Empty(Directory.GetFiles(Installed.Dir & "Temp"))
    End Sub
End Class
