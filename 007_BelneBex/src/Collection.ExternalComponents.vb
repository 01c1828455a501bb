' Integrates a movie collection with Windows Media Center and with outside tools. It writes,
' removes and checks a Start Menu entry under the machine-wide Media Center Extensibility registry
' keys, and reads per-user Media Center settings. The external player and the image mounter run on
' background threads. Their inputs travel through shared fields that the public entry points fill
' before starting a thread, and a shared flag tells the player thread when to stop polling. Search
' counts come either from the Jet database or from web-service XML, which is cached in xmlTrailers
' and xmlStreams between calls.
Imports ADODB
Imports Microsoft.Win32
Imports System.IO
Imports System.Globalization
Imports System.Management
Imports System.Xml

Partial Public Class Collection

#Region "Context Menu Handling"

#End Region

#Region "START MENU "

    ''' <summary>
    ''' Builds the Extensibility key chain one level at a time: each level is opened writable and
    ''' created only if absent. Running it again opens the existing GUID keys through CreateSubKey
    ''' and overwrites their values, so repeated calls leave one entry. Any registry failure, such
    ''' as missing write rights to HKEY_LOCAL_MACHINE, is only logged.
    ''' </summary>
    Public Sub RegisterStartMenuLink()

        Try

            ' The title, subtitle and both descriptions all use this one localized string.
            Dim strMediaCenter As String = Common.LocalizationString(99998, "", False)

            Dim rkMachine As RegistryKey = Registry.LocalMachine
            Dim rkMediaCenter As RegistryKey = rkMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center", True)

            If Not rkMediaCenter Is Nothing Then

                Dim rkExtensibility As RegistryKey = rkMediaCenter.OpenSubKey("Extensibility", True)

                If rkExtensibility Is Nothing Then
                    rkExtensibility = rkMediaCenter.CreateSubKey("Extensibility")
                End If

                If Not rkExtensibility Is Nothing Then

                    Dim rkApplications As RegistryKey = rkExtensibility.OpenSubKey("Applications", True)

                    If rkApplications Is Nothing Then
                        rkApplications = rkExtensibility.CreateSubKey("Applications")
                    End If

                    Dim rkCategories As RegistryKey = rkExtensibility.OpenSubKey("Categories", True)

                    If rkCategories Is Nothing Then
                        rkCategories = rkExtensibility.CreateSubKey("Categories")
                    End If

                    Dim rkStartMenu As RegistryKey = Nothing

                    If Not rkCategories Is Nothing Then
                        rkStartMenu = rkCategories.OpenSubKey("Start Menu", True)

                        If rkStartMenu Is Nothing Then
                            rkStartMenu = rkCategories.CreateSubKey("Start Menu")
                        End If
                    End If

                    'Ensure that subkeys have been created before proceeding
                    If Not rkApplications Is Nothing And Not rkStartMenu Is Nothing Then

                        'Create {efaec6d1-c426-4be7-8882-c6d807304cdb} key
                        Dim rkBelneBex As RegistryKey = rkApplications.CreateSubKey("{efaec6d1-c426-4be7-8882-c6d807304cdb}")

                        rkBelneBex.SetValue("Title", strMediaCenter)

                        rkBelneBex.SetValue("Description", strMediaCenter)

                        rkBelneBex.SetValue("CompanyName", "Example Media Software")

                        'Create MCML file under {b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d} key

                        Dim rkMCML As RegistryKey = rkStartMenu.CreateSubKey("{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}")

                        rkMCML.SetValue("AppId", "{efaec6d1-c426-4be7-8882-c6d807304cdb}")

                        rkMCML.SetValue("Title", strMediaCenter)

                        rkMCML.SetValue("Subtitle", strMediaCenter)

                        rkMCML.SetValue("Description", strMediaCenter)

                        ' GetInstallPath is concatenated directly with the file name, so it must
                        ' already end with a path separator for movies.htm and the image to
                        ' resolve.
                        rkMCML.SetValue("Url", GetInstallPath() & "movies.htm")

                        rkMCML.SetValue("ThumbnailUrl", GetInstallPath() & "belnebex.png")

                        rkMCML.SetValue("ImageUrl", GetInstallPath() & "belnebex.png")

                        rkMCML.SetValue("BackgroundColor", "RGB(15,74,150)")

                        rkMCML.SetValue("TimeStamp", &H86F4354, RegistryValueKind.DWord)

                    End If

                End If

            End If

        Catch ex As Exception
            WriteLog("Registrer start menu link failed: " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Walks the same key chain as the registration and then deletes both GUID keys. Each delete
    ''' has its own Try, so a key that is already absent does not stop the other from being removed.
    ''' Outer failures are logged and otherwise ignored.
    ''' </summary>
    Public Sub UnregisterStartMenuLink()

        Try

            Dim rkMachine As RegistryKey = Registry.LocalMachine
            Dim rkMediaCenter As RegistryKey = rkMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")

            If Not rkMediaCenter Is Nothing Then

                Dim rkExtensibility As RegistryKey = rkMediaCenter.OpenSubKey("Extensibility", True)

                If rkExtensibility Is Nothing Then
                    rkExtensibility = rkMediaCenter.CreateSubKey("Extensibility")
                End If

                If Not rkExtensibility Is Nothing Then

                    Dim rkApplications As RegistryKey = rkExtensibility.OpenSubKey("Applications", True)

                    If rkApplications Is Nothing Then
                        rkApplications = rkExtensibility.CreateSubKey("Applications")
                    End If

                    Dim rkCategories As RegistryKey = rkExtensibility.OpenSubKey("Categories", True)

                    If rkCategories Is Nothing Then
                        rkCategories = rkExtensibility.CreateSubKey("Categories")
                    End If

                    Dim rkStartMenu As RegistryKey = Nothing

                    If Not rkCategories Is Nothing Then
                        rkStartMenu = rkCategories.OpenSubKey("Start Menu", True)

                        If rkStartMenu Is Nothing Then
                            rkStartMenu = rkCategories.CreateSubKey("Start Menu")
                        End If
                    End If

                    'Ensure that subkeys have been created before proceeding
                    If Not rkApplications Is Nothing And Not rkStartMenu Is Nothing Then

                        'Delete {efaec6d1-c426-4be7-8882-c6d807304cdb} key
                        Try
                            rkApplications.DeleteSubKey("{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                        Catch ex As Exception
                        End Try

                        'Delete {b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d} key
                        Try
                            rkStartMenu.DeleteSubKey("{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}")
                        Catch ex As Exception
                        End Try

                    End If

                End If

            End If

        Catch ex As Exception
            WriteLog("Unregistrer start menu link failed: " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Answers True only when the application GUID key exists under Applications. The Start Menu
    ''' entry itself is not examined. The first missing level on the path is logged, and every other
    ''' outcome, exceptions included, falls through to False.
    ''' </summary>
    Public Function CheckStartMenuLink() As Boolean

        WriteLog("CheckStartMenuLink")

        Try

            Dim rkMachine As RegistryKey = Registry.LocalMachine
            Dim rkMediaCenter As RegistryKey = rkMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")

            If Not rkMediaCenter Is Nothing Then

                Dim rkExtensibility As RegistryKey = rkMediaCenter.OpenSubKey("Extensibility")

                If rkExtensibility Is Nothing Then
                    rkExtensibility = rkMediaCenter.CreateSubKey("Extensibility")
                End If

                If Not rkExtensibility Is Nothing Then

                    Dim rkApplications As RegistryKey = rkExtensibility.OpenSubKey("Applications")
                    If Not rkApplications Is Nothing Then

                        Dim rkCategories As RegistryKey = rkExtensibility.OpenSubKey("Categories")
                        If Not rkCategories Is Nothing Then

                            Dim rkStartMenu As RegistryKey = rkCategories.OpenSubKey("Start Menu")
                            If Not rkStartMenu Is Nothing Then

                                'Check {efaec6d1-c426-4be7-8882-c6d807304cdb} key
                                Dim rkBelneBex As RegistryKey = rkApplications.OpenSubKey("{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                                ' Example: a system where Applications exists but the GUID key was
                                ' deleted logs "BelneBex Guid Key Missing" and then "Return
                                ' False".
                                If Not rkBelneBex Is Nothing Then
                                    WriteLog("CheckStartMenuLink - Return True")
                                    Return True
                                Else
                                    WriteLog("CheckStartMenuLink - BelneBex Guid Key Missing")
                                End If
                            Else
                                WriteLog("CheckStartMenuLink - Start Menu Key Missing")
                            End If
                        Else
                            WriteLog("CheckStartMenuLink - Categories Key Missing")
                        End If
                    Else
                        WriteLog("CheckStartMenuLink - Applications Key Missing")
                    End If
                Else
                    WriteLog("CheckStartMenuLink - Extensibility Key Missing")
                End If
            Else
                WriteLog("CheckStartMenuLink - Media Center Key Missing")
            End If

        Catch ex As Exception
            WriteLog("CheckStartMenuLink - Exception")
        End Try


        WriteLog("CheckStartMenuLink - Return False")
        Return False

    End Function

    ''' <summary>
    ''' Reads soundEffectsEnabled from the per-user Media Center settings. A stored "1" gives True,
    ''' and any other value or a missing value gives False. When the settings key itself is absent,
    ''' the default is True. Because the declared type is String, callers receive the text "True" or
    ''' "False".
    ''' </summary>
    Public Function ButtonSoundsEnabled() As String

        Dim rkCurUser As RegistryKey = Registry.CurrentUser
        Dim rkSettings As RegistryKey = rkCurUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\Settings\MCE.PerUserSettings")

        If Not rkSettings Is Nothing Then

            Dim strValue As String = CType(rkSettings.GetValue("soundEffectsEnabled"), String)

            If strValue = "1" Then
                Return True
            Else
                Return False
            End If

        Else

            ' No per-user settings key means sounds are treated as on.
            Return True

        End If

    End Function

    ''' <summary>
    ''' Same lookup as ButtonSoundsEnabled, but for enableAlwaysOnTop, and a missing settings key
    ''' defaults to False rather than True. The result is returned as the text "True" or "False".
    ''' </summary>
    Public Function AlwaysOnTopEnabled() As String

        Dim rkCurUser As RegistryKey = Registry.CurrentUser
        Dim rkSettings As RegistryKey = rkCurUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\Settings\MCE.PerUserSettings")

        If Not rkSettings Is Nothing Then

            Dim strValue As String = CType(rkSettings.GetValue("enableAlwaysOnTop"), String)

            If strValue = "1" Then
                Return True
            Else
                Return False
            End If

        Else

            Return False

        End If

    End Function

#End Region

#Region " LAUNCH EXTERNAL COMPONENTS "

    ''' <summary>
    ''' Returns an empty string once the player thread has started, or a localized error message
    ''' when the configured player executable does not exist. The player's result is never reported
    ''' back here.
    ''' </summary>
    Public Function StartExternalPlayer(ByVal strFilename As String) As String

        ' Path and arguments are kept in shared fields because ExternalPlayerThread is Shared,
        ' takes no parameters, and reads them from there.
        strExternalPlayerPath = GetUserConfiguration("ExternalPlayerPath", "", "")
        strExternalPlayerParms = GetUserConfiguration("ExternalPlayerParms", "", "")

        ' The configured arguments are a format string in which {0} becomes the quoted file name.
        ' Example: "/play {0}" with C:\Movies\a b.avi becomes /play "C:\Movies\a b.avi".
        strExternalPlayerParms = String.Format(strExternalPlayerParms, """" & strFilename & """")

        If System.IO.File.Exists(strExternalPlayerPath) Then

            ' The flag is reset before the thread starts, otherwise a True left over from an
            ' earlier run would end the new thread's polling loop at once.
            bolExternalPlayerExited = False
            Dim ThreadMount As New System.Threading.Thread(AddressOf ExternalPlayerThread)
            ThreadMount.Name = "ExecuteExternalPlayer " & strExternalPlayerParms
            ThreadMount.Start()

            Return ""

        Else

            WriteLog("External player path not configured.")

            Return LocalizationString(10231, "", False)

        End If

    End Function

    ''' <summary>
    ''' Stores the file in the shared strMountFile and starts the mount thread. The empty-string
    ''' result only means the thread was started. The Catch sees failures of starting the thread,
    ''' not of the mounter itself, which the thread logs.
    ''' </summary>
    Public Function MountISOFile(ByVal strFilename As String) As String

        strImageMounterPath = GetUserConfiguration("Path", "ImageMounter", "")

        If System.IO.File.Exists(strImageMounterPath) Then

            Try

                strMountFile = strFilename

                MountImage()

                Return ""

            Catch ex As Exception

                WriteLog("Mounting image ended in an exception: " & ex.Message & ex.StackTrace)

                Return ex.Message

            End Try

        Else

            WriteLog("Image mounter not found at specified path.")

            Return LocalizationString(10129, "", False)

        End If

    End Function

#End Region

    ''' <summary>
    ''' Writes the watched flag for one title directly, with both integers concatenated into the
    ''' UPDATE statement. No value is returned, and a title id that matches no row changes nothing.
    ''' The Finally closes the connection even when the command fails.
    ''' </summary>
    Public Function SetTitleWatchedStatus(ByVal intTitle As Integer, ByVal intWatched As Integer)

        ' Connect to mdb with ADO
        Dim datConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        datConnection.Open()
        Try

        Dim datCommand As OleDb.OleDbCommand = datConnection.CreateCommand
        datCommand.CommandText = "UPDATE tblTitles SET bitWatched = " & intWatched & " WHERE intId = " & intTitle
        datCommand.ExecuteNonQuery()

        Finally
        ' close connection
        datConnection.Close()
        End Try

    End Function

#Region "ISO Mounting"

    ' The call is asynchronous and returns immediately
    ' The thread only quits when mounting is done, else you block the GUI from doing things
    ' Be very, very, very, very careful if you invoke calls on other objects from this code
    Private Sub MountImage()
        ' Starts MountImageThread and returns straight away. That thread reads strMountFile and
        ' strImageMounterPath, so both must be set before this call, as MountISOFile does.
        Dim ThreadMount As New System.Threading.Thread(AddressOf MountImageThread)
        ThreadMount.Name = "LaunchMounter " & strMountFile
        ThreadMount.Start()
    End Sub

    ''' <summary>
    ''' Runs the mounter twice in sequence. The first run uses the unmount arguments and is awaited
    ''' to completion. The second uses the mount arguments and is started without waiting. If the
    ''' unmount run cannot be started, the method returns and no mount is attempted.
    ''' </summary>
    Private Shared Sub MountImageThread()

        ' Create ImageMount start info
        WriteLog("Starting unmount thread '" & GetUserConfiguration("ParmsUnmount", "ImageMounter", "") & "'")
        Dim HWDLaunchInfoMountDaemon As New System.Diagnostics.ProcessStartInfo
        HWDLaunchInfoMountDaemon.FileName = strImageMounterPath
        HWDLaunchInfoMountDaemon.Arguments = GetUserConfiguration("ParmsUnmount", "ImageMounter", "")
        HWDLaunchInfoMountDaemon.UseShellExecute = False
        HWDLaunchInfoMountDaemon.CreateNoWindow = True

        Dim localHWDLaunchInfoMountDaemon As Process
        Dim localEx As Exception

        ' Unmount ALL previous drives
        Try
            localHWDLaunchInfoMountDaemon = Process.Start(HWDLaunchInfoMountDaemon)
            ' Waiting here ensures earlier images are released before the new mount command runs.
            localHWDLaunchInfoMountDaemon.WaitForExit()
        Catch localEx
            WriteLog("Could not start ImageMounter: " & localEx.Message)
            Return
        End Try

        WriteLog("Starting mount thread for file '" & strMountFile & "': '" & String.Format(GetUserConfiguration("ParmsMount", "ImageMounter", ""), strMountFile) & "'")

        HWDLaunchInfoMountDaemon = New System.Diagnostics.ProcessStartInfo
        HWDLaunchInfoMountDaemon.FileName = strImageMounterPath
        ' ParmsMount is a format string in which {0} is replaced by the file path. Unlike the
        ' player arguments, the path is inserted without added quotes.
        HWDLaunchInfoMountDaemon.Arguments = String.Format(GetUserConfiguration("ParmsMount", "ImageMounter", ""), strMountFile)
        HWDLaunchInfoMountDaemon.UseShellExecute = False
        HWDLaunchInfoMountDaemon.CreateNoWindow = True

        Try
            Process.Start(HWDLaunchInfoMountDaemon)
        Catch localEx
            WriteLog("Could not start ImageMounter: " & localEx.Message)
        End Try

    End Sub

#End Region

#Region "External player"

    ''' <summary>
    ''' Runs on a thread other than the polling thread. The flag is set after ehshell.exe is idle,
    ''' or could not be started, so the polling loop ends with the shell ready if there is one.
    ''' </summary>
    Private Shared Sub ExternalPlayer_Exited(ByVal sender As Object, ByVal e As EventArgs)
        WriteLog("Player Exited, Starting ehshell.exe.")
        Dim p As Process
        Try
            p = Process.Start("C:\WINDOWS\eHome\ehshell.exe")
            p.WaitForInputIdle()
        Catch ex As Exception
            WriteLog("Could not start ehshell.exe: " & ex.Message)
        End Try
        ' This flag is the only signal that ends the polling loop in ExternalPlayerThread.
        bolExternalPlayerExited = True
    End Sub

    ''' <summary>
    ''' Starts the configured player through the shell and then blocks this worker thread. It polls
    ''' every 100 ms until ExternalPlayer_Exited sets bolExternalPlayerExited.
    ''' </summary>
    Private Shared Sub ExternalPlayerThread()

        ' Create External Player start info
        Dim StarTplayer As New System.Diagnostics.ProcessStartInfo
        StarTplayer.FileName = strExternalPlayerPath
        StarTplayer.Arguments = strExternalPlayerParms
        StarTplayer.UseShellExecute = True
        StarTplayer.CreateNoWindow = False

        ' Start external player thread and record movie when closed
        WriteLog("Starting external player - filename: '" & strExternalPlayerPath & "', arguments '" & strExternalPlayerParms & "'")
        Dim ExternalPlayer As Process
        Try
            ExternalPlayer = Process.Start(StarTplayer)
            ' The handler is attached before EnableRaisingEvents is turned on, so the Exited event
            ' has a listener from the moment it can be raised.
            AddHandler ExternalPlayer.Exited, AddressOf ExternalPlayer_Exited
            ExternalPlayer.EnableRaisingEvents = True
            Do
                System.Threading.Thread.Sleep(100)
            Loop Until bolExternalPlayerExited = True
            ' Detaching the handler after the loop means a later player run does not keep this
            ' process object's handler attached.
            RemoveHandler ExternalPlayer.Exited, AddressOf ExternalPlayer_Exited
        Catch ex As Exception
            WriteLog("Could not start external player - exception: " & ex.Message)
            ' This runs on the worker thread after StartExternalPlayer has already returned, so
            ' the failure is only logged.
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Returns the intVersion value from the first row of tblDatabase. It returns 0 when the table
    ''' has no rows, and -1 when the database file is missing or any step throws. Callers can
    ''' therefore tell "no database" (-1) apart from "unversioned" (0).
    ''' </summary>
    Public Function GetDatabaseVersion() As Integer

        If System.IO.File.Exists(GetDatabasePath() & "belnebex.mdb") Then
            Try

                Dim datConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
                datConnection.Open()

                Dim intDatabaseVersion As Integer = 0

                Dim datCommand As OleDb.OleDbCommand
                Dim datReader As OleDb.OleDbDataReader

                datCommand = datConnection.CreateCommand
                datCommand.CommandText = "SELECT intVersion FROM tblDatabase"
                datReader = datCommand.ExecuteReader()

                If datReader.Read Then
                    intDatabaseVersion = datReader.GetValue(0)
                End If

                datReader.Close()
                datConnection.Close()

                Return intDatabaseVersion

            Catch ex As Exception
                Return -1
            End Try

        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Gives the short date pattern of the current thread culture, for example "M/d/yyyy" under
    ''' en-US.
    ''' </summary>
    Public Function GetLocaleDateFormat()

        Return DateTimeFormatInfo.CurrentInfo.ShortDatePattern

    End Function

#Region "Search area"


    ''' <summary>
    ''' Returns how many items a search would show for the given mode, never more than 50 for the
    ''' database modes. Unknown modes return 0. Restriction mode limits titles by the allowed
    ''' certification level and by the restricted category; with bolRestricted False, titles use the
    ''' default level of 10 and no category filter.
    ''' </summary>
    Public Function GetSearchCollectionItems(ByVal strSearchMode As String, ByVal strSearchString As String, Optional ByVal bolRestricted As Boolean = True) As Integer

        ' We read the number of allowed MPAA ratings and add it to the certification filter
        ' Default the highest allowed value to NC-17 (10)
        Dim intMPAAMaxAllowed As Integer = 10
        If bolRestricted = True Then
            intMPAAMaxAllowed = GetMPAAMaxAllowedNumber()
        End If


        Dim intFolder As Integer = 0
        ' Get Category Restricted if we are using restriction mode
        If bolRestricted = True Then
            ' A result of 0 means no category restriction, so the IN filter below is added only
            ' for a nonzero folder.
            intFolder = GetCategoryRestricted("")
        End If

        Select Case strSearchMode

            Case "Titles"

                ' Connect to mdb with ADO.net
                Dim datConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
                datConnection.Open()
                Try
                Dim datCommand As OleDb.OleDbCommand = datConnection.CreateCommand

                'If user views category filtered collection then add it to select
                Dim strCategoryFilter As String = ""
                If intFolder <> 0 Then
                    strCategoryFilter = strCategoryFilter & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intFolder & ")"
                End If

                ' Joins titles to certifications and keeps those whose intSort is at or below the
                ' allowed level. It matches the search text anywhere in either the local or the
                ' original title, with the text passed through SecureSQL before it is embedded.
                datCommand.CommandText = "SELECT Count(tblTitles.intId) FROM tblTitles, tblCertifications WHERE tblTitles.intCertification = tblCertifications.intId" & strCategoryFilter & " AND tblCertifications.intSort <= " & intMPAAMaxAllowed & " AND (tblTitles.nvcLocalTitle LIKE '%" & SecureSQL(strSearchString) & "%' OR tblTitles.nvcOriginalTitle LIKE '%" & SecureSQL(strSearchString) & "%')"
                Dim intSearchResultsCount As Integer = CInt(datCommand.ExecuteScalar)

                ' set max to 50
                If intSearchResultsCount > 50 Then intSearchResultsCount = 50

                Return intSearchResultsCount
                Finally
                ' close connection
                datConnection.Close()
                End Try

            Case "Actors"

                ' Connect to mdb with ADO.net
                Dim datConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")

                datConnection.Open()
                Dim datCommand As OleDb.OleDbCommand = datConnection.CreateCommand
                ' Actor and director searches apply neither the certification nor the category
                ' restriction; they only match the name.
                datCommand.CommandText = "SELECT Count(intId) FROM tblActors WHERE nvcName LIKE '%" & SecureSQL(strSearchString) & "%'"
                Dim intSearchResultsCount As Integer = CInt(datCommand.ExecuteScalar)

                ' set max to 50
                If intSearchResultsCount > 50 Then intSearchResultsCount = 50

                ' close connection
                datConnection.Close()

                Return intSearchResultsCount

            Case "Directors"

                ' Connect to mdb with ADO.net
                Dim datConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")

                datConnection.Open()
                Dim datCommand As OleDb.OleDbCommand = datConnection.CreateCommand
                datCommand.CommandText = "SELECT Count(intId) FROM tblDirectors WHERE nvcName LIKE '%" & SecureSQL(strSearchString) & "%'"
                Dim intSearchResultsCount As Integer = CInt(datCommand.ExecuteScalar)

                ' set max to 50
                If intSearchResultsCount > 50 Then intSearchResultsCount = 50

                ' close connection
                datConnection.Close()

                Return intSearchResultsCount

            ' The search string is expected as "provider|providerid". If the '|' is missing, the
            ' index error occurs inside the Try, is logged, and leaves an empty document that
            ' counts 0 below.
            Case "TrailerStreams"

                'New functionality to support multiple providers
                If xmlStreams Is Nothing Then

                    Dim strWebService As String = GetMachineConfiguration("WebService", "", Nothing)
                    xmlStreams = New XmlDocument

                    Try
                        xmlStreams.Load(strWebService & "trailerStreamSearch.aspx?type=externalprovider&provider=" & strSearchString.Split("|"c)(0) & "&providerid=" & strSearchString.Split("|"c)(1))
                    Catch
                        WriteLog("Loading Trailer Stream XML from " & strWebService & " failed.")
                    End Try

                End If

                Dim avrStreamsCount As Integer

                avrStreamsCount = xmlStreams.SelectNodes("streams/stream").Count

                ' An empty result drops the cache so the next call loads again instead of
                ' returning 0 forever.
                If xmlStreams.SelectNodes("streams/stream").Count = 0 Then xmlStreams = Nothing

                Return avrStreamsCount

            Case "Trailers", "RecentTrailers", "PopularTrailers"

                ' The cache is shared by all three trailer modes. A non-empty cached document is
                ' reused regardless of mode or search text, so a different query is only fetched
                ' once xmlTrailers has been cleared.
                If xmlTrailers Is Nothing Then

                    Dim strWebService As String = GetMachineConfiguration("WebService", "", Nothing)
                    xmlTrailers = New XmlDocument

                    ' Load XML from location base on selected search mode
                    Try
                        Select Case strSearchMode
                            Case "Trailers"
                                ' Only the free-text title search sends user input, and it is
                                ' escaped with EscapeDataString so spaces and symbols survive in
                                ' the query string.
                                xmlTrailers.Load(strWebService & "trailerSearch.aspx?title=" & Uri.EscapeDataString(strSearchString))
                            Case "RecentTrailers"
                                xmlTrailers.Load(strWebService & "trailerSearch.aspx?type=latest")
                            Case "PopularTrailers"
                                xmlTrailers.Load(strWebService & "trailerSearch.aspx?type=popular")
                        End Select
                    Catch
                        WriteLog("Loading Trailer List XML from " & strWebService & " failed.")
                    End Try

                End If

                ' Return number of trailers
                If Not xmlTrailers.DocumentElement Is Nothing Then

                    ' Get number of trailers in the XML
                    Dim intTrailerCount As Integer
                    intTrailerCount = xmlTrailers.SelectNodes("trailers/trailer").Count

                    ' Clear cached variable if no trailers are found
                    If xmlTrailers.SelectNodes("trailers/trailer").Count = 0 Then xmlTrailers = Nothing

                    Return intTrailerCount

                Else
                    xmlTrailers = Nothing
                    Return 0
                End If

            Case Else

                Return 0

        End Select

    End Function

#End Region

End Class
