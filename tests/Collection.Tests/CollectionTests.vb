Imports System.Net
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' One test per job group of Collection, the scripting back end of the Media Center page, through its public
''' operations: on a database made from the shipped schema through the Jet stand-in and filled below, with the install
''' folder the build lays out and the web stand-in on 127.0.0.1:8089 (reached through the proxy setting, as the start
''' script does). Titles: Alpha (PG, Drama, a disc in a folder, holds the box set with Gamma), Beta (R, Crime, a disc on
''' the shelf), Gamma (Unrated, only in Alpha's box set); Alpha and Gamma are in the category Favourites.
''' </summary>
Public Class CollectionTests
    Implements IDisposable
    ''' <summary>
    ''' The assembly's CodeBase is a URI, hence LocalPath; five folders up from it is the root that
    ''' holds out/, stubs/ and the schema under 006_BelneBex.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(CollectionTests).Assembly.CodeBase).LocalPath), "../../../../.."))
    Private Shared ReadOnly Served As New Lazy(Of Boolean)(AddressOf Serve)
    ''' <summary>
    ''' A new folder per test instance, named by a hyphen-free GUID, so no two tests share a
    ''' database, covers or photos; Dispose deletes it.
    ''' </summary>
    Private ReadOnly strData As String = "/tmp/collection-tests/" & Guid.NewGuid().ToString("N") & "/"
    Private ReadOnly objCollection As BelneBex.Collection

    ''' <summary>
    ''' One statement per line, run after the schema in insert order, so ids follow that order:
    ''' Alpha 1, Beta 2, Gamma 3; Lucie Arnaud 1, Thomas Berger 2. The tests read genre 11 as Drama
    ''' and 9 as Crime, and intCertification 2 as PG and 5 as R. The "?" of the last disc row takes
    ''' Alpha's disc folder.
    ''' </summary>
    Private Const Seed As String =
        "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography) VALUES ('Claire Moreau', '', 0, 0, 'Born in Lyon.')
        INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography) VALUES ('Lucie Arnaud', '', 0, 0, 'Stage actress.')
        INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography) VALUES ('Thomas Berger', '', 0, 0, '')
        INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, intRating, intRuntime, nvcCover, intCoverWidth, intCoverHeight, nvcTagLine, bitWatched, intCertification) VALUES (1, 'Alpha', 'The Alpha Bet', 'First.', 'Claire Moreau', 1, 2001, 7, 98, '', 0, 0, 'One', False, 2)
        INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, intRating, intRuntime, nvcCover, intCoverWidth, intCoverHeight, nvcTagLine, bitWatched, intCertification) VALUES (2, 'Beta', 'Silent Beta', 'Second.', '', 0, 1999, 8, 112, '', 0, 0, '', False, 5)
        INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, intRating, intRuntime, nvcCover, intCoverWidth, intCoverHeight, nvcTagLine, bitWatched, intCertification) VALUES (3, 'Gamma', 'Gamma', 'Third.', '', 0, 2004, 6, 91, '', 0, 0, '', False, 4)
        INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (1, 1, 'Helene')
        INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (1, 2, 'Paul')
        INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (2, 2, 'Lenz')
        INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (1, 11)
        INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (2, 9)
        INSERT INTO tblCategories (nvcName) VALUES ('Favourites')
        INSERT INTO tblTitleCategory (intTitle, intCategory) VALUES (1, 1)
        INSERT INTO tblTitleCategory (intTitle, intCategory) VALUES (3, 1)
        INSERT INTO tblTitleSeries (intTitle, intTitleSerie, bitExcludeHolder) VALUES (1, 3, False)
        INSERT INTO tblDiscs (intTitle, nvcLabel, intLocation, nvcLocation, nvcSlot) VALUES (2, 'Shelf', 3, '', '')
        INSERT INTO tblDiscs (intTitle, nvcLabel, intLocation, nvcLocation, nvcSlot) VALUES (1, 'Disc 1', 1, ?, '')"

    ''' <summary>
    ''' Order matters: registry first, then folders, database and seed, and the Collection last, so
    ''' it finds settings and data in place.
    ''' </summary>
    Public Sub New()
        Assert.True(Served.Value)
        ' Passing False skips the missing-key error on a first run, while dropping any setting an
        ' earlier test changed.
        Registry.LocalMachine.DeleteSubKeyTree("Software\BelneBex", False)
        Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\Extensibility")
        With Registry.LocalMachine.CreateSubKey("Software\BelneBex")
            .SetValue("InstallPath", Root & "/out/BelneBex/")
            .SetValue("DatabasePath", strData)
            .SetValue("WebService", "http://webservices.media.example/")
        End With
        ' movies/alpha is the folder Alpha's disc points at; EditWatchedFiltersAndTitles checks
        ' that removing Alpha deletes it.
        For Each strFolder In {"Covers", "Photos", "movies/alpha"}
            Directory.CreateDirectory(strData & strFolder)
        Next
        ' A zero-byte file for the connection to open; the schema lines below create every table.
        File.WriteAllBytes(strData & "belnebex.mdb", {})
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strData & "belnebex.mdb;")
        objConnection.Open()
        ' Each non-blank line not starting with "--" is run as one statement, trimmed and without
        ' a trailing semicolon; the seed is split on vbLf, so its lines keep their indentation
        ' until trimmed.
        For Each strLine In File.ReadAllLines(Root & "/006_BelneBex/src/Database/belnebex.sql").Concat(Seed.Split(CChar(vbLf)))
            If strLine.Trim() = "" OrElse strLine.StartsWith("--") Then Continue For
            Dim objCommand = objConnection.CreateCommand()
            objCommand.CommandText = strLine.Trim().TrimEnd(";"c)
            ' A line holding "?" gets the absolute path of Alpha's disc folder as its one
            ' parameter.
            If strLine.Contains("?") Then objCommand.Parameters.AddWithValue("@nvcLocation", strData & "movies/alpha")
            objCommand.ExecuteNonQuery()
        Next
        objConnection.Close()
        objCollection = New BelneBex.Collection
    End Sub

    ''' <summary>
    ''' Removes the whole per-test folder recursively, database included.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strData, True)
    End Sub

    <Fact>
    Public Sub BrowseViewsAndFilters()
        ' the box set's member Gamma is left out of the title view
        Assert.Equal("2:Beta|1:Alpha", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.intProductionYear", "ASC", "", "", 4, 1, False, False, False)))
        Assert.Contains("<span class=""listButtonText"">Alpha</span>", objCollection.GetFocusTableHTML())
        ' Actor 1, Lucie Arnaud, plays only in Alpha.
        Assert.Equal("1:Alpha", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Actor", "1", 4, 1, False, False, False)))
        ' Serie 1 is Alpha's box set, so it lists the holder and its member Gamma.
        Assert.Equal("1:Alpha|3:Gamma", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Serie", "1", 4, 1, False, False, False)))
        Assert.Equal("2:Beta", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Year", "1999", 4, 1, False, False, False)))
        Assert.Equal("1:Alpha", Items(objCollection.GetFocusTable("Titles", "Thumbnails", "tblTitles.nvcLocalTitle", "ASC", "", "", 4, 1, True, False, False)))
        Assert.Equal("1:Claire Moreau", Items(objCollection.GetFocusTable("Directors", "Thumbnails", "nvcName", "ASC", "", "", 4, 1)))
        Assert.Equal("9:Crime|11:Drama", Items(objCollection.GetFocusTable("Genres", "List", "tblGenres.nvcName", "ASC", "", "", 4, 1, False, False, False)))
        ' one entry per year, named by the year
        Assert.Equal("2004:2004|2001:2001|1999:1999", Items(objCollection.GetFocusTable("Years", "List", "intID", "DESC", "", "", 4, 1, False, False, False)))
        ' a saved filter: dramas, any category
        objCollection.CreateFilter("Drama", 2, 2, 0, 1900, 2100, 0, 500, 0, 10, 0, 10, "11", "0")
        ' CreateFilter's genre argument "11" is Drama; in a fresh database the filter gets id 1,
        ' which the Filter view takes as its value.
        Assert.Equal("1:Alpha", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Filter", "1", 4, 1, False, False, False)))
    End Sub

    <Fact>
    Public Sub ListArrayRendersListViewsAndPages()
        Assert.Equal("Alpha", Names(objCollection.GetListArray("Titles", "condensed", "Name", "ASC", "", "", 0, 1, 1)))
        ' GetFocusTableHTML gives the HTML of the list just built, so each check follows the
        ' GetListArray call it belongs to.
        Assert.Contains("onclick=""DoNavigation(1)"">Alpha</span>", objCollection.GetFocusTableHTML())
        Assert.Equal("Beta", Names(objCollection.GetListArray("Titles", "condensed", "Name", "ASC", "", "", 0, 2, 1, 1, 2)))
        Assert.Contains("id=""item2""", objCollection.GetFocusTableHTML())
        ' the members of Alpha's box set
        Assert.Equal("Gamma", Names(objCollection.GetListArray("Titles", "detailed", "Name", "ASC", "Serie", "1", 0, 0, 4)))
        Assert.Contains("Gamma (2004)", objCollection.GetFocusTableHTML())
        ' A Literal renders as its own text, markup untouched.
        Assert.Equal("<b>x</b>", objCollection.GetHtmlForControl(New Web.UI.WebControls.Literal With {.Text = "<b>x</b>"}))
    End Sub

    <Fact>
    Public Sub SearchCollectionAndTrailers()
        ' a title starting with the text comes before one that only contains it
        Assert.Equal(2, objCollection.GetSearchCollectionItems("Titles", "Be"))
        Assert.Equal("2:Beta|1:Alpha", Items(objCollection.GetFocusSearchTable("Titles", "Be")))
        Assert.Equal("2:Thomas Berger", Items(objCollection.GetFocusSearchTable("Actors", "Berg")))
        Assert.Equal("1:Claire Moreau", Items(objCollection.GetFocusSearchTable("Directors", "Moreau")))
        Assert.Contains("'The Last Orbit'", objCollection.GetFocusSearchTable("Trailers", "Orbit"))
        Assert.Contains("Director: Jonas Keller", objCollection.GetFocusSearchTableHTML())
        ' Three entries, joined by "|".
        Assert.Equal(3, objCollection.GetFocusSearchTable("PopularTrailers", "").Split("|"c).Length)
        ' The provider and its id go in one "name|id" string; the parentheses come back escaped as
        ' EscapeJavaScript does them, "(" to "\(".
        Assert.Contains("'The Last Orbit \(700 kbps\)'", objCollection.GetFocusSearchTable("TrailerStreams", "OFDb.de|7004"))
    End Sub

    <Fact>
    Public Sub DetailsOfTitlesPersonsAndDiscs()
        objCollection.LoadTitle("1")
        ' Alpha has no cover, so the default icon is given; Drama comes from genre 11 and PG from
        ' intCertification 2.
        Assert.Equal({"Alpha", "The Alpha Bet", "Claire Moreau", "Drama", "PG", "Images/Movie.Icon.Default.png"}, {objCollection.ItemTitle(), objCollection.ItemOriginalTitle(), objCollection.ItemDirector(), objCollection.ItemGenre(), objCollection.ItemMPAARating(), objCollection.ItemCover()})
        Assert.Equal({2001, 7, 98, 1}, {objCollection.ItemYear(), objCollection.ItemRating(), objCollection.ItemRuntime(), objCollection.ItemCollectionNumber()})
        ' Alpha's disc points at movies/alpha, which the constructor made.
        Assert.True(objCollection.ItemOnline())
        objCollection.LoadTitle("T-1001", "Trailer")
        Assert.Equal("The Moon over Lyon", objCollection.ItemTitle())
        Assert.Equal("new Array(300,'http://trailers.example/moon_300.wmv',true,false)", objCollection.ItemTrailer())
        objCollection.LoadActor(1)
        Assert.Equal({"Lucie Arnaud", "Images/Actor.Icon.Default.png", "Stage actress."}, {objCollection.ActorName(), objCollection.ActorPhoto(), objCollection.ActorBiography()})
        objCollection.LoadDirector(1)
        Assert.Equal("Born in Lyon.", objCollection.DirectorBiography())
        ' Beta's one disc is disc 1, inserted before Alpha's: label Shelf, location 3, empty
        ' folder and slot.
        Assert.Equal("new Array(1,'Shelf',3,'','')", objCollection.TitleDiscs("2"))
    End Sub

    <Fact>
    Public Sub EditWatchedFiltersAndTitles()
        ' Watched is written as the number 1; the later Watched filter shows it still counts as
        ' Yes.
        objCollection.SetTitleWatchedStatus(2, 1)
        objCollection.LoadTitle("2")
        Assert.True(objCollection.ItemWatched())
        ' With the watched argument 1 the filter lists Alpha only: Beta is now watched and Gamma,
        ' a box-set member, stays out of the title view.
        Assert.True(objCollection.CreateFilter("Unwatched", 2, 1, 0, 1900, 2100, 0, 500, 0, 10, 0, 10, "0", "0"))
        ' Names come as quoted JavaScript literals, ids as plain numbers, both comma-separated
        ' lists for the page.
        Assert.Equal({"'Unwatched'", "1", "Unwatched"}, {objCollection.GetFilterNames(), objCollection.GetFilterIds(), objCollection.GetFilterTitle(1)})
        Assert.Equal("1:Alpha", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Filter", "1", 4, 1, False, False, False)))
        Assert.True(objCollection.RemoveFilter(1))
        Assert.Equal("", objCollection.GetFilterNames())
        ' watched set with 1 counts as Yes, as in Jet: the filter of watched titles lists it
        Assert.True(objCollection.CreateFilter("Watched", 2, 0, 0, 1900, 2100, 0, 500, 0, 10, 0, 10, "0", "0"))
        ' The second filter gets id 2 even though filter 1 was removed.
        Assert.Equal("2:Beta", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "Filter", "2", 4, 1, False, False, False)))
        Assert.Equal({"'Favourites'", "1"}, {objCollection.GetCategoryNames(), objCollection.GetCategoryIds()})
        ' removing a title with its disc folder; its box set goes with it
        Assert.True(objCollection.RemoveTitle(1, True))
        Assert.False(Directory.Exists(strData & "movies/alpha"))
        ' With its holder gone, Gamma now shows in the title view.
        Assert.Equal("2:Beta|3:Gamma", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "", "", 4, 1, False, False, False)))
    End Sub

    <Fact>
    Public Sub ParentalControl()
        ' With no limit set for the default user or this one, the number is 10.
        Assert.Equal(10, objCollection.GetMPAAMaxAllowedNumber())
        ' The default profile is limited to PG and to category 1, Favourites.
        objCollection.SetMPAAMaxAllowed("Default", "PG", 1)
        Assert.Equal({"PG", "Favourites"}, {objCollection.GetMPAAMaxAllowed(), objCollection.GetCategoryRestrictedName()})
        ' PG is 2 on this scale; Beta's R, intCertification 5, is above it.
        Assert.Equal({2, 1}, {objCollection.GetMPAAMaxAllowedNumber(), objCollection.GetCategoryRestricted()})
        ' Alpha alone passes: PG and in Favourites. Beta is over the limit, and Gamma is a box-set
        ' member.
        Assert.Equal("1:Alpha", Items(objCollection.GetFocusTable("Titles", "List", "tblTitles.nvcLocalTitle", "ASC", "", "", 4, 1)))
        ' The limit holds for searches too.
        Assert.Equal(0, objCollection.GetSearchCollectionItems("Titles", "Beta"))
        ' the user's own limit goes before the default
        objCollection.SetMPAAMaxAllowed(Environment.UserName, "R", 0)
        ' R gives 5 and category 0, no category restriction.
        Assert.Equal({5, 0}, {objCollection.GetMPAAMaxAllowedNumber(), objCollection.GetCategoryRestricted()})
        ' the page's scale: g 1, pg 3, pg-13 4, r 6, nc-17 7; unrated titles only by their own switch
        Assert.True(objCollection.ParentalTitleAllowed(1, False, 3))
        Assert.False(objCollection.ParentalTitleAllowed(2, False, 4))
        Assert.True(objCollection.ParentalTitleAllowed(3, False, 0))
        Assert.False(objCollection.ParentalTitleAllowed(3, True, 10))
    End Sub

    <Fact>
    Public Sub SettingsAndEnvironment()
        ' Read from the database made from the shipped schema.
        Assert.Equal(31, objCollection.GetDatabaseVersion())
        Assert.True(objCollection.CanAccessDatabase())
        Assert.False(objCollection.GrantedInstallerCommon())
        Assert.Equal("Director", objCollection.LocalizationStringCommon(10415))
        Assert.Contains("'en'", objCollection.GetLanguageIds())
        ' Worked example: "it's (1)" plus CRLF becomes it\'s \(1\)\n, with the CR dropped and the
        ' LF written as \n.
        Assert.Equal("it\'s \(1\)\n", BelneBex.Collection.EscapeJavaScript("it's (1)" & vbCrLf))
        ' The user's default settings are created before one of them is changed and read back.
        objCollection.CreateDefaultUserSettingsCommon()
        objCollection.SetUserConfigurationCommon("TitleView", "List")
        Assert.Equal("List", objCollection.GetUserConfigurationCommon("TitleView"))
        ' The Collection reads DatabasePath again on these calls: pointing it at a missing folder
        ' makes access fail and the version come back as -1.
        Registry.LocalMachine.CreateSubKey("Software\BelneBex").SetValue("DatabasePath", strData & "missing/")
        Assert.False(objCollection.CanAccessDatabase())
        Assert.Equal(-1, objCollection.GetDatabaseVersion())
    End Sub

    <Fact>
    Public Sub OnlineProvidersAddAndUpdateTitles()
        Assert.Contains("OFDb.de", objCollection.GetDataProviderNames())
        Assert.Contains("'Die stille Stadt'", objCollection.GetDataProviderSearchTable("DataProviderSearch", "OFDb.de", "Stadt", 1))
        Assert.Contains("<Title>Die stille Stadt</Title>", objCollection.GetDataProviderTitle("OFDb.de", "7002"))
        ' OFDb's actors come without a character
        Assert.True(objCollection.AddTitle("OFDb.de", "7002"))
        ' AddTitle only starts the job; WaitFor polls until it reports finished.
        Assert.True(WaitFor(Function() objCollection.AddTitleFinished()))
        Assert.False(objCollection.AddTitleFailed())
        ' The new title gets id 4, after the seed's three.
        objCollection.LoadTitle("4")
        Assert.Equal("Die stille Stadt", objCollection.ItemTitle())
        ' Anna Lindqvist is added as actor 3, while Thomas Berger keeps id 2 instead of being
        ' added again.
        Assert.Equal("3:Anna Lindqvist|2:Thomas Berger", Items(objCollection.GetFocusTable("Actors", "List", "nvcName", "ASC", "Title", "4", 4, 1)))
        Assert.True(objCollection.UpdateTitle(2, "OFDb.de", "7001"))
        Assert.True(WaitFor(Function() objCollection.UpdateTitleFinished()))
        objCollection.LoadTitle("2")
        ' Beta's local title is replaced by the one the provider gives for 7001.
        Assert.Equal("Der Mond über Lyon", objCollection.ItemTitle())
        ' a title the job cannot store (a day-first date read as en-US) is reported as failed
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.True(objCollection.AddTitle("Allociné.fr", "5004"))
        Assert.True(WaitFor(Function() objCollection.AddTitleFinished()))
        Assert.True(objCollection.AddTitleFailed())
        ' Nothing restores the default culture for threads started by the tests that follow.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        ' An unknown provider name makes AddTitle return False at once, with no job to wait for.
        Assert.False(objCollection.AddTitle("Nobody", "1"))
    End Sub

    <Fact>
    Public Sub MediaCenterRegistration()
        Const MediaCenter As String = "Software\Microsoft\Windows\CurrentVersion\Media Center\"
        objCollection.RegisterPlayback()
        objCollection.RegisterCopy()
        objCollection.RegisterStartMenuLink()
        ' The handler starts the belnebex.mcl file of the install folder written in the
        ' constructor.
        Assert.Equal(Root & "/out/BelneBex/belnebex.mcl", Registry.LocalMachine.OpenSubKey(MediaCenter & "AutoPlayHandlers\Handlers\BelneBex").GetValue("InvokeMCL"))
        Assert.True(objCollection.CheckCopy())
        Assert.True(objCollection.CheckStartMenuLink())
        objCollection.UnregisterPlayback()
        objCollection.UnregisterCopy()
        objCollection.UnregisterStartMenuLink()
        Assert.Null(Registry.LocalMachine.OpenSubKey(MediaCenter & "AutoPlayHandlers\Handlers\BelneBex"))
        Assert.False(objCollection.CheckCopy())
        Assert.False(objCollection.CheckStartMenuLink())
        ' the start menu keeps the three titles opened last
        Assert.Equal("", objCollection.GetUnregistrerShortcuts(1, "g1") & objCollection.GetUnregistrerShortcuts(2, "g2") & objCollection.GetUnregistrerShortcuts(3, "g3"))
        ' Worked example: shortcuts 1 to 3 fill the list and return ""; the fourth pushes out the
        ' oldest, g1, which comes back to be unregistered.
        Assert.Equal("g1", objCollection.GetUnregistrerShortcuts(4, "g4"))
    End Sub

    ' "id:name" of each entry in the JavaScript arrays of a focus or search table
    Private Shared Function Items(ByVal strArrays As String) As String
        ' Worked example: "'openElement(2)','Beta'" becomes "2:Beta"; a name ends at its first
        ' apostrophe.
        Return String.Join("|", Regex.Matches(strArrays, "'openElement\((\d+)\)','([^']*)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value & ":" & m.Groups(2).Value))
    End Function

    ' the names in GetListArray's JavaScript arrays
    Private Shared Function Names(ByVal strArrays As String) As String
        ' Worked example: "'link','Alpha'" becomes "Alpha".
        Return String.Join("|", Regex.Matches(strArrays, "'link','([^']*)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ''' <summary>
    ''' Up to 600 tries 100 ms apart, about a minute; a job that never ends then returns False and
    ''' fails its assertion instead of hanging the run.
    ''' </summary>
    Private Shared Function WaitFor(ByVal f As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 600
            If f() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ' the web stand-in on the start script's port (or the one already running there)
    Private Shared Function Serve() As Boolean
        Return StartWebStandIn(8089, Root & "/stubs/WebStandIn/data.xml")
    End Function
End Class
