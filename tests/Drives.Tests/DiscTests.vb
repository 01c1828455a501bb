Imports System.Data.OleDb
Imports System.Net
Imports System.Text.RegularExpressions
Imports BelneBex

' The disc in a drive: its title by disc ID, from the DVD-info cache or service, and in the title list.
Public Class DiscTests
    ''' <summary>
    ''' The disc ID that LoadTitle reports for D: in ItemDataProviderId, as two halves joined by
    ''' "|"; the cache file name uses "-" in place of the "|", and the cover URL uses neither.
    ''' </summary>
    Const Moon As String = "ea43ed89|5d71e7dc"

    <Fact> Public Sub LoadTitleOfTheDiscInADriveAsksTheDvdInfoServiceByDiscId()
        Dim c = NewCollection()
        File.Delete(Cache & Moon.Replace("|", "-") & ".xml")
        c.LoadTitle(Dir & "discs/D")
        Assert.Equal("The Moon over Lyon", c.ItemTitle())
        Assert.Equal("Claire Moreau", c.ItemDirector())
        Assert.Equal(2001, c.ItemYear())
        Assert.Equal("PG-13", c.ItemMPAARating())
        Assert.Equal(Moon, c.ItemDataProviderId())
        Assert.Equal("http://images.windowsmedia.com/dvdcover/dvd/ea43ed895d71e7dc.jpg", c.ItemCover())
        Assert.Equal({30, 42}, {c.ItemCoverWidth(), c.ItemCoverHeight()})
        Assert.True(File.Exists(Cache & Moon.Replace("|", "-") & ".xml"))

        ' The program's own web service (the WebService setting) answers when Media Center's can't be reached.
        File.Delete(Cache & Moon.Replace("|", "-") & ".xml")
        Dim proxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy(CType(proxy, WebProxy).Address, False, {"metaservices"})
        Try
            c.LoadTitle(Dir & "discs/D")
        Finally
            WebRequest.DefaultWebProxy = proxy
        End Try
        Assert.Equal("The Moon over Lyon", c.ItemTitle())
    End Sub

    ' A cached file wins over the service (which does not know G:); no disc ID leaves the volume label.
    <Fact> Public Sub LoadTitleReadsTheCacheAndFallsBackToTheVolumeLabel()
        Dim c = NewCollection()
        Dim dvd As New DvdControl.ManagedDvdController
        dvd.SetDvdDrive(Dir & "discs/G:\VIDEO_TS")
        Assert.Equal(0, dvd.InitializeInterfaces())
        ' Reads G:'s disc ID the same way the program does, as hex without leading zeros, so the
        ' cache file below carries the name LoadTitle will look for.
        Dim strId = Convert.ToString(dvd.GetDiscID(), 16)
        Directory.CreateDirectory(Cache)
        ' Puts "-" before the last eight hex digits, which matches the naming used for Moon's
        ' cache file.
        File.WriteAllText(Cache & strId.Insert(strId.Length - 8, "-") & ".xml", "<METADATA><MDR-DVD><title><titleTitle>Cached Film</titleTitle></title><movieReleaseYear>1999</movieReleaseYear></MDR-DVD></METADATA>")
        c.LoadTitle(Dir & "discs/G")
        Assert.Equal({"Cached Film", "1999"}, {c.ItemTitle(), CStr(c.ItemYear())})

        c.LoadTitle(Dir & "discs/E")
        ' E: has no VIDEO_TS, so there is no disc ID; the title falls back to the label DATA_CD
        ' from the drive table, and the cover falls back to the default icon.
        Assert.Equal({"DATA_CD", "", "Images/Movie.Icon.Default.png"}, {c.ItemTitle(), c.ItemDataProviderId(), c.ItemCover()})
    End Sub

    <Fact> Public Sub GetFocusTableListsTheDiscsInDrivesAtTop()
        Dim c = NewCollection()
        Dim cnn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        cnn.Open()
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = "INSERT INTO tblTitles (nvcLocalTitle, intCertification, intRating, intRuntime, intProductionYear, intCoverWidth, intCoverHeight, intCollectionNumber) VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
        For Each objValue In New Object() {"A Film on Disk", 1, 5, 90, 2000, 100, 140, 1}
            ' OleDb binds parameters by position, so all eight can share the name "@p" as long as
            ' they are added in the order of the "?" marks.
            cmd.Parameters.AddWithValue("@p", objValue)
        Next
        cmd.ExecuteNonQuery()
        cnn.Close()
        c.SetUserConfigurationCommon("ShowDiscsInDrivesAtTop", 1)
        Dim strItems As String = c.GetFocusTable("Titles", "Thumbnails", "tblTitles.nvcLocalTitle", "ASC", "", "", 4, 2)
        ' Passes only if the disc appears at index 0 or later and before the film stored on disk;
        ' a missing disc gives -1 and fails.
        Assert.InRange(strItems.IndexOf("'The Moon over Lyon'"), 0, strItems.IndexOf("'A Film on Disk'"))
        Dim strHtml As String = c.GetFocusTableHTML()
        Assert.Contains("dvd/ea43ed895d71e7dc.jpg"" width=""30"" height=""42""", strHtml)
        ' the key the page opens the disc's item with
        c.LoadTitle(Regex.Match(strItems, "openElement\(\\'(.*?)\\'\)").Groups(1).Value)
        Assert.Equal("The Moon over Lyon", c.ItemTitle())

        c.SetUserConfigurationCommon("ShowDiscsInDrivesAtTop", 0)
        ' With the setting back at 0, the disc leaves the list completely rather than just moving
        ' down.
        Assert.DoesNotContain("The Moon over Lyon", c.GetFocusTable("Titles", "Thumbnails", "tblTitles.nvcLocalTitle", "ASC", "", "", 4, 2))
    End Sub
End Class
