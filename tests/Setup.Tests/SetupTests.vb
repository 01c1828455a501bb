Imports System.Data.OleDb
Imports BelneBex
Imports Microsoft.Win32

' The setup runs once, as the start script runs it (SetupHost), into a folder and a registry of its own; the
' Jet tests work on the database it made, through the program's own code.
Friend Module Installed
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Installed).Assembly.CodeBase).LocalPath), "../../../../.."))
    Friend ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "setup-tests-" & Process.GetCurrentProcess().Id)
    Friend ReadOnly Dir As String = Temp & "/BelneBex/"
    Private bolDone As Boolean

    Friend Sub RunSetup(ParamArray args() As String)
        Dim p As New ProcessStartInfo("mono", """" & Root & "/002_belnebexdeployment/src/SetupHost/bin/SetupHost.exe"" """ & Dir & """ " & String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using c = Process.Start(p)
            Dim strError = c.StandardError.ReadToEnd()
            c.WaitForExit()
            Assert.True(c.ExitCode = 0, strError)
        End Using
    End Sub

    ' Lays out the install folder as the build does, then runs the setup.
    Friend Function Setup() As String
        SyncLock GetType(Installed)
            If Not bolDone Then
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Temp & "/registry")
                Environment.SetEnvironmentVariable("HOME", Temp)
                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Temp & "/config")
                Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
                For Each strFile In Directory.GetFiles(Root & "/006_BelneBex/src/Install", "*", SearchOption.AllDirectories).Concat(Directory.GetFiles(Root & "/006_BelneBex/src/Database"))
                    Dim strTarget = Dir & strFile.Substring(Root.Length + 18).Replace("Install/", "")
                    Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                    File.Copy(strFile, strTarget)
                Next
                RunSetup()
                bolDone = True
            End If
        End SyncLock
        Return Dir
    End Function
End Module

Public Class SetupTests
    Const MediaCenter As String = "Software\Microsoft\Windows\CurrentVersion\Media Center\Extensibility\"

    ' Install makes the database and the settings and registers the Media Center entry; Uninstall takes the entry away.
    <Fact> Public Sub InstallThenUninstall()
        Dim d = Installed.Setup()
        Dim strMcl = Installed.Temp & "/config/Microsoft/Windows/Start Menu/Programs/Accessories/Media Center/Media Center Programs/BelneBex.mcl"
        Assert.True(Directory.Exists(d & "Covers") And Directory.Exists(d & "Photos"))
        Assert.Equal(31, New Collection().GetDatabaseVersion())
        Assert.Equal(d, Registry.LocalMachine.OpenSubKey("Software\BelneBex").GetValue("InstallPath"))
        Assert.Equal(d, Common.GetDatabasePath())
        ' (the child's HKCU is kept under its HOME, which this process's registry does not follow)
        Assert.Contains("name=""Language""" & vbLf & "type=""string"">en<", File.ReadAllText(Installed.Temp & "/.mono/registry/CurrentUser/software/belnebex/values.xml"))
        Assert.Contains("URL=""" & d & "movies.htm""", File.ReadAllText(strMcl))
        Assert.NotEqual("BelneBex", Registry.LocalMachine.OpenSubKey(MediaCenter & "Applications\{efaec6d1-c426-4be7-8882-c6d807304cdb}").GetValue("Title"))

        Installed.RunSetup("--uninstall")
        Assert.False(File.Exists(strMcl))
        Assert.Null(Registry.LocalMachine.OpenSubKey(MediaCenter & "Categories\Start Menu\{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}"))
        Assert.Equal(d, Common.GetDatabasePath())
    End Sub
End Class

