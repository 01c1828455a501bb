Imports System.Net
Imports System.Xml.Linq
Imports BelneBex

' The main window's jobs on plain input that once went wrong: a title without rating and runtime, trailers named
' without an extension, a download larger than the read buffer, year, rating and runtime typed with words.
Public Class MainWindowRegressionTests
    Inherits WindowTest

    ' Picked after a title with a rating and a runtime, a title with none shows empty boxes.
    <Fact> Public Sub TitleWithoutRatingAndRuntimeShowsThemEmpty()
        AddTyped(f, "Rated Title")
        Dim intId = AddTyped(f, "Unrated Title")
        Scalar("UPDATE tblTitles SET intRating = NULL, intRuntime = NULL WHERE intId = " & intId)
        Pick(f, "cmbMovies", "Rated Title")
        Pick(f, "cmbMovies", "Unrated Title")
        Assert.Equal("|", Text(f, "txtRating") & "|" & Text(f, "txtRuntime"))
    End Sub

    ' A year, rating and runtime typed with words are saved, added and updated: the rating and runtime as the number
    ' they begin with, the year as an unknown one.
    <Fact> Public Sub YearRatingAndRuntimeTypedWithWordsAreSaved()
        Field(f, "txtLocalTitle").Text = "Worded Title"
        Dim type = Sub(strRating As String, strRuntime As String)
                       Field(f, "txtProductionYear").Text = "unknown"
                       Field(f, "txtRating").Text = strRating
                       Field(f, "txtRuntime").Text = strRuntime
                   End Sub
        type("7 of 10", "101 min")
        Answering(Sub() Handle(f, "btnAddTitle_Click"), Press("btnButton2"))
        Dim row = Function() String.Join("|", {"intProductionYear", "intRating", "intRuntime"}.Select(Function(c) Scalar("SELECT " & c & " FROM tblTitles WHERE nvcLocalTitle = 'Worded Title'")))
        Assert.Equal("1900|7|101", row())
        Pick(f, "cmbMovies", "Worded Title")
        type("8 of 10", "95 min")
        Handle(f, "btnAddTitle_Click")
        Assert.Equal("1900|8|95", row())
    End Sub

    ' A trailer file named without an extension is refused with the message; a folder holding one beside a video
    ' is taken.
    <Fact> Public Sub TrailerFileOrFolderWithAFileWithoutExtension()
        Dim strFile = NewFile("Plain Trailers/clip")
        Dim shown As New List(Of String)
        Answering(Sub() Handle(f, "btnLocalTrailer_Click"), Press("btnButton1"), File(strFile), Read(shown))
        Assert.Equal({CStr(f.LocalizationString(10655))}, shown)
        NewFile("Plain Trailers/film.avi")
        Answering(Sub() Handle(f, "btnLocalTrailer_Click"), Press("btnButton2"), Folder(Path.GetDirectoryName(strFile)))
        Assert.Equal(Path.GetDirectoryName(strFile) & "|2", Text(f, "txtLocalTrailer") & "|" & Field(f, "intLocalTrailerType"))
    End Sub

    ' A module larger than the read buffer is saved whole over an older, longer file of that name.
    <Fact> Public Sub DownloadLargerThanTheBufferReplacesALongerFile()
        Dim bytes(299999) As Byte
        Call New Random(1).NextBytes(bytes)
        IO.File.WriteAllBytes(NewFile("large/OFDB.dll"), bytes)
        Dim strTarget = NewFile("large/old/OFDB.dll", New String("x"c, 400000))
        Dim x = XDocument.Load(Installed.Root & "/stubs/WebStandIn/data.xml")
        x.Root.<providers>.@modules = Installed.Temp & "files/large/"
        x.Save(Installed.Temp & "large.xml")
        Dim intPort = FreePort()
        Dim standIn = Process.Start(New ProcessStartInfo("mono", """" & Installed.Root & "/stubs/WebStandIn/bin/WebStandIn.exe"" " & intPort & " """ & Installed.Temp & "large.xml""") With {.UseShellExecute = False})
        WaitForListener(intPort)
        Dim proxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & intPort & "/")
        Try
            Handle(f, "DownloadFile", "http://127.0.0.1:" & intPort & "/DataProviders/OFDB.dll", strTarget, 0, 0, 0)
        Finally
            WebRequest.DefaultWebProxy = proxy
            standIn.Kill()
        End Try
        Assert.Equal(bytes, IO.File.ReadAllBytes(strTarget))
    End Sub
End Class
