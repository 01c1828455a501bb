' Bulk-imports titles into the AddMovie form and fetches data from the web. Folder import walks a
' chosen directory tree recursively and skips folders already recorded in tblDiscs. For each
' remaining folder, it searches for the folder's name and adds the best match through the form's
' own search, selection and AddTitle steps; text-file import does the same for tab-separated
' lines. Both imports clear strImportStatus, append timestamped lines through
' WriteImportStatusLog, then show the ImportStatus dialog modally. The download helpers retry by
' calling themselves with a higher attempt counter and report in sbpStatus, so InitializeStatusBar
' must have created that panel before they run.
Imports System
Imports System.Collections
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports BelneBex.Common

Partial Public Class AddMovie
    Inherits Form

#Region "Field Declarations"

#End Region

#Region "Window Styles"

    Private Sub mitForum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mitForum.Click
        ' Passes the forum address to explorer as a separate process, so the form does not wait
        ' for it.
        Process.Start("explorer", "http://www.filmcatalog.example/forum.aspx")
    End Sub

    Private Sub mitAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mitAbout.Click
        ' Shown modally, so the menu handler returns only after the About box closes.
        Dim frmAbout As New About
        frmAbout.ShowDialog()
    End Sub

    ''' <summary>
    ''' Compares the running assembly's version with a version string downloaded from the server,
    ''' and offers the download page only when the server's is higher.
    ''' </summary>
    Private Sub mitUpdates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mitUpdates.Click
        Dim strWebBelneBexVersion As String = ""
        Dim strLocalBelneBexVersion As String
        Dim intWebBelneBexVersion As Double = 0

        ' Get the version of this version of BelneBex
        Dim strAssemblyVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        strLocalBelneBexVersion = (Integer.Parse(strAssemblyVersion.Replace(".", "")) / 10) - 100

        ' Get the version of the latest version from the server
        Try
            ' Asks for 5 retries, 1000 ms apart, starting at attempt 0; DownloadWebDataString
            ' throws only after the last retry fails.
            strWebBelneBexVersion = DownloadWebDataString("http://www.filmcatalog.example/version", 5, 1000, 0)
        Catch WebEx As Exception
            ' On a download failure the message is shown and the string stays empty, so the
            ' comparison below is skipped and no second message appears.
            MsgBox(LocalizationString(10490, ""), MsgBoxStyle.OkOnly)
        End Try
        ' An empty reply, whether from a failure or from the server itself, ends the check
        ' silently.
        If strWebBelneBexVersion = "" Then
        Else
            ' Same scaling as the local version, keeping the fractional part for the comparison.
            intWebBelneBexVersion = (Integer.Parse(strWebBelneBexVersion.Replace(".", "")) / 10) - 100

            If intWebBelneBexVersion > CDbl(strLocalBelneBexVersion) Then
                If MsgBox(LocalizationString(10491, ""), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Process.Start("explorer", "http://www.filmcatalog.example/")
                End If
            Else
                MsgBox(LocalizationString(10492, ""), MsgBoxStyle.OkOnly)
            End If
        End If

    End Sub

#End Region

#Region "Initialiase Status Bar"
    ''' <summary>
    ''' Builds the five status panels and attaches them to the StatusBar control. sbpStatus must
    ''' exist before any download helper runs, because they write their retry messages into it.
    ''' </summary>
    Private Sub InitializeStatusBar()

        sbpStatus = New StatusBarPanel
        ' The search-criteria panel has no field of its own; after the adds below it is reachable
        ' only as Panels(1).
        Dim statusPanelSearchCriteria As New StatusBarPanel
        sbpTotalMovies = New StatusBarPanel
        sbpTotalActors = New StatusBarPanel
        sbpTotalDirectors = New StatusBarPanel

        sbpStatus.Width = 280
        statusPanelSearchCriteria.Width = 150
        sbpTotalMovies.Width = 110
        sbpTotalActors.Width = 110
        sbpTotalDirectors.Width = 110

        sbpStatus.BorderStyle = StatusBarPanelBorderStyle.Sunken
        statusPanelSearchCriteria.BorderStyle = StatusBarPanelBorderStyle.Sunken
        sbpTotalMovies.BorderStyle = StatusBarPanelBorderStyle.Sunken
        sbpTotalActors.BorderStyle = StatusBarPanelBorderStyle.Sunken
        sbpTotalDirectors.BorderStyle = StatusBarPanelBorderStyle.Sunken

        ' Panels are added in a fixed order (status, search criteria, movies, actors, directors),
        ' which fixes their indexes at 0 through 4. Their widths add up to 760.
        With StatusBar
            .SizingGrip = False
            .Panels.Add(sbpStatus)
            .Panels.Add(statusPanelSearchCriteria)
            .Panels.Add(sbpTotalMovies)
            .Panels.Add(sbpTotalActors)
            .Panels.Add(sbpTotalDirectors)
            .ShowPanels = True

            .setProgressBar = 1
            ' The progress range is 0 to 100, so callers set it as a percentage.
            .progressBar.Minimum = 0
            .progressBar.Maximum = 100
        End With

        Me.Controls.Add(StatusBar)

    End Sub


#End Region

#Region "Import Functions"

    ''' <summary>
    ''' Starts the dialog at the last folder imported from, and stores the new choice before
    ''' importing so the next import opens there. The status log is cleared, the whole tree is
    ''' indexed, and then the accumulated log is shown in ImportStatus.
    ''' </summary>
    Private Sub ImportFolders()
        SelectFolder.Description = LocalizationString(10667, "")
        SelectFolder.SelectedPath = GetUserConfiguration("LastSelectedImportPath", "", "")
        If SelectFolder.ShowDialog() = DialogResult.OK Then
            SetUserConfiguration("LastSelectedImportPath", SelectFolder.SelectedPath, "", True)
            strImportStatus = ""
            WriteImportStatusLog(LocalizationString(10260, "") & """" & SelectFolder.SelectedPath & """")
            IndexDirectory(SelectFolder.SelectedPath)
            WriteImportStatusLog(LocalizationString(10261, ""))
            Dim frmImportStatus As New ImportStatus
            frmImportStatus.ShowDialog(Me)
        End If

    End Sub

    ''' <summary>
    ''' Processes every subdirectory of strSourceDirectory and then recurses into it, so the whole
    ''' tree below is visited depth-first. The folder passed in is never checked itself, only its
    ''' children. Each recursion level opens and closes its own database connection, so ancestors'
    ''' connections stay open while descendants run.
    ''' </summary>
    Private Sub IndexDirectory(ByVal strSourceDirectory As String)

        Dim strDirectories() As String
        Dim strDirectory As String
        Dim strMovie As String
        Dim strDisc As String
        Dim itmMovie As ListItem
        Dim itmExactMatch As ListItem

        WriteLog("Importing from: " & strSourceDirectory)

        ' Connect to the database
        Dim conDatabase As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        conDatabase.Open()
        Dim comDatabase As OleDbCommand
        Dim rstDatabase As OleDbDataReader

        strDirectories = Nothing
        Try
            ' If the folder cannot be listed, the error is logged, the loop is skipped and the
            ' connection is still closed at the end.
            strDirectories = Directory.GetDirectories(strSourceDirectory)
        Catch dirEX As Exception
            WriteImportStatusLog(LocalizationString(10262, "") & """" & strSourceDirectory & """: " & dirEX.Message)
        End Try

        If Not strDirectories Is Nothing Then
            For Each strDirectory In strDirectories

                WriteLog("Checking for videos in: " & strDirectory)

                ' Takes the text after the last separator, so "C:\Movies\Alien" gives "Alien".
                ' This folder name is used as the search text and again to build the recursion
                ' path.
                strDisc = Microsoft.VisualBasic.Right(strDirectory, Len(strDirectory) - InStrRev(strDirectory, Path.DirectorySeparatorChar))

                ' Folders without videos are only logged; they are still descended into below.
                If VideosFound(strDirectory) Then

                    WriteLog("Found videos, checking if a title already exists: " & strDirectory)

                    comDatabase = conDatabase.CreateCommand
                    ' A row with location type 1 and this exact full path means the folder was
                    ' already imported, so it is not added again.
                    comDatabase.CommandText = "SELECT intId FROM tblDiscs WHERE intLocation = 1 AND nvcLocation = ?"
                    comDatabase.Parameters.Add(New OleDbParameter("@nvcLocation", strDirectory))
                    rstDatabase = comDatabase.ExecuteReader()
                    If rstDatabase.Read() = False Then
                        WriteLog("Directory not found in tblDiscs: " & strDirectory)

                        ' The reader is closed in both branches before anything else is done with
                        ' the connection, so none is left open across AddTitle or the recursion.
                        rstDatabase.Close()

                        ' Clears the form's current edit before the search refills the fields for
                        ' the new title.
                        CancelEdit(False)
                        strMovie = strDisc
                        ' Moves a trailing article to the front, so "Matrix, The" becomes "The
                        ' Matrix" before searching; the test ignores case.
                        If Microsoft.VisualBasic.Right(LCase(strMovie), 5) = ", the" Then
                            strMovie = "The " & Microsoft.VisualBasic.Left(strMovie, Len(strMovie) - 5)
                        End If
                        txtSearch.Text = strMovie
                        PerformSearch(False, True)

                        If lstResults.Items.Count > 0 Then
                            itmMovie = lstResults.Items(0)
                            ' Prefers a result whose text equals the search text exactly
                            ' (case-sensitive), and falls back to the first result otherwise.
                            For Each itmExactMatch In lstResults.Items
                                If itmExactMatch.Text = strMovie Then
                                    itmMovie = itmExactMatch
                                    Exit For
                                End If
                            Next
                            lstResults.SelectedItem = itmMovie

                            ' The title is added only if the local title field holds text after
                            ' the selection; otherwise the folder is logged as not found.
                            If txtLocalTitle.Text <> "" Then

                                WriteLog(LocalizationString(10265, "") & """" & txtLocalTitle.Text & """ " & LocalizationString(10266, "") & " """ & strDisc & """ " & LocalizationString(10267, "") & " """ & strDirectory & """")
                                WriteImportStatusLog(LocalizationString(10265, "") & """" & txtLocalTitle.Text & """ " & LocalizationString(10266, "") & " """ & strDisc & """ " & LocalizationString(10267, "") & " """ & strDirectory & """")

                                ' Replaces the disc list with a single entry that has location
                                ' type 1 and the folder path. This is the same type and path the
                                ' tblDiscs query above looks for, so a later import skips this
                                ' folder.
                                aryItemDiscs = New ArrayList
                                Dim Disc As New DiscListItem(LocalizationString(10582, ""), 1, strDirectory, "")
                                aryItemDiscs.Add(Disc)

                                AddTitle()

                            Else

                                WriteLog(LocalizationString(10263, "") & """" & strDisc & """ in folder """ & strDirectory & """")
                                WriteImportStatusLog(LocalizationString(10263, "") & """" & strDisc & """ in folder """ & strDirectory & """")

                            End If

                        Else

                            WriteLog(LocalizationString(10263, "") & """" & strDisc & """ in folder """ & strDirectory & """")
                            WriteImportStatusLog(LocalizationString(10263, "") & """" & strDisc & """ in folder """ & strDirectory & """")

                        End If

                    Else
                        rstDatabase.Close()
                        WriteLog(LocalizationString(10292, "") & """" & strDirectory & """")
                        WriteImportStatusLog(LocalizationString(10292, "") & """" & strDirectory & """")
                    End If

                Else

                    WriteLog(LocalizationString(10264, "") & """" & strDirectory & """")
                    WriteImportStatusLog(LocalizationString(10264, "") & """" & strDirectory & """")

                End If

                ' Rebuilds the child path from the source folder and the folder name, which gives
                ' the same path as strDirectory.
                IndexDirectory(strSourceDirectory & Path.DirectorySeparatorChar & strDisc)
            Next
        End If

        conDatabase.Close()

    End Sub

    ''' <summary>
    ''' Returns True for a folder that has a VIDEO_TS subfolder, or that directly contains a disc
    ''' image, playlist or video file. Returns False otherwise, and also when the folder cannot be
    ''' listed.
    ''' </summary>
    Public Function VideosFound(ByVal strDirectory As String) As Boolean

        Dim astrFiles() As String

        ' The subfolder name is joined with a literal backslash, not Path.DirectorySeparatorChar.
        If Directory.Exists(strDirectory & "\VIDEO_TS") Then
            VideosFound = True
        Else

            ' A folder that is itself VIDEO_TS returns False. When recursion reaches it, it is
            ' therefore not reported as a second title on top of its parent, which already
            ' matched.
            If UCase(Microsoft.VisualBasic.Right(UCase(strDirectory), 8)) = "VIDEO_TS" Then
                VideosFound = False
            Else

                Try

                    astrFiles = Directory.GetFiles(strDirectory)
                    Dim strFile As String
                    Dim strExtension As String

                    ' Image extensions are checked across all files before any playlist check, so
                    ' when both kinds are present the log reports the image. The result is True
                    ' either way.
                    For Each strFile In astrFiles
                        strExtension = LCase(Path.GetExtension(strFile))

                        Common.WriteLog("Checking if file '" & strFile & "' with extention '" & strExtension & "' is a valid mountable image file.")

                        If strExtension = ".img" Or _
                            strExtension = ".cue" Or _
                            strExtension = ".iso" Or _
                            strExtension = ".bwt" Or _
                            strExtension = ".cdi" Or _
                            strExtension = ".b5t" Or _
                            strExtension = ".ccd" Or _
                            strExtension = ".mds" Or _
                            strExtension = ".nrg" Or _
                            strExtension = ".pdi" Then
                            Common.WriteLog("File '" & strFile & "' is a mountable file.")
                            Return True

                        End If
                    Next

                    For Each strFile In astrFiles
                        strExtension = LCase(Path.GetExtension(strFile))

                        Common.WriteLog("Checking if file '" & strFile & "' with extention '" & strExtension & "' is a playlist file.")

                        ' Besides the listed extensions, any extension whose perceived type is
                        ' "Video" counts, as reported by Common.GetPerceivedType.
                        If strExtension = ".m3u" Or _
                            strExtension = ".wpl" Or _
                            strExtension = ".dvr-ms" Or _
                            strExtension = ".dvr" Or _
                            Common.GetPerceivedType(strExtension) = "Video" Then
                            Common.WriteLog("File '" & strFile & "' is a playlist file.")
                            Return True
                        End If
                    Next

                Catch myEx As Exception
                End Try

                ' Reached when no file matched, or when listing the files threw; that exception is
                ' swallowed here.
                VideosFound = False

            End If

        End If

    End Function

#End Region

#Region "Import Log Functions"

    Private Sub WriteImportStatusLog(ByVal strMessage As String)
        ' Each entry is the current date and time in default string form, then " - ", the message
        ' and a newline. Entries build up in strImportStatus until an import clears it.
        strImportStatus = strImportStatus & Now() & " - " & strMessage & vbNewLine
    End Sub

#End Region

#Region "Import Text File Functions"

    ''' <summary>
    ''' Imports one title per line of the chosen text file. Each line is tab-separated: field 0 is
    ''' the title and field 1 is an optional collection number.
    ''' </summary>
    Private Sub mitTextFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mitTextFile.Click

        Dim frmImportTextFile As New FileImport
        ' The file path is read from FileImport's shared strImportFile, not from the dialog
        ' instance. Because And does not short-circuit, both conditions are always evaluated.
        If frmImportTextFile.ShowDialog(Me) = DialogResult.OK And FileImport.strImportFile Is Nothing = False Then
            Dim textFile As New StreamReader(FileImport.strImportFile)
            Dim strLineFromFile As String
            Dim strFields() As String
            Dim strFieldTitle As String
            Dim intFieldCollectionNumber As Integer
            strImportStatus = ""
            WriteImportStatusLog(LocalizationString(10275, ""))
            strLineFromFile = Nothing

            Do
                strLineFromFile = textFile.ReadLine()
                If strLineFromFile Is Nothing Then
                Else

                    strFields = Split(strLineFromFile, vbTab)
                    strFieldTitle = ""
                    intFieldCollectionNumber = 0

                    strFieldTitle = strFields(0)

                    ' A missing, non-numeric or overflowing second field leaves the number at 0,
                    ' which means "assign the next free number" below. CInt rounds decimals, so
                    ' "12.6" gives 13.
                    If UBound(strFields) > 0 Then
                        If IsNumeric(strFields(1)) Then
                            Try
                                intFieldCollectionNumber = CInt(strFields(1))
                            Catch ex As OverflowException
                                intFieldCollectionNumber = 0
                            End Try
                        End If
                    End If

                    ' Lines with an empty title, including blank lines, are skipped without a log
                    ' entry.
                    If strFieldTitle = "" Then
                    Else
                        If Microsoft.VisualBasic.Right(LCase(strFieldTitle), 5) = ", the" Then
                            strFieldTitle = "The " & Microsoft.VisualBasic.Left(strFieldTitle, Len(strFieldTitle) - 5)
                        End If

                        txtSearch.Text = strFieldTitle
                        PerformSearch(False, False)

                        If lstResults.Items.Count > 0 Then
                            ' Unlike folder import, the first search result is always taken; there
                            ' is no exact-match check.
                            lstResults.SelectedIndex = 0
                            If intFieldCollectionNumber <> 0 Then
                                txtCollectionNumber.Text = intFieldCollectionNumber
                                WriteImportStatusLog(LocalizationString(10277, "") & """" & txtLocalTitle.Text & """" & _
                                LocalizationString(10278, "") & """" & strFieldTitle & """" & _
                                LocalizationString(10279, "") & "" & intFieldCollectionNumber)
                            Else
                                ' Nothing is passed to GetNextCollectionNumber; the returned
                                ' number goes into the collection field before AddTitle.
                                txtCollectionNumber.Text = GetNextCollectionNumber(Nothing)
                                WriteImportStatusLog(LocalizationString(10277, "") & """" & txtLocalTitle.Text & """" & _
                                LocalizationString(10278, "") & """" & strFieldTitle & """")
                            End If

                            aryItemDiscs = New ArrayList
                            ' Text-file titles get one disc entry with location type 3 and an
                            ' empty path, unlike the type 1 entry with a path that folder import
                            ' creates.
                            Dim Disc As New DiscListItem(LocalizationString(10582, ""), 3, "", "")
                            aryItemDiscs.Add(Disc)

                            AddTitle()
                        Else
                            WriteImportStatusLog(LocalizationString(10280, "") & """" & strFieldTitle & """" & _
                            LocalizationString(10281, ""))
                        End If
                    End If
                End If

            Loop While Not strLineFromFile Is Nothing
            textFile.Close()

            WriteImportStatusLog(LocalizationString(10276, ""))

            Dim frmImportStatus As New ImportStatus
            frmImportStatus.ShowDialog(Me)
        End If

    End Sub

#End Region

#Region "Download Files from the web"


    ''' <summary>
    ''' Download file from a given URL and save it to a given file name.
    ''' </summary>
    Private Sub DownloadFile(ByVal strUrl As String, ByVal strFileName As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0)
        ' Reads the whole response into memory, then writes it to strFileName, replacing any
        ' existing file. On any failure it closes what is open, waits and calls itself again. It
        ' throws once the attempt number reaches intRetryTimes.
        Dim WebResponse1 As WebResponse = Nothing
        Dim WriteStream As FileStream = Nothing
        Try
            Dim LHttpRequest As HttpWebRequest
            Dim ResponseStream As Stream
            Dim response As Integer
            Dim size As Integer
            Dim file As Byte()
            'Create a new HTTP requestdiv as specific in the given url path
            LHttpRequest = HttpWebRequest.Create(strUrl)
            ' Timeout is in milliseconds, so each attempt waits up to 10 seconds for a response.
            LHttpRequest.Timeout = 10 * 1000
            'Create a response and get the network response stream
            WebResponse1 = LHttpRequest.GetResponse

            'The response stream has retireved will retain in this Stream object's
            'pointer location
            If Not WebResponse1 Is Nothing Then

                ResponseStream = WebResponse1.GetResponseStream
                'We have to break the whole file into small bit to be pass on to
                'the receiver
                ReDim file(100000)
                'Get the buffer size
                size = file.Length
                'Set the iterator to zero
                response = 0
                'We'll keep reading data from response stream if there are
                'the data keep coming
                While size > 0
                    'We attempt to read the represenative portion of data from the stream object
                    Dim thisSize As Integer = ResponseStream.Read(file, response, size)
                    'if the file size is 0 then finished
                    If thisSize = 0 Then Exit While
                    ' response holds the total bytes read so far and is also the write offset for
                    ' the next Read; size is the free space left in the buffer.
                    response += thisSize
                    'We deduct the amount of file size read
                    size -= thisSize
                    If size = 0 Then
                        ' When the buffer is full it doubles: ReDim file(100000) gives 100001
                        ' bytes, and after all of them are filled the new length is 200002 and
                        ' size becomes 100001.
                        ReDim Preserve file(file.Length * 2 - 1)
                        size = file.Length - response
                    End If
                    'If the size still > 0 then repeat the read again
                End While
                'Now we have had the file within our memory, sent it out to client such
                'as write into a hard disk
                'Let's create a file stream and write the file
                'content.
                WriteStream = New FileStream(strFileName, FileMode.Create, FileAccess.Write)
                ' Only the bytes actually received are written, not the spare buffer space.
                WriteStream.Write(file, 0, response)
                'Close all thing, finished.
                ResponseStream.Close()
                WriteStream.Close()
                WebResponse1.Close()
            Else
                Throw New Exception("Could not load data from URL: " & strUrl)
            End If

        Catch ex As Exception
            If Not WriteStream Is Nothing Then WriteStream.Close()
            If Not WebResponse1 Is Nothing Then WebResponse1.Close()
            ' Attempts run from intRetryNumber up to intRetryTimes, so with the defaults, attempts
            ' 0 through 5 are made. The final exception carries only the URL, not the underlying
            ' error.
            If intRetryNumber = intRetryTimes Then
                sbpStatus.Text = ""
                Throw New Exception("Could not download file from URL: " & strUrl)
            Else
                sbpStatus.Text = "Retrying stream download " & intRetryNumber
                ' Lets the form repaint so the retry message appears during the blocking sleep
                ' that follows.
                Application.DoEvents()
                System.Threading.Thread.Sleep(intWaitTime)
                ' The recursive call runs inside this Catch block, so an exception it throws
                ' passes straight to the original caller and is not caught again here.
                DownloadFile(strUrl, strFileName, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If
        End Try

    End Sub

    ''' <summary>
    '''   Download web data.
    ''' </summary>
    ''' <param name="strUrl">The URL to download from.</param>
    '''
    ''' <remarks>
    '''   This function will attempt to download a URL 5 times before throwing an error.
    '''   Each attempt is seperated by a second to allow the internet connection to be 
    '''   reestablished.
    ''' </remarks>
    Private Function DownloadWebDataString(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As String

        ' Works like DownloadFile, but decodes the whole response as UTF-8 text and returns it
        ' instead of writing a file. It uses the same recursive retry and the same final throw.
        Dim WebResponse1 As WebResponse = Nothing
        Try
            Dim LHttpRequest As HttpWebRequest
            Dim ResponseStream As Stream
            Dim reader As StreamReader

            'Create a new HTTP requestdiv as specific in the given url path
            LHttpRequest = HttpWebRequest.Create(strUrl)
            LHttpRequest.Timeout = 10 * 1000

            'Create a response and get the network response stream
            WebResponse1 = LHttpRequest.GetResponse()

            'The response stream has retireved will retain in this Stream object's
            'pointer location
            ResponseStream = WebResponse1.GetResponseStream()

            ' The response is always decoded as UTF-8, whatever character set the server declares.
            Dim encoder As Encoding = System.Text.Encoding.GetEncoding("utf-8")

            reader = New StreamReader(ResponseStream, encoder)

            If Not WebResponse1 Is Nothing Then
                DownloadWebDataString = reader.ReadToEnd()
                reader.Close()
                WebResponse1.Close()
            Else
                Throw New Exception("Could not load data from URL: " & strUrl)
            End If

        Catch ex As Exception
            If Not WebResponse1 Is Nothing Then WebResponse1.Close()
            ' The final exception carries only the URL; the error from the last attempt is
            ' discarded.
            If intRetryNumber = intRetryTimes Then
                sbpStatus.Text = ""
                Throw New Exception("Could not load data from URL: " & strUrl)
            Else
                ' The displayed count is the number of the attempt about to start, one more than
                ' the attempt that just failed.
                sbpStatus.Text = "Retrying connection " & intRetryNumber + 1
                Application.DoEvents()
                System.Threading.Thread.Sleep(intWaitTime)
                ' The result of the successful nested attempt is passed back up through each level
                ' of the recursion.
                DownloadWebDataString = DownloadWebDataString(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If

        End Try

    End Function

#End Region

End Class