' The Jet SQL the program sends, by rule group, through the program's own code where it has some.
Public Class JetSqlTests
    Private Shared Function Open() As OleDbConnection
        Installed.Setup()
        Dim cnn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        cnn.Open()
        Return cnn
    End Function

    Private Shared Function Sql(ByVal cnn As OleDbConnection, ByVal strSql As String) As Object
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = strSql
        Return cmd.ExecuteScalar()
    End Function

    ' Adds a title as AddTitle writes it and returns its id as AddTitle finds it.
    Private Shared Function AddTitle(ByVal cnn As OleDbConnection, ByVal strTitle As String, Optional ByVal intNumber As Integer = -1, Optional ByVal intDirector As Integer = 0) As Integer
        Sql(cnn, "INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, intDirector, datDVDRelease, intRating, nvcCover, bitWatched, intCertification) VALUES (" & intNumber & ", '" & Common.SecureSQL(strTitle) & "', '', " & intDirector & ", #2005-03-04#, 7, '" & Common.SecureSQL(strTitle) & "', " & True & ", 1)")
        Return Sql(cnn, "SELECT intID FROM tblTitles ORDER BY intID DESC;")
    End Function

    ' True/False, #date#, Null and quotes as AddTitle/UpdateTitle and UpdateTitleSeries write them and the edit form reads them.
    <Fact> Public Sub LiteralsAsWrittenAndRead()
        Dim cnn = Open()
        Dim intId = AddTitle(cnn, "It's ""quoted""")
        Common.UpdateTitleSeries(intId, New ArrayList({New SeriesListItem("", intId, True)}), cnn)
        Dim rdr = cnn.CreateCommand()
        rdr.CommandText = "SELECT tblTitles.nvcLocalTitle, tblTitles.datDVDRelease, tblTitles.intRating, tblTitles.bitWatched, tblTitleSeries.bitExcludeHolder FROM tblTitles, tblTitleSeries WHERE tblTitles.intId = tblTitleSeries.intTitleSerie AND tblTitleSeries.intTitle = " & intId
        Dim r = rdr.ExecuteReader()
        Assert.True(r.Read())
        Assert.Equal("It's ""quoted""", r.GetString(0))
        Assert.Equal(#3/4/2005#, r.GetDateTime(1))
        Assert.Equal(7, r.GetInt32(2))
        Assert.True(r.GetBoolean(3) And r.GetBoolean(4))
        Sql(cnn, "UPDATE tblTitles SET datDVDRelease = NULL, bitWatched = " & False & " WHERE intId = " & intId & ";")
        Assert.Equal(1, Sql(cnn, "SELECT COUNT(intId) FROM tblTitles WHERE datDVDRelease IS NULL AND bitWatched = False AND intId = " & intId))
        Assert.Equal("Titles", Sql(cnn, "SELECT ""Titles"" As Type FROM tblDatabase"))
        cnn.Close()
    End Sub

    ' TOP, IIF, LEFT, LEN and LIKE: titles that start with the text (in any case) come first.
    <Fact> Public Sub SearchPutsTitlesStartingWithTheTextFirst()
        Dim cnn = Open()
        For Each strTitle In {"AQuokka", "quokkaland", "Quokka"}
            AddTitle(cnn, strTitle)
        Next
        cnn.Close()
        Dim strRows = New Collection().GetFocusSearchTable("Titles", "quokka", False)
        Assert.True(strRows.Split("|"c).Length = 3, strRows)
        Assert.True(strRows.IndexOf("'Quokka'") < strRows.IndexOf("'quokkaland'") And strRows.IndexOf("'quokkaland'") < strRows.IndexOf("'AQuokka'"), strRows)
    End Sub

    ' Nested TOP paging and a double-quoted literal, as GetListArray reads its list from GetListSql.
    <Fact> Public Sub ListPageFromNestedTop()
        Dim cnn = Open()
        For Each strTitle In {"Page1", "Page2", "Page3", "Page4", "Page5"}
            Common.UpdateTitleGenres(AddTitle(cnn, strTitle), New ArrayList({New ListItem("", 29)}), cnn)
        Next
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = New Collection().GetListSql("Access", 0, 2, 2, 1, "Titles", "Genre", "29", "Name", "ASC")
        Dim r = cmd.ExecuteReader()
        Dim lstRows As New Generic.List(Of String)
        While r.Read()
            lstRows.Add(r.GetString(0) & r.GetString(3))
        End While
        Assert.Equal({"TitlesPage3", "TitlesPage4"}, lstRows)
        cnn.Close()
    End Sub

    ' UNION ALL of parenthesised SELECTs, and GetInt32 on literal columns: a title's director and cast.
    <Fact> Public Sub DirectorAndCastOfATitle()
        Dim cnn = Open()
        Sql(cnn, "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, intImageHeight) VALUES ('Dora Director', '', 0, 0)")
        Dim intId = AddTitle(cnn, "Cast", -1, Sql(cnn, "SELECT intID FROM tblDirectors WHERE nvcName = 'Dora Director'"))
        Common.UpdateTitleActors(intId, New ArrayList({New PersonListItem("Zed Actor", "", "Hero", "", 0, 0), New PersonListItem("Abe Actor", "", "Villain", "", 0, 0)}), cnn)
        cnn.Close()
        Dim strItems = New Collection().GetFocusTable("DirectorAndActors", "List", "nvcName", "ASC", "Title", intId, 4, 1, False, False, False)
        Assert.True(strItems.IndexOf("Dora") > 0 And strItems.IndexOf("Dora") < strItems.IndexOf("Abe") And strItems.IndexOf("Abe") < strItems.IndexOf("Zed"), strItems)
    End Sub

    ' Integer columns as Int32, the next collection number, and titles deleted (with their covers, one without a
    ' cover) on another connection while a reader is open.
    <Fact> Public Sub NextNumberAndDeleteWhileReading()
        Dim cnn = Open()
        Dim intId = AddTitle(cnn, "Deleted", 900)
        Assert.Equal("901", Common.GetNextCollectionNumber(cnn))
        Dim intNoCover = AddTitle(cnn, "Deleted without cover", 900)
        Sql(cnn, "UPDATE tblTitles SET nvcCover = NULL WHERE intId = " & intNoCover)
        File.WriteAllText(Common.GetDatabasePath() & "Covers/tmbDeleted.jpg", "")
        Dim cmd = cnn.CreateCommand()
        cmd.CommandText = "SELECT intId FROM tblTitles WHERE intCollectionNumber = 900"
        Dim r = cmd.ExecuteReader()
        While r.Read()
            Common.DeleteTitle(r.GetInt32(0))
        End While
        r.Close()
        Assert.Null(Sql(cnn, "SELECT intId FROM tblTitles WHERE intId IN (" & intId & ", " & intNoCover & ")"))
        Assert.False(File.Exists(Common.GetDatabasePath() & "Covers/tmbDeleted.jpg"))
        cnn.Close()
    End Sub

    ' The upgrade's Jet DDL: DROP/ADD COLUMN (a new Yes/No is No on old rows), DROP and CREATE TABLE.
    <Fact> Public Sub UpgradeDdl()
        Dim strCopy = Installed.Setup() & "upgrade.mdb"
        File.Copy(Installed.Dir & "belnebex.mdb", strCopy, True)
        Dim cnn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strCopy & ";")
        cnn.Open()
        Sql(cnn, "ALTER TABLE tblTitleSeries DROP COLUMN bitExcludeHolder")
        Sql(cnn, "INSERT INTO tblTitleSeries (intTitle, intTitleSerie) VALUES (1, 2)")
        Sql(cnn, "ALTER TABLE tblTitleSeries ADD COLUMN bitExcludeHolder YESNO")
        Sql(cnn, "DROP TABLE tblStartMenu")
        Sql(cnn, "CREATE TABLE tblStartMenu (intTitle NUMBER, nvcGuid TEXT(255), intPosition NUMBER)")
        Sql(cnn, "CREATE TABLE tblLoaners2 (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, ntxNote MEMO)")
        Sql(cnn, "INSERT INTO tblLoaners2 (ntxNote) VALUES ('007')")
        Assert.Equal(False, Sql(cnn, "SELECT bitExcludeHolder FROM tblTitleSeries WHERE intTitle = 1"))
        Assert.Equal("007", Sql(cnn, "SELECT ntxNote FROM tblLoaners2 WHERE intID = 1"))
        cnn.Close()
    End Sub
End Class
