' Copies a DVD's VIDEO_TS folder to disk on a background thread and lets the caller poll its
' progress, alongside WMI drive queries, folder lists and start-menu bookkeeping for the
' Collection class. A caller checks the disc with IsValidDVD or IsCopyAllowed and calls Copy,
' which stores the source and target in shared fields and starts CopyThread. CopyThread totals the
' source sizes and streams each file through CopyFile, which adds every chunk to a shared
' finished-byte counter. ProgressPercentage, TimeRemaining, IsFinished and IsFailed read those
' counters and flags. AddTitle and UpdateTitle likewise start worker threads on argument objects
' whose flags are polled. List methods join values with "|" and strip the trailing separator, and
' Option Strict Off allows the implicit Double-to-integer and Object-to-String conversions used
' throughout.
Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Management


Partial Public Class Collection

#Region "Private Varibles"

    'Wizard varibles

    'Item data provider info

    'Actors info

    'Directors info

    'Copy DVD

#End Region

#Region "Properties"

    ''' <summary>
    ''' Each getter returns a field held elsewhere in the partial class, filled by the code that
    ''' loads provider, actor and director details.
    ''' </summary>
    Public Function ItemDataProvider() As String
        Return strItemDataProvider
    End Function

    Public Function ItemDataProviderId() As String
        Return strItemDataProviderId
    End Function

    Public Function ItemDataProviderLogo() As String
        Return strItemDataProviderLogo
    End Function

    Public Function ActorName() As String
        Return strActorName
    End Function

    Public Function ActorPhoto() As String
        Return strActorPhoto
    End Function

    Public Function ActorPhotoWidth() As Integer
        Return intActorPhotoWidth
    End Function

    Public Function ActorPhotoHeight() As Integer
        Return intActorPhotoHeight
    End Function

    Public Function ActorBiography() As String
        Return strActorBiography
    End Function

    Public Function DirectorName() As String
        Return strDirectorName
    End Function

    Public Function DirectorPhoto() As String
        Return strDirectorPhoto
    End Function

    Public Function DirectorPhotoWidth() As Integer
        Return intDirectorPhotoWidth
    End Function

    Public Function DirectorPhotoHeight() As Integer
        Return intDirectorPhotoHeight
    End Function

    Public Function DirectorBiography() As String
        Return strDirectorBiography
    End Function

    Public Function GetFocusTableHTML() As String
        Return strFocusTableHtml
    End Function

    ''' <summary>
    ''' Returns the same field as GetFocusTableHTML, so both calls always give identical HTML.
    ''' </summary>
    Public Function GetFocusSearchTableHTML() As String
        Return strFocusTableHtml
    End Function

#End Region

#Region "ThreadArguments"

    Partial Private Class AddTitleThreadArguments
        ''' <summary>
        ''' AddTitle fills the input fields (provider, identifier, online flag, folder, collection
        ''' number) before starting a thread on this object's Start. The caller reads bolFinished,
        ''' bolFailed and strProcessDescription back through AddTitleFinished, AddTitleFailed and
        ''' AddTitleProcessDescription.
        ''' </summary>
        Public bolFinished As Boolean = False
        Public bolFailed As Boolean = False
        Public strProcessDescription As String = ""
        Public objDataProvider As Object
        Public strIdentifier As String
        Public bolOnline As Boolean
        Public strFolder As String = ""
        Public intCollectionNumber As Integer = 0
    End Class

#End Region

#Region " WMI Code"

    ''' <summary>
    ''' Accepts "D:\" or "D:". A three-character root is cut to the two-character form
    ''' Win32_LogicalDisk uses as its DeviceID. The disk's properties are scanned for VolumeName,
    ''' and Nothing is returned if that property is not among them.
    ''' </summary>
    Public Function GetVolumeName(ByVal strSourceDrive As String) As String
        If Len(strSourceDrive) = 3 Then
            strSourceDrive = Left(strSourceDrive, 2)
        End If
        Dim disk = New ManagementObject("win32_logicaldisk.deviceid=""" + strSourceDrive + """")
        Dim Prop As PropertyData
        For Each Prop In disk.Properties
            If Prop.Name = "VolumeName" Then
                Return CType(Prop.Value, String)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same drive trimming as GetVolumeName. Get() loads the instance before Size is read.
    ''' The byte count is returned as a decimal string, typed Object because the function declares
    ''' no return type.
    ''' </summary>
    Public Function GetVolumeSize(ByVal strSourceDrive As String)
        If Len(strSourceDrive) = 3 Then
            strSourceDrive = Left(strSourceDrive, 2)
        End If
        Dim disk = New ManagementObject("win32_logicaldisk.deviceid=""" + strSourceDrive + """")
        disk.Get()
        Dim strTemp As String = CType(disk("Size"), UInt64).ToString
        Return strTemp
    End Function

#End Region

#Region "Copy DVD (Methods)"

    ''' <summary>
    ''' Returns 0 for a compact-disc drive holding VIDEO_TS\VIDEO_TS.IFO, -2 for a compact disc
    ''' without that file, and -1 when Drive_GetType reports anything other than "Compact Disc",
    ''' including "Unknown" for an unmatched letter.
    ''' </summary>
    Public Function IsValidDVD(ByVal strSourceDrive As String) As Integer
        Common.WriteLog("IsValidDVD '" & strSourceDrive & "'?")

        'Trim the strSourceDrive to 2 letters
        If Len(strSourceDrive) = 3 Then strSourceDrive = Left(strSourceDrive, 2)

        'Check if strSourceDrive is a valid DVD
        If Drive_GetType(strSourceDrive) = "Compact Disc" Then
            If File.Exists(strSourceDrive & "\VIDEO_TS\VIDEO_TS.IFO") Then
                Common.WriteLog("Disc is a DVD.")
                Return 0
            Else
                Common.WriteLog("Disc does not have a VIDEO_TS\VIDEO_TS.IFO file.")
                Return -2
            End If
        Else
            Common.WriteLog("Disc is not a compact disc.")
            Return -1
        End If


    End Function

    ''' <summary>
    ''' Uses the same codes as IsValidDVD, plus -3 when the target folder does not already exist.
    ''' The folder check comes only after the disc passes, so a missing disc reports -1 even if the
    ''' target is also missing.
    ''' </summary>
    Public Function IsCopyAllowed(ByVal strSourceDrive As String, ByVal strTargetFolder As String) As Integer
        Common.WriteLog("IsCopyAllowed - SourceDrive '" & strSourceDrive & "' TargetFolder '" & strTargetFolder & "'")

        'Trim the strSourceDrive to 2 letters
        If Len(strSourceDrive) = 3 Then strSourceDrive = Left(strSourceDrive, 2)
        Common.WriteLog("IsCopyAllowed - SourceDrive Changed To: '" & strSourceDrive & "'")

        'Check if strSourceDrive is a valid DVD
        If Drive_GetType(strSourceDrive) = "Compact Disc" Then
            If File.Exists(strSourceDrive & "\VIDEO_TS\VIDEO_TS.IFO") Then
                If Directory.Exists(strTargetFolder) Then
                    Dim strTargetFolderRoot As String = Left(Directory.GetDirectoryRoot(strTargetFolder), 2)
                    ' For a UNC target GetDirectoryRoot gives "\\server\share", whose first two
                    ' characters are "\\". That branch only logs and falls out of the If, so the
                    ' function returns its default Integer value, 0.
                    If strTargetFolderRoot = "\\" Then
                        Common.WriteLog("IsCopyAllowed Returns 0 - UNC Path")
                    Else
                        Return 0
                    End If

                Else
                    Common.WriteLog("IsCopyAllowed Returns -3") : Return -3
                End If
            Else
                Common.WriteLog("IsCopyAllowed Returns -2") : Return -2
            End If
        Else
            Common.WriteLog("IsCopyAllowed Returns -1") : Return -1
        End If
    End Function

    Public Function FolderExists(ByVal strTargetFolder As String) As Boolean
        'Check folder exists
        Return Directory.Exists(strTargetFolder)
    End Function

    ''' <summary>
    ''' Keeps letters, digits and whitespace and turns every other character into "_". For example,
    ''' "Alien: Part 2" becomes "Alien_ Part 2". Since "\" and "." are replaced too, the result
    ''' suits a single folder name, not a path. An empty input gives "".
    ''' </summary>
    Public Function GetValidFolderString(ByVal strTargetFolder As String) As String
        'Get a valid target folder
        Dim strValidTargetFolder As String = ""
        Dim chrCharacters() As Char = strTargetFolder.ToCharArray
        Dim chrCurrentCharacter As Char

        For Each chrCurrentCharacter In chrCharacters
            If Char.IsLetterOrDigit(chrCurrentCharacter) Or Char.IsWhiteSpace(chrCurrentCharacter) Then
                strValidTargetFolder = strValidTargetFolder & chrCurrentCharacter.ToString
            Else
                strValidTargetFolder = strValidTargetFolder & "_"
            End If
        Next

        Return strValidTargetFolder
    End Function

    ''' <summary>
    ''' Reports failure as False instead of throwing, with the reason logged.
    ''' Directory.CreateDirectory also creates missing parent folders and succeeds when the folder
    ''' already exists.
    ''' </summary>
    Public Function CreateTargetFolder(ByVal strTargetFolder As String) As Boolean
        'Create target folder
        Common.WriteLog("CreateTargetFolder: '" & strTargetFolder & "'")
        Try
            Directory.CreateDirectory(strTargetFolder)
        Catch Err As Exception
            Common.WriteLog("CreateTargetFolder Failed: " & Err.Message) : Return False
        End Try
        Common.WriteLog("CreateTargetFolder Success")
        Return True
    End Function

    ''' <summary>
    ''' The "/" divisions produce a Double that is rounded, not truncated, when stored in Int64. So
    ''' 1,572,864 finished bytes (1.5 MB) shows as "2 MB". Any exception gives "? MB".
    ''' </summary>
    Public Function ProgressMegaBytes() As String
        Try
            Dim lngDone As Int64 = intTotalFinishedBytes / 1024 / 1024
            Dim lngTotal As Int64 = intTotalSourceBytes / 1024 / 1024

            Return lngDone.ToString & " MB / " & lngTotal.ToString & " MB"
        Catch Err As Exception
            Return "? MB"
        End Try
    End Function

    ''' <summary>
    ''' Kilobyte version of ProgressMegaBytes with the same rounding. For example, 1,536 bytes is
    ''' 1.5 KB and shows as "2 KB".
    ''' </summary>
    Public Function ProgressKiloBytes() As String
        Try
            Dim lngDone As Int64 = intTotalFinishedBytes / 1024
            Dim lngTotal As Int64 = intTotalSourceBytes / 1024

            Return lngDone.ToString & " KB / " & lngTotal.ToString & " KB"
        Catch Err As Exception
            Return "? KB"
        End Try
    End Function

    ''' <summary>
    ''' Extrapolates from the average rate so far: elapsed seconds divided by percent done, times
    ''' percent left. For example, 40% done after 30 s gives 30 / 40 * 60 = 45 s, which is "0:45".
    ''' Before any byte is copied, or on any exception, the result is "0:00".
    ''' </summary>
    Public Function TimeRemaining() As String
        Try
            If intTotalFinishedBytes > 0 Then
                Dim dObtained As Double = intTotalFinishedBytes / intTotalSourceBytes * 100
                Dim dRemaining As Double = 100 - (intTotalFinishedBytes / intTotalSourceBytes * 100)
                Dim dTimeNeeded As Double = (DateDiff(DateInterval.Second, datCopyStarted, Now) / dObtained) * dRemaining
                Dim intMinutes As Integer = Math.Floor(dTimeNeeded / 60)
                ' The seconds are what is left after the whole minutes. Storing the Double in an
                ' Integer rounds it, e.g. 185.3 s gives 3 minutes and 5 seconds.
                Dim intSeconds As Integer = dTimeNeeded - (intMinutes * 60)

                Dim strMinutes As String = intMinutes.ToString
                Dim strSeconds As String = intSeconds.ToString
                ' Pads single-digit seconds so 5 seconds prints as "05" rather than "5".
                If Len(strSeconds) = 0 Then
                    strSeconds = "00"
                ElseIf Len(strSeconds) = 1 Then
                    strSeconds = "0" & strSeconds
                End If
                Return strMinutes & ":" & strSeconds
            Else
                Return "0:00"
            End If
        Catch Err As Exception
            Return "0:00"
        End Try
    End Function

    ''' <summary>
    ''' Both counters are shared with CopyThread and CopyFile, so this reads a copy in progress. If
    ''' the total is 0, the division gives NaN or infinity and the Integer conversion throws, which
    ''' returns -1.
    ''' </summary>
    Public Function ProgressPercentage() As Integer
        Try
            Return Math.Round(intTotalFinishedBytes / intTotalSourceBytes * 100)
        Catch
            Return -1
        End Try
    End Function

    Public Function IsFinished() As Boolean
        Return bolFinished
    End Function

    Public Function IsFailed() As Boolean
        Return bolFailed
    End Function

    ''' <summary>
    ''' Data providers are loaded on the first call only. An unknown provider name returns False
    ''' without starting a thread. True means only that the worker was started; the outcome has to
    ''' be polled through AddTitleFinished and AddTitleFailed.
    ''' </summary>
    Public Function AddTitle(ByVal strDataProviderName As String, ByVal strIdentifier As String, Optional ByVal bolOnline As Boolean = False, Optional ByVal strFolder As String = "", Optional ByVal intCollectionNumber As Integer = 0) As Boolean
        If hshDataProviders.Count = 0 Then LoadDataProviders()
        If Not hshDataProviders.ContainsKey(strDataProviderName) Then Return False
        ' A title the page has already fetched (GetDataProviderTitle) is released first, as the provider retrieves each title once.
        hshDataProviders(strDataProviderName).ReleaseTitle(strIdentifier)
        ' Each call replaces objAddThreadArguments, so the status getters always describe the most
        ' recently started add. AddTitle must run before those getters are used.
        objAddThreadArguments = New AddTitleThreadArguments With {.objDataProvider = hshDataProviders(strDataProviderName), .strIdentifier = strIdentifier, .bolOnline = bolOnline, .strFolder = strFolder, .intCollectionNumber = intCollectionNumber}
        Call New Thread(AddressOf objAddThreadArguments.Start).Start()
        Return True
    End Function

    ''' <summary>
    ''' Works like AddTitle, but the worker receives the existing title id. Its progress is polled
    ''' through the UpdateTitle status getters, which read the most recent objUpdateThreadArguments.
    ''' </summary>
    Public Function UpdateTitle(ByVal intTitleId As Integer, ByVal strDataProviderName As String, ByVal strIdentifier As String) As Boolean
        If hshDataProviders.Count = 0 Then LoadDataProviders()
        If Not hshDataProviders.ContainsKey(strDataProviderName) Then Return False
        hshDataProviders(strDataProviderName).ReleaseTitle(strIdentifier)
        objUpdateThreadArguments = New UpdateTitleThreadArguments With {.objDataProvider = hshDataProviders(strDataProviderName), .strIdentifier = strIdentifier, .intTitleId = intTitleId}
        Call New Thread(AddressOf objUpdateThreadArguments.Start).Start()
        Return True
    End Function

    ''' <summary>
    ''' These six getters read whichever argument object AddTitle or UpdateTitle last created, while
    ''' that object's worker thread may still be writing to it.
    ''' </summary>
    Public Function AddTitleProcessDescription() As String
        Return objAddThreadArguments.strProcessDescription
    End Function

    Public Function AddTitleFinished() As Boolean
        Return objAddThreadArguments.bolFinished
    End Function

    Public Function AddTitleFailed() As Boolean
        Return objAddThreadArguments.bolFailed
    End Function

    Public Function UpdateTitleProcessDescription() As String
        Return objUpdateThreadArguments.strProcessDescription
    End Function

    Public Function UpdateTitleFinished() As Boolean
        Return objUpdateThreadArguments.bolFinished
    End Function

    Public Function UpdateTitleFailed() As Boolean
        Return objUpdateThreadArguments.bolFailed
    End Function

    ''' <summary>
    ''' Returns at once. The copy runs on a new thread, and callers poll IsFinished, IsFailed and
    ''' the progress methods. The source is used as given and joined with "\VIDEO_TS", so a
    ''' two-character drive such as "D:" is expected.
    ''' </summary>
    Public Sub Copy(ByVal strSourceDrive As String, ByVal strTargetFolder As String)
        'CopyDVD: Copy files from the DVD to hard drive

        Common.WriteLog("Copy - SourceDrive '" & strSourceDrive & "' TargetFolder '" & strTargetFolder & "'")

        'Set global variables
        strSourceDriveShared = strSourceDrive
        ' CopyThread is Shared and takes no arguments. It reads these shared fields when it
        ' starts, so they must be set before the thread is started.
        strTargetFolderShared = strTargetFolder
        ' Cleared before the thread starts, so a poll made right after Copy returns does not see
        ' the previous copy's finished state.
        bolFinished = False

        'Create thread
        Common.WriteLog("Copy - Creating DVD Thread")
        Dim objThread As New System.Threading.Thread(AddressOf CopyThread)
        objThread.Name = "Copy DVD Thread"
        objThread.Start()

    End Sub

    ''' <summary>
    ''' Steps: create Target\VIDEO_TS, total the source sizes, reset the counters, then copy each
    ''' file in turn. The first failing file stops the loop and marks the copy finished and failed.
    ''' Any exception is caught here, so the thread never ends without setting both flags.
    ''' </summary>
    Private Shared Sub CopyThread()
        Common.WriteLog("CopyThread")
        Try

            'Get range of files
            Dim arrFiles() As String
            Dim strSourceFile As String

            'Dim
            Dim strSourceDrive As String = strSourceDriveShared
            Dim strTargetFolder As String = strTargetFolderShared

            Dim strSourcePath As String = strSourceDrive & "\VIDEO_TS"
            Common.WriteLog("CopyThread - CreateDirectory '" & strTargetFolder & "\VIDEO_TS'")
            ' The disc's folder layout is kept: files land in Target\VIDEO_TS, and the rest of the
            ' method uses that subfolder as its target.
            Directory.CreateDirectory(strTargetFolder & "\VIDEO_TS")
            strTargetFolder = strTargetFolder & "\VIDEO_TS"

            'Get file links
            intTotalSourceBytes = 0

            Dim strFile As String
            ' Only the top-level files of VIDEO_TS are listed and copied. Their summed length
            ' becomes the denominator for ProgressPercentage and TimeRemaining.
            arrFiles = Directory.GetFiles(strSourcePath)
            For Each strFile In arrFiles
                Dim objFileInfo As New FileInfo(strFile)
                intTotalSourceBytes = intTotalSourceBytes + objFileInfo.Length
            Next
            Common.WriteLog("CopyThread - Total File Size '" & intTotalSourceBytes.ToString & "'")

            'Initialise variables
            intTotalFinishedBytes = 0
            ' Progress and the failed flag are reset only after sizing; Copy has cleared IsFinished.
            datCopyStarted = Now
            bolFinished = False
            bolFailed = False

            For Each strSourceFile In arrFiles
                ' Keeps the file name, e.g. "D:\VIDEO_TS\VTS_01_1.VOB" gives "VTS_01_1.VOB".
                Dim strFilename = Path.GetFileName(strSourceFile)
                Common.WriteLog("CopyThread - CopyFile '" & strSourceFile & "' - TargetFolder '" & strTargetFolder & "\" & strFilename & "'")
                ' On the first failed file, both flags are set and the loop stops. The remaining
                ' files are not attempted.
                If CopyFile(strSourceFile, strTargetFolder & "\" & strFilename) = False Then
                    Common.WriteLog("CopyThread - Copy Failed")
                    bolFinished = True
                    bolFailed = True

                    Common.WriteLog("CopyThread - Deleting Folder")
                    ' Deletes the whole target folder passed to Copy, recursively, not just its
                    ' VIDEO_TS subfolder. Any other contents of that folder go with it.
                    Directory.Delete(strTargetFolderShared, True)
                    Exit For
                End If
            Next
            Common.WriteLog("CopyThread - Ending")
            ' Reached after a full loop and also after the failure Exit For. In the failure case
            ' bolFinished is already True and bolFailed stays True.
            bolFinished = True
        Catch ex As Exception
            ' No disc, an unreadable one or a target that cannot be made ends the copy as failed.
            Common.WriteLog("CopyThread - " & ex.Message)
            bolFailed = True
            bolFinished = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the whole file has been streamed and False on any exception. The open
    ''' streams are closed on failure, with errors from closing them ignored. Every chunk is added
    ''' to the shared intTotalFinishedBytes, so progress advances during a file, not only between
    ''' files.
    ''' </summary>
    Private Shared Function CopyFile(ByVal OldFile As String, ByVal NewFile As String) As Boolean
        Common.WriteLog("CopyFile '" & OldFile & "' - Target '" & NewFile & "'")

        'Copy sourcefile to targetfile
        Dim objInputFile As FileStream = Nothing
        Dim objOutputFile As FileStream = Nothing
        Dim intOffset As Integer

        Try
            ' VB array bounds are inclusive, so the buffer holds 2,049 bytes, and each Read asks
            ' for up to that many.
            Dim arrBuffer(2048) As Byte

            objInputFile = New FileStream(OldFile, FileMode.Open, FileAccess.Read)
            objOutputFile = New FileStream(NewFile, FileMode.Create, FileAccess.Write)
            Do
                Array.Clear(arrBuffer, 0, arrBuffer.Length)
                ' The byte count from Read controls how much is written. The final Read at end of
                ' file returns 0, which writes nothing and adds nothing before the loop exits.
                intOffset = objInputFile.Read(arrBuffer, 0, arrBuffer.Length)
                objOutputFile.Write(arrBuffer, 0, intOffset)
                intTotalFinishedBytes = intTotalFinishedBytes + intOffset
                If intOffset <= 0 Then Exit Do
            Loop

            ' The streams are closed only on this success path. Closing the output stream flushes
            ' any buffered bytes to the new file.
            objInputFile.Close()
            objOutputFile.Close()

            Return True
        Catch Err As Exception
            Common.WriteLog("CopyFile Failed: " & Err.Message)
            If Not objInputFile Is Nothing Then
                Try
                    objInputFile.Close()
                Catch ex3 As Exception
                End Try
            End If
            If Not objOutputFile Is Nothing Then
                Try
                    objOutputFile.Close()
                Catch ex4 As Exception
                End Try
            End If
            Common.WriteLog("CopyFile Return False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects the "C:" DeviceID form. If no disk matches, the loop does not run and 0 is returned.
    ''' With several rows, the last one wins.
    ''' </summary>
    Private Function Drive_GetTotalSize(ByVal strDrive As String) As Long
        Dim mgmtObj As ManagementObject
        Dim q As New SelectQuery("SELECT Size FROM win32_logicaldisk where deviceid = '" & strDrive & "'")
        Dim result As New ManagementObjectSearcher(q)
        Dim tmp As UInt64 = [Convert].ToUInt64(0)

        For Each mgmtObj In result.Get()
            tmp = mgmtObj.Properties("Size").Value
        Next
        Return [Convert].ToInt64(tmp)
    End Function

    ''' <summary>
    ''' Same query pattern as Drive_GetTotalSize, reading FreeSpace. An unmatched drive gives 0.
    ''' </summary>
    Private Function Drive_GetFreeSpace(ByVal strDrive As String) As Long
        Dim mgmtObj As ManagementObject
        Dim q As New SelectQuery("SELECT FreeSpace FROM win32_logicaldisk where deviceid = '" & strDrive & "'")
        Dim result As New ManagementObjectSearcher(q)
        Dim tmp As UInt64 = [Convert].ToUInt64(0)

        For Each mgmtObj In result.Get()
            tmp = mgmtObj.Properties("FreeSpace").Value
        Next
        Return [Convert].ToInt64(tmp)
    End Function

    ''' <summary>
    ''' Translates the Win32_LogicalDisk DriveType code into the text that IsValidDVD and
    ''' IsCopyAllowed compare against, so code 5 gives "Compact Disc". A drive letter with no match
    ''' keeps "Unknown".
    ''' </summary>
    Public Function Drive_GetType(ByVal strDrive As String) As String
        Common.WriteLog("Drive_GetType: '" & strDrive & "'")
        Dim mgmtObj As ManagementObject
        Dim q As New SelectQuery("SELECT DriveType FROM win32_logicaldisk where deviceid = '" & strDrive & "'")
        Dim result As New ManagementObjectSearcher(q)
        Dim strReturnValue As String = "Unknown"
        Dim temp As UInt32
        For Each mgmtObj In result.Get()
            temp = mgmtObj.Properties("DriveType").Value
            Select Case [Convert].ToInt32(temp)
                Case 0 : strReturnValue = "Unknown"
                Case 1 : strReturnValue = "No Root Directory"
                Case 2 : strReturnValue = "Removable Disk"
                Case 3 : strReturnValue = "Local Disk"
                Case 4 : strReturnValue = "Network Drive"
                Case 5 : strReturnValue = "Compact Disc"
                Case 6 : strReturnValue = "RAM Disk"
            End Select
        Next
        Common.WriteLog("Drive_GetType Return '" & strReturnValue & "'")
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Lists every drive of type 5 (compact disc) as a root joined by "|". For example, drives D:
    ''' and E: give "D:\|E:\" once the final "|" is removed. With no such drive the result is "".
    ''' </summary>
    Public Function DVDDrives() As String
        Common.WriteLog("DVDDrives - Detecting")
        Dim mgmtObj As ManagementObject
        Dim q As New SelectQuery("SELECT deviceid FROM win32_logicaldisk where DriveType = 5")
        Dim result As New ManagementObjectSearcher(q)
        Dim strReturnValue As String = "Unknown"
        Dim strTemp As String
        Dim strTotal As String
        For Each mgmtObj In result.Get()
            strTemp = mgmtObj.Properties("deviceid").Value
            strTotal = strTotal & strTemp & "\|"
        Next
        Common.WriteLog("DVDDrives Returning: " & strTotal)
        If strTotal <> "" Then
            Return Mid(strTotal, 1, Len(strTotal) - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads a count-plus-index layout: FolderCount, then Folder0 to Folder(n-1). Missing indices
    ''' are skipped. A missing key or count gives an empty list, while an unrecognised strType gives
    ''' Nothing. The key is opened with write access.
    ''' </summary>
    Private Function GetConfigurationFolderCollection(ByVal strPath As String, Optional ByVal strType As String = "LocalMachine") As ArrayList
        'Load folders
        '   strPath - "Software\BelneBex\MediaFolders\VideoFolders"
        Dim arrReturn As New ArrayList
        Dim objRegKey As RegistryKey
        If strType = "LocalMachine" Then
            objRegKey = Registry.LocalMachine
        ElseIf strType = "CurrentUser" Then
            objRegKey = Registry.CurrentUser
        Else
            Return Nothing
        End If
        If Not objRegKey Is Nothing Then
            If strPath <> "" Then
                Dim regKey As RegistryKey = objRegKey.OpenSubKey(strPath, True)
                If Not regKey Is Nothing Then
                    If regKey.GetValue("FolderCount") Is Nothing = False Then
                        Dim intTotalFolders As Integer = regKey.GetValue("FolderCount")
                        Dim intFolder As Integer
                        Dim strFolder As String
                        For intFolder = 0 To (intTotalFolders - 1)
                            If regKey.GetValue("Folder" & intFolder) Is Nothing = False Then
                                strFolder = regKey.GetValue("Folder" & intFolder)
                                ' Every folder ends in "\" so callers can append names directly.
                                If Not strFolder.EndsWith("\") Then strFolder = strFolder & "\"
                                arrReturn.Add(strFolder)
                            End If
                        Next
                    End If
                End If
            End If
        End If
        Return arrReturn
    End Function

    ''' <summary>
    ''' Builds one "|"-joined list from three sources: the user's DVDCopy folders, then the user's
    ''' video media folders, then the fixed and network drive roots. The last two are included only
    ''' while their user settings equal 1. An empty combined list returns "".
    ''' </summary>
    Public Function CopyFolders() As String
        Dim arrFolders As ArrayList = GetConfigurationFolderCollection("Software\BelneBex\MediaFolders\DVDCopy", "CurrentUser")
        Dim strFolder As String
        Dim strReturnValue As String

        For Each strFolder In arrFolders
            strReturnValue = strReturnValue & strFolder & "|"
        Next

        ' The default argument 1 means the media-folder source is included unless the user has set
        ' it to something else. The same applies to the drive-root source below.
        If Common.GetUserConfiguration("DVDCopySource-VideoFolders", "", 1) = 1 Then
            arrFolders = GetConfigurationFolderCollection("Software\Microsoft\Windows\CurrentVersion\Media Center\MediaFolders\Video", "CurrentUser")

            For Each strFolder In arrFolders
                strReturnValue = strReturnValue & strFolder & "|"
            Next
        End If

        If Common.GetUserConfiguration("DVDCopySource-DriveRoots", "", 1) = 1 Then
            'Also return all fixed disks and network shares
            Dim objMgmtObj As ManagementObject
            ' Types 3 and 4 are local and network disks. Each root is added as "C:\" so its format
            ' matches the folders above.
            Dim q As New SelectQuery("SELECT deviceid FROM win32_logicaldisk where DriveType = 3 or DriveType = 4")
            Dim result As New ManagementObjectSearcher(q)
            Dim strReturnValue2 As String = "Unknown"
            Dim strTemp As String
            For Each objMgmtObj In result.Get()
                strTemp = objMgmtObj.Properties("deviceid").Value
                strReturnValue = strReturnValue & strTemp & "\|"
            Next
        End If

        If strReturnValue <> "" Then
            Return Mid(strReturnValue, 1, Len(strReturnValue) - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' An empty start returns the fixed and network drive roots. Otherwise it returns the immediate
    ''' subfolders, each ending in "\". For example, "C:\Movies" could give
    ''' "C:\Movies\A\|C:\Movies\B\" after the final "|" is removed.
    ''' </summary>
    Public Function SubDirectories(ByVal strStartDirectory As String) As String
        Dim strReturnValue As String

        If strStartDirectory = "" Then
            Dim objMgmtObj As ManagementObject
            Dim objQuery As New SelectQuery("SELECT deviceid FROM win32_logicaldisk where DriveType = 3 or DriveType = 4")
            Dim objResults As New ManagementObjectSearcher(objQuery)
            Dim strReturnValue2 As String = "Unknown"
            Dim strTemp As String
            For Each objMgmtObj In objResults.Get()
                strTemp = objMgmtObj.Properties("deviceid").Value
                strReturnValue = strReturnValue & strTemp & "\|"
            Next
        Else
            Dim arrFolders() As String
            Dim strFolder As String

            arrFolders = Directory.GetDirectories(strStartDirectory)
            For Each strFolder In arrFolders
                strReturnValue = strReturnValue & strFolder & "\|"
            Next
        End If

        If strReturnValue <> "" Then
            Return Mid(strReturnValue, 1, Len(strReturnValue) - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Keeps at most three start-menu entries and puts this title at position 1. It returns the
    ''' guids of the entries pushed past position 3, joined by "|", and deletes those rows. If the
    ''' title is absent and positions 1 to 3 are full, they shift to 2 to 4, and the one at 4 is
    ''' returned and removed.
    ''' </summary>
    Public Function GetUnregistrerShortcuts(ByVal intTitle As Integer, ByVal strTitleGuid As String) As String
        'The following will contain the titles in the start menu.  All other positions will be adjusted to 1 higher and the id will be deleted from the database
        Dim cnnOLEDB As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        cnnOLEDB.Open()
        Dim objCommand As System.Data.OleDb.OleDbCommand = cnnOLEDB.CreateCommand

        'Move all titles after this one in the start menu down by one
        objCommand.CommandText = "UPDATE tblStartMenu SET intPosition = (intPosition - 1) WHERE intPosition > (SELECT intPosition FROM tblStartMenu WHERE intTitle = " & intTitle & ")"
        objCommand.ExecuteNonQuery()

        'Move the existing entry of this title out of the start menu
        objCommand.CommandText = "UPDATE tblStartMenu SET intPosition = 10 WHERE intTitle = " & intTitle
        objCommand.ExecuteNonQuery()

        'Recalculate
        objCommand.CommandText = "UPDATE tblStartMenu SET intPosition = (intPosition + 1)"
        ' Shifts every entry down one to free position 1. For example, an old position 3 becomes 4
        ' and will be removed.
        objCommand.ExecuteNonQuery()

        'Add the title to the start menu
        objCommand.CommandText = "INSERT INTO tblStartMenu (intTitle, nvcGuid, intPosition) VALUES (" & intTitle & ", ?, 1)"
        objCommand.Parameters.AddWithValue("@nvcGuid", If(strTitleGuid, ""))
        objCommand.ExecuteNonQuery()
        objCommand.Parameters.Clear()

        'Get the titles to remove
        objCommand.CommandText = "SELECT nvcGuid FROM tblStartMenu WHERE intPosition > 3"
        Dim objDataReader As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()
        Dim strReturnValue As String = ""
        Dim strTemp As String
        While objDataReader.Read()
            strTemp = objDataReader.GetValue(0)
            strReturnValue = strReturnValue & strTemp & "|"
        End While
        objDataReader.Close()
        objCommand.CommandText = "DELETE FROM tblStartMenu WHERE intPosition > 3"
        objCommand.ExecuteNonQuery()

        'Close database
        cnnOLEDB.Close()

        'Return results
        If strReturnValue <> "" Then
            Return Mid(strReturnValue, 1, Len(strReturnValue) - 1)
        Else
            Return ""
        End If
    End Function

#End Region

End Class
