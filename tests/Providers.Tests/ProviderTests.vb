''' <summary>
''' The data providers against the web stand-in, started here on port 8189 and reached through the
''' proxy setting as the providers' fixed host names require.
''' </summary>
Public Class ProviderTests

    ''' <summary>
    ''' All tests share one folder, unique to this run through a fresh GUID. It ends with a
    ''' separator, so it can be used directly as a path prefix for TemporaryStorage.
    ''' </summary>
    Private Shared ReadOnly Temp As String = IO.Path.Combine(IO.Path.GetTempPath(), "providers-tests-" & Guid.NewGuid.ToString) & IO.Path.DirectorySeparatorChar
    Private Shared ReadOnly Started As New Lazy(Of Boolean)(AddressOf StartStandIn)

    Private Shared Function StartStandIn() As Boolean
        IO.Directory.CreateDirectory(Temp)
        Return StartWebStandIn(8189, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml"))
    End Function

    Public Sub New()
        ' Touching Value forces the one-time start and fails every test if it gave False. An
        ' exception thrown in StartStandIn is cached by Lazy and thrown again to each later test.
        Assert.True(Started.Value)
    End Sub

    Private Shared Function Text(ByVal doc As XmlDocument, ByVal xpath As String) As String
        ' SelectSingleNode gives Nothing for a missing node, so the InnerText call throws and the
        ' test fails, rather than comparing an empty string.
        Return doc.SelectSingleNode(xpath).InnerText
    End Function

    Private Shared Function Files(ByVal doc As XmlDocument, ByVal xpath As String) As String()
        ' Keeps only the texts that name files on disk at this moment. The count asserts below
        ' therefore measure written images, not merely listed ones.
        Return doc.SelectNodes(xpath).Cast(Of XmlNode).Select(Function(n) n.InnerText).Where(AddressOf IO.File.Exists).ToArray()
    End Function

    <Fact>
    Public Sub AmazonDE_SearchRetrieveRelease()
        Dim provider As New AmazonDE.AmazonDE With {.TemporaryStorage = Temp}
        Dim found As XmlDocument = provider.SearchTitle("stille Stadt")
        ' The search uses part of the title, while the assert picks the result whose name
        ' attribute matches exactly and reads its identifier.
        Assert.Equal("B000SI0002", found.SelectSingleNode("Titles/Title[@name='Die stille Stadt']/@identifier").Value)

        ' The flag is cleared first so the assert after RetrieveTitle shows that the retrieval
        ' itself set it.
        provider.ProcessCompleted = False
        Dim title As XmlDocument = provider.RetrieveTitle("B000SI0002")
        Assert.True(provider.ProcessCompleted)
        ' Six fields are joined with "|" so one Equal checks them all and a failure shows the
        ' whole row. The order is year, running time, rating, first genre, director name, first
        ' actor name.
        Assert.Equal("1999|112|8|Krimi|Jonas Keller|Thomas Berger", String.Join("|", Text(title, "Title/ProductionYear"), Text(title, "Title/RunningTime"), Text(title, "Title/Rating"),
                     Text(title, "Title/Genres/Genre"), title.SelectSingleNode("Title/Persons/Person[@Role='Director']/@Name").Value, title.SelectSingleNode("Title/Persons/Person[@Role='Actor']/@Name").Value))
        Dim covers As String() = Files(title, "Title/Images/Image[@Type='FrontCover']/Location")
        Assert.Single(covers)
        provider.ReleaseTitle("B000SI0002")
        ' covers(0) exists because Assert.Single passed. ReleaseTitle must have deleted that file
        ' from TemporaryStorage.
        Assert.False(IO.File.Exists(covers(0)))
    End Sub

    <Fact>
    Public Sub Allocine_SearchRetrieveTitleAndPersonRelease()
        Dim provider As New allocine.Allocine With {.TemporaryStorage = Temp}
        Dim found As XmlDocument = provider.SearchTitle("lune lyon")
        Assert.Equal("La Lune sur Lyon (2001)", found.SelectSingleNode("Titles/Title[@identifier='5001']/@name").Value)

        provider.ProcessCompleted = False
        Dim title As XmlDocument = provider.RetrieveTitle("5001")
        Assert.True(provider.ProcessCompleted)
        Assert.Equal("The Moon over Lyon|2001|14/03/2002|98|7|Drama|2001", String.Join("|", Text(title, "Title/OriginalTitle"), Text(title, "Title/ProductionYear"), Text(title, "Title/ReleaseDate"),
                     Text(title, "Title/RunningTime"), Text(title, "Title/Rating"), Text(title, "Title/Genres/Genre"), title.SelectSingleNode("Title/Persons/Person[@Role='Director']/@Identifier").Value))
        ' Picks the cast member by Name and checks the character text, accents included.
        Assert.Equal("Hélène", Text(title, "Title/Persons/Person[@Name='Lucie Arnaud']/Character"))
        Dim covers As String() = Files(title, "Title/Images/Image[@Type='FrontCover']/Location")
        Assert.Single(covers)

        ' The person is retrieved on the same instance, and its headshot lands in the same storage
        ' as the cover.
        Dim person As XmlDocument = provider.RetrievePerson("2002")
        Assert.Contains("théâtre", Text(person, "Person/Biography"))
        Dim photos As String() = Files(person, "Person/Images/Image[@Type='Headshot']/Location")
        Assert.Single(photos)
        provider.ReleasePerson("2002")
        provider.ReleaseTitle("5001")
        ' The OrElse fails the test if either the photo or the cover is still on disk after both
        ' releases.
        Assert.False(IO.File.Exists(photos(0)) OrElse IO.File.Exists(covers(0)))
    End Sub

    <Fact>
    Public Sub Ofdb_SearchRetrieveRelease()
        Dim provider As New BelneBex.OFDB With {.TemporaryStorage = Temp}
        Dim found As XmlDocument = provider.SearchTitle("Mond über")
        Assert.Equal("7001", found.SelectSingleNode("Titles/Title[@name='Der Mond über Lyon']/@identifier").Value)

        Dim title As XmlDocument = provider.RetrieveTitle("7001")
        Assert.True(provider.ProcessCompleted)
        Assert.EndsWith("Er sucht die Empfänger.", Text(title, "Title/Description"))
        Assert.Equal("The Moon over Lyon|2002-03-14|PG-13|98|Frankreich|Claire%20Moreau", String.Join("|", Text(title, "Title/OriginalTitle"), Text(title, "Title/ReleaseDate"), Text(title, "Title/MPAARating/Value"),
                     Text(title, "Title/RunningTime"), Text(title, "Title/OriginCountry"), title.SelectSingleNode("Title/Persons/Person[@Role='Director']/@Identifier").Value))
        ' Front and back covers are selected together, and exactly two must exist as files.
        Dim covers As String() = Files(title, "Title/Images/Image[@Type='FrontCover' or @Type='BackCover']/Location")
        Assert.Equal(2, covers.Length)
        provider.ReleaseTitle("7001")
        Assert.False(covers.Any(AddressOf IO.File.Exists))
    End Sub

    ' Retrieved again before its release, a title (and an Allocine person) still completes; one release deletes both sets of files.
    <Fact>
    Public Sub Retrieve_SameIdTwice_CompletesAndReleaseDeletesAll()
        ' Each row pairs a provider with an id. The provider is held as Object, so the calls below
        ' are bound late, by name, to each class.
        Dim cases As Object(,) = {{New AmazonDE.AmazonDE, "B000SI0003"}, {New allocine.Allocine, "5003"}, {New BelneBex.OFDB, "7003"}}
        For i As Integer = 0 To 2
            Dim provider As Object = cases(i, 0)
            provider.TemporaryStorage = Temp
            Dim covers As New List(Of String)
            ' The same id is retrieved twice before any release, and the files from both rounds
            ' are collected, including any second-round copies.
            For n As Integer = 1 To 2
                provider.ProcessCompleted = False
                covers.AddRange(Files(provider.RetrieveTitle(cases(i, 1)), "Title/Images/Image/Location"))
                Assert.True(provider.ProcessCompleted)
            Next
            Assert.NotEmpty(covers)
            ' A single ReleaseTitle for the id must remove the files of both retrievals.
            provider.ReleaseTitle(cases(i, 1))
            Assert.False(covers.Any(AddressOf IO.File.Exists))
        Next
        Dim allocine As New allocine.Allocine With {.TemporaryStorage = Temp}
        ' The same person is retrieved twice and both path lists are concatenated, so the one
        ' ReleasePerson below must delete all of them.
        Dim photos As String() = Files(allocine.RetrievePerson("2006"), "Person/Images/Image/Location").Concat(Files(allocine.RetrievePerson("2006"), "Person/Images/Image/Location")).ToArray()
        allocine.ReleasePerson("2006")
        Assert.False(photos.Any(AddressOf IO.File.Exists))
    End Sub

    <Fact>
    Public Sub Search_NoMatch_GivesEmptyTitles()
        ' TemporaryStorage is left unset here, as searches are checked only for their result
        ' documents.
        For Each provider As Object In {New AmazonDE.AmazonDE, New allocine.Allocine, New BelneBex.OFDB}
            Dim found As XmlDocument = provider.SearchTitle("Xyzzy Plugh")
            ' A search with no match must still return a document rather than Nothing, with no
            ' Title nodes, and must mark the process complete.
            Assert.Equal(0, found.SelectNodes("Titles/Title").Count)
            Assert.True(provider.ProcessCompleted)
        Next
    End Sub

    <Fact>
    Public Sub Retrieve_UnknownId_EndsWithNothing()
        ' The OFDB provider is kept in its own variable so its LastError can be read after the
        ' loop.
        Dim ofdb As New BelneBex.OFDB
        For Each provider As Object In {New AmazonDE.AmazonDE, New allocine.Allocine, ofdb}
            provider.ProcessCompleted = False
            ' An unknown id yields Nothing instead of a document, yet ProcessCompleted must still
            ' be set.
            Assert.Null(provider.RetrieveTitle("9999"))
            Assert.True(provider.ProcessCompleted)
        Next
        Assert.Equal("Keine Verbindung zu OFDb.de", ofdb.LastError)
    End Sub

End Class
