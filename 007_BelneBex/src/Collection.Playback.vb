Imports System.IO
Imports System.Xml


Partial Public Class Collection

    '
    Public Shared Function GetNodeAttribute(ByVal Node As System.Xml.XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String
        ' Returns the attribute's text, or DefaultValue when Node is Nothing or has no attribute
        ' by that name. An attribute that is present but empty returns "", not DefaultValue. Node
        ' must be a kind that carries attributes: Attributes is Nothing for nodes such as text
        ' nodes, and the lookup below would then throw.
        If Not Node Is Nothing Then
            Dim Attribute As XmlAttribute
            ' GetNamedItem matches the exact name, and XML names are case-sensitive, so "Title"
            ' and "title" are different attributes here.
            Attribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)
            If Attribute Is Nothing Then
                GetNodeAttribute = DefaultValue
            Else
                GetNodeAttribute = CType(Attribute.Value, String)
            End If
        Else
            GetNodeAttribute = DefaultValue
        End If
    End Function
    ''' <summary>
    ''' SetNamedItem replaces any attribute of the same name, so repeated calls overwrite rather
    ''' than duplicate. Returns False when Node is Nothing, because the function result is never
    ''' assigned.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef Node As System.Xml.XmlNode, ByVal AttributeName As String, ByVal Value As String) As Boolean
        If Not Node Is Nothing Then
            ' The attribute is created through the node's own OwnerDocument because SetNamedItem
            ' accepts only attributes that belong to the same document as the node.
            Dim Attribute As System.Xml.XmlAttribute = Node.OwnerDocument.CreateAttribute(AttributeName)
            Attribute.Value = Value
            Node.Attributes.SetNamedItem(Attribute)
            SetNodeAttribute = True
        End If
    End Function
    '
    Private Shared Function GetLowerFileType(ByVal strFile As String) As String
        ' InStrRev searches the whole path, not just the file name. A path with no dot at all
        ' gives "". A dot only in a folder name, as in "C:\a.b\file", yields ".b\file".
        If InStrRev(strFile, ".") = 0 Then Return ""
        ' Mid is 1-based, and the length Len - (dot - 1) runs to the end of the string. For
        ' "x.dvr-ms" (length 8, dot at 2) this is Mid(s, 2, 7) = ".dvr-ms".
        Return LCase(Mid(strFile, InStrRev(strFile, "."), Len(strFile) - (InStrRev(strFile, ".") - 1)))
    End Function
    '
    Public Function LoadChangerDisc(ByVal strChangerName As String, ByVal strSlot As String) As String
        ' Returns "" when the changer handler reports success, and otherwise a text for the caller
        ' to show. That text is the handler's LastError, a localized message, or the exception
        ' text from the Catch. Callers can tell success only by the empty result.
        Try
            ' Handlers load lazily on the first call; while the table stays empty, every call
            ' retries the load.
            If hshDVDChangerHandlers.Count = 0 Then LoadDVDChangerHandlers()

            Dim regCurrentUser As Microsoft.Win32.RegistryKey
            Dim regKey As Microsoft.Win32.RegistryKey
            ' The key is opened read-only, which is all that reading the Type value needs.
            regCurrentUser = Microsoft.Win32.Registry.CurrentUser
            ' Changer settings are per user under HKCU, one subkey per changer name.
            regKey = regCurrentUser.OpenSubKey("Software\BelneBex\DVD Changers\" & strChangerName)
            'Open the changer key, if null then the changer hasn't been configured!
            If Not regKey Is Nothing Then

                ' A missing Type value becomes "", and Hashtable lookup of an unknown key yields
                ' Nothing, which falls through to "Handler not found".
                Dim changerType As String = CStr(regKey.GetValue("Type", ""))
                ' The key is closed as soon as Type is read, so it is not held open while the
                ' handler loads the disc.
                regKey.Close()
                WriteLog("Looking for changer handler type: " & changerType)
                Dim handler As Object
                ' Hashtable.Item returns Nothing for a missing key instead of throwing, which lets
                ' the If below handle unknown types.
                handler = hshDVDChangerHandlers.Item(changerType)
                If Not handler Is Nothing Then
                    Dim Result As Integer
                    ' Late-bound call: LoadDisc and LastError are resolved at run time, so a
                    ' handler lacking them fails here and lands in the Catch.
                    Result = handler.LoadDisc(strChangerName, strSlot)
                    ' Only a result of 0 counts as success; any other integer makes the handler's
                    ' LastError the returned text.
                    If Result = 0 Then
                        Return ""
                    Else
                        Return handler.LastError
                    End If
                Else
                    WriteLog("Handler not found")
                    ' This localized text comes back when a changer is configured but its Type
                    ' matches no loaded handler.
                    Return LocalizationString(10580, "", False)
                End If

            Else
                ' This localized text comes back when no registry subkey exists for
                ' strChangerName.
                Return LocalizationString(10581, "", False)
            End If
        Catch ex As Exception
            ' The stack trace is appended to the message, so the returned text can span many
            ' lines.
            Return ex.Message & ex.StackTrace
        End Try
    End Function
    '
    Public Function GetFirstCompatibleVideo(ByVal strFolder As String, ByVal bolExtender As Boolean, ByVal internalPlayer As Boolean, ByVal intensiveRendering As Boolean) As String
        '
        WriteLog("Play Request.")
        '
        If strFolder Is Nothing Then Return "-5"
        ' The result is either a path to play or a status. "-5" means Nothing and "-4" means an
        ' empty folder. Error results are a negative code, a bar, then escaped text: "-2|" for a
        ' missing folder, "-3|" for an exception. "" means nothing playable was found.
        If strFolder = "" Then Return "-4"
        '
        Try
            ' The localized text has "%1" replaced by the folder path before escaping. The numeric
            ' code before the bar is not escaped.
            If Directory.Exists(strFolder) = False Then Return "-2|" & EscapeJavaScript(Replace(LocalizationString(10127, "", False), "%1", strFolder))
            '
            If bolExtender = True Then
                ' Three paths follow. An extender with intensiveRendering scans DVD folders,
                ' playlists and videos. Any other extender returns only the first video. A
                ' non-extender also checks disc images and returns IFO files directly.
                WriteLog("Playback unit is an extender.")
                'Check if extender is Xbox 360
                If intensiveRendering = True Then
                    WriteLog("Playback unit is an Xbox 360 extender.")
                    'Check for an image file
                    Dim strDVDFolder As String
                    ' strDVDFolder stays Nothing when none of the three IFO tests below match, and
                    ' then the ASX check is skipped.
                    strDVDFolder = Nothing
                    ' The tests are tried in order: a VIDEO_TS subfolder, then a folder whose own
                    ' name ends in VIDEO_TS, then any folder holding VIDEO_TS.IFO directly.
                    If File.Exists(strFolder & "\VIDEO_TS\VIDEO_TS.IFO") = True Then
                        strDVDFolder = strFolder & "\VIDEO_TS"
                    ElseIf UCase(Right(UCase(strFolder), 8)) = "VIDEO_TS" And File.Exists(strFolder & "\VIDEO_TS.IFO") = True Then
                        strDVDFolder = strFolder
                    ElseIf File.Exists(strFolder & "\VIDEO_TS.IFO") = True Then
                        strDVDFolder = strFolder
                    End If
                    ' Finding a DVD structure without the ASX does not return the IFO on this
                    ' path. The code goes on to scan the folder's files instead.
                    If Not strDVDFolder Is Nothing Then
                        ' A prepared ASX under Extender-BelneBex takes precedence over every other
                        ' choice for this extender type.
                        If File.Exists(strDVDFolder & "\Extender-BelneBex\belnebex.asx") = True Then
                            'Return playlist!
                            Return strDVDFolder & "\Extender-BelneBex\belnebex.asx"
                        End If
                    End If
                    'Clean up any previous playlist
                    If File.Exists(strFolder & "\belnebex.wpl") Then
                        Try
                            ' A delete failure is swallowed. A belnebex.wpl that could not be
                            ' deleted is then found by the scan below and returned as an existing
                            ' playlist.
                            File.Delete(strFolder & "\belnebex.wpl")
                        Catch ex1 As Exception
                        End Try
                    End If
                    Dim strFiles As String()
                    ' GetFiles lists only files directly in strFolder, not in subfolders, so a
                    ' VIDEO_TS subfolder's contents are never scanned here.
                    strFiles = Directory.GetFiles(strFolder)
                    ' Sorting fixes playback order by full path, e.g. "Movie 1.avi" plays before
                    ' "Movie 2.avi". The order is by string comparison, so "part10" sorts before
                    ' "part2".
                    Array.Sort(strFiles)
                    For Each strFile As String In strFiles
                        ' Takes everything from the last dot on, lowercased. For "D:\M\a.AVI"
                        ' (length 10, dot at 7) this is Mid(s, 7, 4) = ".avi".
                        Dim fileType As String = GetLowerFileType(strFile)
                        ' An existing playlist in the folder wins over building one from the video
                        ' files.
                        If fileType = ".m3u" Or fileType = ".wpl" Then
                            ' The first .m3u or .wpl in sorted order is returned, even if video
                            ' files are also present.
                            Return strFile
                        End If
                    Next

                    'support for multiple files
                    Dim w As StreamWriter
                    Dim playlistBody As String
                    Dim playlistTemplate As String
                    Dim playlistTrackTemplate As String
                    Dim intTracks As Integer
                    intTracks = 0
                    playlistBody = ""
                    ' {0} in the track template receives one escaped path. {0} and {1} in the
                    ' playlist template receive the title and the joined track elements.
                    playlistTrackTemplate = "<media src=""{0}""/>"
                    playlistTemplate = "<?wpl version=""1.0""?>" _
                        & "<smil>" _
                        & "<head>" _
                        & "<title>{0}</title>" _
                        & "</head>" _
                        & "<body>" _
                        & "<seq>" _
                        & "{1}" _
                        & "</seq>" _
                        & "</body>" _
                        & "</smil>"
                    For Each strFile As String In strFiles
                        Dim fileType As String = GetLowerFileType(strFile)
                        ' .dvr-ms and .dvr are accepted by name whatever GetPerceivedType says for
                        ' them. Every other extension depends on GetPerceivedType returning
                        ' "Video".
                        If fileType = ".dvr-ms" Or fileType = ".dvr" Or GetPerceivedType(fileType) = "Video" Then
                            intTracks += 1
                            ' Paths are XML-escaped so characters such as & or < in file names
                            ' keep the WPL well-formed.
                            playlistBody = playlistBody & String.Format(playlistTrackTemplate, System.Security.SecurityElement.Escape(strFile))
                        End If
                    Next
                    ' A playlist is written only for two or more videos; a single video falls
                    ' through and is returned directly below.
                    If intTracks > 1 Then
                        Dim strPlayList As String
                        strPlayList = strFolder & "\belnebex.wpl"
                        ' StreamWriter(path) creates the file or overwrites an existing one.
                        w = New StreamWriter(strPlayList)
                        ' The body and title are passed as format arguments, not as the format
                        ' string itself, so braces in file names cannot break the formatting.
                        w.Write(playlistTemplate, "BelneBex Playlist", playlistBody)
                        w.Close()
                        ' The generated file is hidden so it does not appear alongside the movie
                        ' files; it is rebuilt on every call because it is deleted first.
                        File.SetAttributes(strPlayList, FileAttributes.Hidden)
                        Return strPlayList
                    End If

                    ' Reached with zero or one video. With one, this loop returns it; with zero,
                    ' it falls out to Return "".
                    Dim filetypeTemp As String
                    For Each strFile As String In strFiles
                        filetypeTemp = GetLowerFileType(strFile)
                        If filetypeTemp = ".dvr-ms" Or filetypeTemp = ".dvr" Then
                            Return strFile
                        ElseIf GetPerceivedType(filetypeTemp) = "Video" Then
                            Return strFile
                        End If
                    Next
                Else
                    ' This path also skips the .m3u/.wpl scan and writes no playlist, so the
                    ' previous belnebex.wpl is left untouched.
                    WriteLog("Playback unit is a set-top box extender.")
                    'Extenders aren't too powerful
                    'Just return the first video file
                    Dim strFiles As String()
                    ' This branch skips DVD folders, playlists and disc images entirely and
                    ' returns only the first video by sorted name.
                    strFiles = Directory.GetFiles(strFolder)
                    ' Sorting makes the "first" video the lowest full path by string order.
                    Array.Sort(strFiles)
                    For Each strFile As String In strFiles
                        Dim fileType As String = GetLowerFileType(strFile)
                        If fileType = ".dvr-ms" Or fileType = ".dvr" Then
                            WriteLog("Found a compatible file, returning: " & strFile)
                            Return strFile
                        ElseIf GetPerceivedType(fileType) = "Video" Then
                            WriteLog("Found a compatible file, returning: " & strFile)
                            Return strFile
                        End If
                    Next
                End If
            Else
                'Check for an image file
                If File.Exists(strFolder & "\VIDEO_TS\VIDEO_TS.IFO") = True Then
                    Dim strDVDFolder As String
                    strDVDFolder = strFolder & "\VIDEO_TS"
                    'UDF fix
                    If (strDVDFolder.StartsWith("\\")) And internalPlayer Then strDVDFolder = strDVDFolder.Remove(0, 2)
                    Return strDVDFolder & "\VIDEO_TS.IFO"
                ElseIf UCase(Right(UCase(strFolder), 8)) = "VIDEO_TS" And File.Exists(strFolder & "\VIDEO_TS.IFO") = True Then
                    'UDF fix
                    If (strFolder.StartsWith("\\")) And internalPlayer Then strFolder = strFolder.Remove(0, 2)
                    ' This test comes before the next one so that a folder already named VIDEO_TS
                    ' is handled first. Both return strFolder & "\VIDEO_TS.IFO".
                    Return strFolder & "\VIDEO_TS.IFO"
                ElseIf File.Exists(strFolder & "\VIDEO_TS.IFO") = True Then
                    'UDF fix
                    If (strFolder.StartsWith("\\")) And internalPlayer Then strFolder = strFolder.Remove(0, 2)
                    Return strFolder & "\VIDEO_TS.IFO"
                End If
                '
                If File.Exists(strFolder & "\belnebex.wpl") Then
                    Try
                        ' The old generated playlist is removed before the scan so it is not
                        ' picked up as a user playlist by the loop below.
                        File.Delete(strFolder & "\belnebex.wpl")
                    Catch ex1 As Exception
                    End Try
                End If
                '
                Dim strFiles As String()
                ' The same sorted top-level listing feeds all four scans below: playlists,
                ' multi-video playlist, images, single video.
                strFiles = Directory.GetFiles(strFolder)
                Array.Sort(strFiles)
                '
                For Each strFile As String In strFiles
                    Dim fileType As String = GetLowerFileType(strFile)
                    ' An existing .m3u or .wpl wins over DVD images and videos alike.
                    If fileType = ".m3u" Or fileType = ".wpl" Then
                        Return strFile
                    End If
                Next
                '
                'support for multiple files
                Dim w As StreamWriter
                Dim playlistBody As String
                Dim playlistTemplate As String
                Dim playlistTrackTemplate As String
                Dim intTracks As Integer
                intTracks = 0
                playlistBody = ""
                playlistTrackTemplate = "<media src=""{0}""/>"
                playlistTemplate = "<?wpl version=""1.0""?>" _
                    & "<smil>" _
                    & "<head>" _
                    & "<title>{0}</title>" _
                    & "</head>" _
                    & "<body>" _
                    & "<seq>" _
                    & "{1}" _
                    & "</seq>" _
                    & "</body>" _
                    & "</smil>"
                '
                For Each strFile As String In strFiles
                    Dim fileType As String = GetLowerFileType(strFile)
                    ' The track test matches the extender path exactly, so both paths build
                    ' identical playlists from the same folder.
                    If fileType = ".dvr-ms" Or fileType = ".dvr" Or GetPerceivedType(fileType) = "Video" Then
                        intTracks += 1
                        playlistBody = playlistBody & String.Format(playlistTrackTemplate, System.Security.SecurityElement.Escape(strFile))
                    End If
                Next
                ' Two or more videos make a playlist, and that happens before the disc image
                ' check, so a folder with several videos and an image plays the videos.
                If intTracks > 1 Then
                    Dim strPlayList As String
                    strPlayList = strFolder & "\belnebex.wpl"
                    w = New StreamWriter(strPlayList)
                    w.Write(playlistTemplate, "BelneBex Playlist", playlistBody)
                    w.Close()
                    ' Hidden is set after writing and closing the file, so the writer never opens
                    ' a file that is already hidden.
                    File.SetAttributes(strPlayList, FileAttributes.Hidden)
                    Return strPlayList
                End If
                '
                'check for images
                For Each strFile As String In strFiles
                    Dim fileType As String = GetLowerFileType(strFile)
                    If fileType = ".img" Or fileType = ".cue" _
                    Or fileType = ".iso" Or fileType = ".bwt" _
                    Or fileType = ".cdi" Or fileType = ".b5t" _
                    Or fileType = ".ccd" Or fileType = ".mds" _
                    Or fileType = ".nrg" Or fileType = ".pdi" _
                    Then
                        Return strFile
                    End If
                Next

                ' Last fallback: the first .dvr-ms, .dvr or perceived video in sorted order. This
                ' is the single video when exactly one exists.
                Dim filetypeTemp As String
                For Each strFile As String In strFiles
                    filetypeTemp = GetLowerFileType(strFile)
                    If filetypeTemp = ".dvr-ms" Or filetypeTemp = ".dvr" Then
                        Return strFile
                    ElseIf GetPerceivedType(filetypeTemp) = "Video" Then
                        Return strFile
                    End If
                Next
            End If
            ' Reached when no playable file matched; callers get "" rather than an error code.
            Return ""
        Catch ex As Exception
            ' Only the localized text is escaped. ex.Message is appended after escaping, separated
            ' by a space.
            Return "-3|" & EscapeJavaScript(LocalizationString(10128, "", False)) & " " & ex.Message
        End Try
    End Function
    '
    Public Sub RegisterPlayback()
        ' Writes under HKLM, which needs rights to open Media Center for writing. There is no Try
        ' here, so registry exceptions reach the caller.
        Dim regHKLM As Microsoft.Win32.RegistryKey
        Dim regMediaCenter As Microsoft.Win32.RegistryKey
        Dim regAutoPlayHandlers As Microsoft.Win32.RegistryKey
        Dim regEventHandlers As Microsoft.Win32.RegistryKey
        Dim regHandlers As Microsoft.Win32.RegistryKey
        regHKLM = Microsoft.Win32.Registry.LocalMachine
        ' Media Center itself is opened, never created. If it is absent, nothing at all is
        ' registered.
        regMediaCenter = regHKLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center", True)
        If Not regMediaCenter Is Nothing Then
            regAutoPlayHandlers = regMediaCenter.OpenSubKey("AutoPlayHandlers", True)
            If regAutoPlayHandlers Is Nothing Then
                ' CreateSubKey is used only when OpenSubKey returned Nothing. The same
                ' open-or-create step repeats for every level below.
                regAutoPlayHandlers = regMediaCenter.CreateSubKey("AutoPlayHandlers")
            End If
            If Not regAutoPlayHandlers Is Nothing Then
                regEventHandlers = regAutoPlayHandlers.OpenSubKey("EventHandlers", True)
                If regEventHandlers Is Nothing Then
                    regEventHandlers = regAutoPlayHandlers.CreateSubKey("EventHandlers")
                End If
                If Not regEventHandlers Is Nothing Then
                    Dim regDVDHandler As Microsoft.Win32.RegistryKey
                    ' The same empty "BelneBex" value is written under three arrival events: DVD,
                    ' VCD and SVCD.
                    regDVDHandler = regEventHandlers.OpenSubKey("PlayDVDMovieOnArrival", True)
                    If regDVDHandler Is Nothing Then
                        regDVDHandler = regEventHandlers.CreateSubKey("PlayDVDMovieOnArrival")
                    End If
                    If Not regDVDHandler Is Nothing Then
                        ' An empty named value "BelneBex" under each arrival event links that
                        ' event to the Handlers\BelneBex entry.
                        regDVDHandler.SetValue("BelneBex", "")
                    End If
                    Dim regCDHandler As Microsoft.Win32.RegistryKey
                    regCDHandler = regEventHandlers.OpenSubKey("PlayVCDMovieOnArrival", True)
                    If regCDHandler Is Nothing Then
                        regCDHandler = regEventHandlers.CreateSubKey("PlayVCDMovieOnArrival")
                    End If
                    If Not regCDHandler Is Nothing Then
                        regCDHandler.SetValue("BelneBex", "")
                    End If
                    Dim regVideoFilesHandler As Microsoft.Win32.RegistryKey
                    ' Despite the variable name, this handles the PlaySVCDMovieOnArrival event.
                    regVideoFilesHandler = regEventHandlers.OpenSubKey("PlaySVCDMovieOnArrival", True)
                    If regVideoFilesHandler Is Nothing Then
                        regVideoFilesHandler = regEventHandlers.CreateSubKey("PlaySVCDMovieOnArrival")
                    End If
                    If Not regVideoFilesHandler Is Nothing Then
                        regVideoFilesHandler.SetValue("BelneBex", "")
                    End If
                End If
                ' Handlers is set up even when EventHandlers could not be opened or created,
                ' because this block sits outside that check.
                regHandlers = regAutoPlayHandlers.OpenSubKey("Handlers", True)
                If regHandlers Is Nothing Then
                    regHandlers = regAutoPlayHandlers.CreateSubKey("Handlers")
                End If
                If Not regHandlers Is Nothing Then
                    Dim regMyTvApp As Microsoft.Win32.RegistryKey
                    regMyTvApp = regHandlers.OpenSubKey("BelneBex", True)
                    If regMyTvApp Is Nothing Then
                        ' The handler key holds the menu text (Action) and the MCL file that Media
                        ' Center launches (InvokeMCL).
                        regMyTvApp = regHandlers.CreateSubKey("BelneBex")
                    End If
                    If Not regMyTvApp Is Nothing Then
                        ' The Action text is localized when registration runs, so it keeps that
                        ' language until registration runs again.
                        regMyTvApp.SetValue("Action", LocalizationString(10224, "", False))
                        ' No separator is added, so the MCL name is joined directly to whatever
                        ' GetInstallPath returns.
                        regMyTvApp.SetValue("InvokeMCL", GetInstallPath() & "belnebex.mcl")
                    End If
                End If
            End If
        End If

    End Sub
    '
    Public Sub UnregisterPlayback()
        Dim regHKLM As Microsoft.Win32.RegistryKey
        Dim regMediaCenter As Microsoft.Win32.RegistryKey
        Dim regAutoPlayHandlers As Microsoft.Win32.RegistryKey
        Dim regEventHandlers As Microsoft.Win32.RegistryKey
        Dim regHandlers As Microsoft.Win32.RegistryKey
        ' The whole removal is wrapped in a Try, so a missing or inaccessible key ends the method
        ' quietly. It can therefore run when nothing is registered.
        Try
            '
            'remove Playback
            regHKLM = Microsoft.Win32.Registry.LocalMachine
            ' Media Center is opened read-only. Each child is opened writable by its own call, and
            ' only those children are changed.
            regMediaCenter = regHKLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")
            If Not regMediaCenter Is Nothing Then
                regAutoPlayHandlers = regMediaCenter.OpenSubKey("AutoPlayHandlers", True)
                If Not regAutoPlayHandlers Is Nothing Then
                    regEventHandlers = regAutoPlayHandlers.OpenSubKey("EventHandlers", True)
                    If Not regEventHandlers Is Nothing Then
                        Dim regDVDHandler As Microsoft.Win32.RegistryKey
                        regDVDHandler = regEventHandlers.OpenSubKey("PlayDVDMovieOnArrival", True)
                        If Not regDVDHandler Is Nothing Then
                            Try
                                ' DeleteValue throws when the value is absent. Each deletion has
                                ' its own Try, so one missing value does not stop the others.
                                regDVDHandler.DeleteValue("BelneBex")
                            Catch ex As Exception
                            End Try
                        End If
                        Dim regCDHandler As Microsoft.Win32.RegistryKey
                        regCDHandler = regEventHandlers.OpenSubKey("PlayVCDMovieOnArrival", True)
                        If Not regCDHandler Is Nothing Then
                            Try
                                regCDHandler.DeleteValue("BelneBex")
                            Catch ex As Exception
                            End Try
                        End If
                        Dim regVideoFilesHandler As Microsoft.Win32.RegistryKey
                        regVideoFilesHandler = regEventHandlers.OpenSubKey("PlaySVCDMovieOnArrival", True)
                        If Not regVideoFilesHandler Is Nothing Then
                            Try
                                regVideoFilesHandler.DeleteValue("BelneBex")
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    ' Removing the handler key does not depend on the event values being found,
                    ' since this runs outside the EventHandlers check.
                    regHandlers = regAutoPlayHandlers.OpenSubKey("Handlers", True)
                    If Not regHandlers Is Nothing Then
                        Dim regMyTvApp As Microsoft.Win32.RegistryKey
                        regMyTvApp = regHandlers.OpenSubKey("BelneBex", True)
                        If Not regMyTvApp Is Nothing Then
                            Try
                                ' The open handle is closed before its key is deleted.
                                ' DeleteSubKey fails if the key has subkeys, and that failure is
                                ' swallowed.
                                regMyTvApp.Close()
                                regHandlers.DeleteSubKey("BelneBex")
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    '
    Public Sub RegisterCopy()
        ' Mirrors RegisterPlayback but touches only the DVD arrival event. It writes the separate
        ' "BelneBexCopy" name, so copy and playback entries can sit under the same event key
        ' together.
        Dim regHKLM As Microsoft.Win32.RegistryKey
        Dim regMediaCenter As Microsoft.Win32.RegistryKey
        Dim regAutoPlayHandlers As Microsoft.Win32.RegistryKey
        Dim regEventHandlers As Microsoft.Win32.RegistryKey
        Dim regHandlers As Microsoft.Win32.RegistryKey
        regHKLM = Microsoft.Win32.Registry.LocalMachine
        regMediaCenter = regHKLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center", True)
        If Not regMediaCenter Is Nothing Then
            regAutoPlayHandlers = regMediaCenter.OpenSubKey("AutoPlayHandlers", True)
            If regAutoPlayHandlers Is Nothing Then
                regAutoPlayHandlers = regMediaCenter.CreateSubKey("AutoPlayHandlers")
            End If
            If Not regAutoPlayHandlers Is Nothing Then
                regEventHandlers = regAutoPlayHandlers.OpenSubKey("EventHandlers", True)
                If regEventHandlers Is Nothing Then
                    regEventHandlers = regAutoPlayHandlers.CreateSubKey("EventHandlers")
                End If
                If Not regEventHandlers Is Nothing Then
                    Dim regDVDHandler As Microsoft.Win32.RegistryKey
                    regDVDHandler = regEventHandlers.OpenSubKey("PlayDVDMovieOnArrival", True)
                    If regDVDHandler Is Nothing Then
                        regDVDHandler = regEventHandlers.CreateSubKey("PlayDVDMovieOnArrival")
                    End If
                    If Not regDVDHandler Is Nothing Then
                        ' The empty value name "BelneBexCopy" links this event to the
                        ' Handlers\BelneBexCopy key created below.
                        regDVDHandler.SetValue("BelneBexCopy", "")
                    End If
                End If
                regHandlers = regAutoPlayHandlers.OpenSubKey("Handlers", True)
                If regHandlers Is Nothing Then
                    regHandlers = regAutoPlayHandlers.CreateSubKey("Handlers")
                End If
                If Not regHandlers Is Nothing Then
                    Dim regMyTvApp As Microsoft.Win32.RegistryKey
                    regMyTvApp = regHandlers.OpenSubKey("BelneBexCopy", True)
                    If regMyTvApp Is Nothing Then
                        regMyTvApp = regHandlers.CreateSubKey("BelneBexCopy")
                    End If
                    If Not regMyTvApp Is Nothing Then
                        regMyTvApp.SetValue("Action", LocalizationString(10401, "", False))
                        ' The MCL name is joined directly to GetInstallPath's result, as in
                        ' RegisterPlayback.
                        regMyTvApp.SetValue("InvokeMCL", GetInstallPath() & "copydvd.mcl")
                    End If
                End If
            End If
        End If

    End Sub
    '
    Public Sub UnregisterCopy()
        ' Unlike UnregisterPlayback there is no outer Try, so an exception from opening these keys
        ' reaches the caller.
        Dim regHKLM As Microsoft.Win32.RegistryKey
        Dim regMediaCenter As Microsoft.Win32.RegistryKey
        Dim regAutoPlayHandlers As Microsoft.Win32.RegistryKey
        Dim regEventHandlers As Microsoft.Win32.RegistryKey
        Dim regHandlers As Microsoft.Win32.RegistryKey
        '
        'remove DVD Copy option
        regHKLM = Microsoft.Win32.Registry.LocalMachine
        regMediaCenter = regHKLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")
        If Not regMediaCenter Is Nothing Then
            regAutoPlayHandlers = regMediaCenter.OpenSubKey("AutoPlayHandlers", True)
            If Not regAutoPlayHandlers Is Nothing Then
                regEventHandlers = regAutoPlayHandlers.OpenSubKey("EventHandlers", True)
                If Not regEventHandlers Is Nothing Then
                    Dim regDVDHandler As Microsoft.Win32.RegistryKey
                    regDVDHandler = regEventHandlers.OpenSubKey("PlayDVDMovieOnArrival", True)
                    If Not regDVDHandler Is Nothing Then
                        Try
                            ' A missing value is swallowed here, and the handler key removal below
                            ' still runs.
                            regDVDHandler.DeleteValue("BelneBexCopy")
                        Catch ex As Exception
                        End Try
                    End If
                End If
                regHandlers = regAutoPlayHandlers.OpenSubKey("Handlers", True)
                If Not regHandlers Is Nothing Then
                    Dim regMyTvApp As Microsoft.Win32.RegistryKey
                    regMyTvApp = regHandlers.OpenSubKey("BelneBexCopy", True)
                    If Not regMyTvApp Is Nothing Then
                        Try
                            ' Values are removed before the key. If either value is missing, the
                            ' rest of this block is skipped by the Catch and the key stays.
                            regMyTvApp.DeleteValue("Action")
                            regMyTvApp.DeleteValue("InvokeMCL")
                            regMyTvApp.Close()
                            regHandlers.DeleteSubKey("BelneBexCopy")
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If

    End Sub
    '
    ' Is copy DVD enabled
    '
    Public Function CheckCopy() As Boolean
        ' Reports copy as enabled only by the existence of the Handlers\BelneBexCopy key. The
        ' event value under PlayDVDMovieOnArrival is not checked.
        Dim regHKLM As Microsoft.Win32.RegistryKey
        Dim regMediaCenter As Microsoft.Win32.RegistryKey
        Dim regAutoPlayHandlers As Microsoft.Win32.RegistryKey
        Dim regHandlers As Microsoft.Win32.RegistryKey
        '
        WriteLog("CheckCopy")
        regHKLM = Microsoft.Win32.Registry.LocalMachine
        ' Every level is opened read-only, so this check needs no write access to HKLM.
        regMediaCenter = regHKLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")
        If Not regMediaCenter Is Nothing Then
            regAutoPlayHandlers = regMediaCenter.OpenSubKey("AutoPlayHandlers")
            If Not regAutoPlayHandlers Is Nothing Then
                regHandlers = regAutoPlayHandlers.OpenSubKey("Handlers")
                If Not regHandlers Is Nothing Then
                    Dim regMyTvApp As Microsoft.Win32.RegistryKey
                    regMyTvApp = regHandlers.OpenSubKey("BelneBexCopy")
                    If Not regMyTvApp Is Nothing Then
                        'Key Exists - continue
                        WriteLog("CheckCopy - Return True")
                        ' Each missing level logs its own message before falling through, so the
                        ' log shows where the chain stopped.
                        Return True
                    Else
                        WriteLog("CheckCopy - BelneBexCopy Key Missing")
                    End If
                Else
                    WriteLog("CheckCopy - Handlers Key Missing")
                End If
            Else
                WriteLog("CheckCopy - AutoPlay Key Missing")
            End If
        Else
            WriteLog("CheckCopy - Media Center Key Missing")
        End If
        'Key does not exist (or failure) - Exit False
        WriteLog("CheckCopy - Return False")
        ' Any missing level leads here. No exception handling is present, so a registry access
        ' error propagates instead of returning False.
        Return False
    End Function

End Class
