Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net
Imports System.Xml

''' <summary>
''' Shared helper class that keeps settings in the registry under Software\BelneBex for the current
''' user and the machine. It also loads localization XML on first use with an English fallback,
''' writes cover image files, retries web downloads, caches file-extension types, appends to a log,
''' and rewrites the database rows linked to a title.
''' </summary>
Public Class Common

    ''' <summary>
    ''' Document for the selected language. It stays Nothing until the first lookup, and it is
    ''' Nothing again after UnloadLocalization or when its file failed to load.
    ''' </summary>
    Private Shared xmlLocalization As XmlDocument = Nothing
    ''' <summary>
    ''' English document, loaded alongside xmlLocalization by InitializeLocalization and used
    ''' whenever an id or name is missing from the selected language.
    ''' </summary>
    Private Shared xmlLocalizationDefault As XmlDocument = Nothing
    ''' <summary>
    ''' Extension-to-type cache filled by GetPerceivedType. Entries are only ever added, so each
    ''' extension's registry lookup happens once per process.
    ''' </summary>
    Private Shared dicExtentions As ListDictionary = New ListDictionary
    ''' <summary>
    ''' Replaced by a new writer on every WriteLog call and closed again before that call returns.
    ''' </summary>
    Private Shared strLogger As StreamWriter = Nothing

    ''' <summary>
    ''' Ensures the BelneBex key exists, then seeds each default with bolReplace False. Only values
    ''' that are absent get written, so running this again leaves values the user already changed
    ''' untouched.
    ''' </summary>
    Public Shared Sub CreateDefaultUserSettings()
        Dim regCurrentUser As RegistryKey = Registry.CurrentUser
        Dim regSoftware As RegistryKey = regCurrentUser.OpenSubKey("Software", True)
        Dim regBelneBex As RegistryKey = regSoftware.OpenSubKey("BelneBex", True)

        ' The root key must exist before the SetUserConfiguration calls below, because
        ' SetUserConfiguration does nothing when BelneBex is missing.
        If regBelneBex Is Nothing Then
            regSoftware.CreateSubKey("BelneBex")
            regBelneBex = regSoftware.OpenSubKey("BelneBex", True)
        End If

        SetUserConfiguration("ShowRemoveTitle", 1, "", False)
        SetUserConfiguration("ShowChangeData", 1, "", False)
        SetUserConfiguration("ShowTitleLocation", 1, "", False)
        SetUserConfiguration("ShowWatchedStatus", 1, "", False)
        SetUserConfiguration("ShowSerieIcon", 1, "", False)
        SetUserConfiguration("ShowOnlineIcon", 1, "", False)

        SetUserConfiguration("DVDCopySource-DriveRoots", 1, "", False)
        SetUserConfiguration("DVDCopySource-VideoFolders", 0, "", False)
        SetUserConfiguration("DVDCopy-AddTitle", 0, "", False)

        SetUserConfiguration("TitleView", "Thumbnails", "", False)
        SetUserConfiguration("ActorDirectorView", "Thumbnails", "", False)
        SetUserConfiguration("SaveLastView", 1, "", False)
        SetUserConfiguration("ShowDiscsInDrivesAtTop", 1, "", False)

        ' A non-empty path makes SetUserConfiguration create the subkey, so this value lands under
        ' BelneBex\MediaFolders\DVDCopy.
        SetUserConfiguration("FolderCount", 0, "MediaFolders\DVDCopy", False)

        SetUserConfiguration("MouseOptimize", 0, "", False)

        ' The user language defaults to the machine's InstallLanguage value, or "en" if that is
        ' unset; InitializeLocalization later uses it to choose the localization file.
        SetUserConfiguration("Language", GetMachineConfiguration("InstallLanguage", "", "en"), "", False)

        ' These two defaults are stored under a nested Importers subkey rather than on the root
        ' key.
        SetUserConfiguration("SourceDirectory", "C:\Program Files\InterVocative Software\DVD Profiler", "Importers\DVD Profiler", False)
        SetUserConfiguration("SourceFile", "C:\collection.xml", "Importers\DVD Profiler", False)
        SetUserConfiguration("DataProvider", "IMDB.com", "", False)
        SetUserConfiguration("DefaultPlayer", "", "", False)
        SetUserConfiguration("ExternalPlayerPath", "", "", False)
        SetUserConfiguration("ExternalPlayerParms", "", "", False)

        ' Each of the three buttons gets a function name plus a companion type value that starts
        ' empty.
        SetUserConfiguration("Button1Function", "Last Added", "", False)
        SetUserConfiguration("Button1FunctionType", "", "", False)
        SetUserConfiguration("Button2Function", "Options", "", False)
        SetUserConfiguration("Button2FunctionType", "", "", False)
        SetUserConfiguration("Button3Function", "Genres", "", False)
        SetUserConfiguration("Button3FunctionType", "", "", False)

    End Sub

    ''' <summary>
    ''' Opens HKCU\Software\BelneBex read-only, or a subkey relative to it when strPath is given. A
    ''' missing key, a missing value or any exception all return objDefault, so callers never see an
    ''' error; for example, GetUserConfiguration("Language", "", "en") gives "en" when nothing is
    ''' stored.
    ''' </summary>
    Public Shared Function GetUserConfiguration(ByVal strName As String, Optional ByVal strPath As String = "", Optional ByVal objDefault As Object = Nothing) As Object
        Dim regCurrentUser As RegistryKey = Nothing
        Dim regSoftware As RegistryKey = Nothing
        Dim regBelneBex As RegistryKey = Nothing
        Dim regValue As RegistryKey = Nothing

        Try
            regCurrentUser = Registry.CurrentUser
            regSoftware = regCurrentUser.OpenSubKey("Software")
            regBelneBex = regSoftware.OpenSubKey("BelneBex")

            If Not (regBelneBex Is Nothing) Then
                ' An empty path reads the value directly from the BelneBex key itself.
                If strPath <> "" Then
                    regValue = regBelneBex.OpenSubKey(strPath)
                Else
                    regValue = regBelneBex
                End If

                If Not (regValue Is Nothing) Then
                    ' RegistryKey.GetValue returns objDefault when the value name is absent from
                    ' an existing key.
                    Return regValue.GetValue(strName, objDefault)
                Else
                    Return objDefault
                End If

            Else
                Return objDefault
            End If

        Catch ex As Exception
            Return objDefault
        End Try
    End Function

    ''' <summary>
    ''' Writes a value under HKCU\Software\BelneBex, creating strPath on demand. With bolReplace
    ''' False, an existing value is kept. Nothing is written when the BelneBex key is absent, and
    ''' every exception is swallowed, so a failed write is silent.
    ''' </summary>
    Public Shared Sub SetUserConfiguration(ByVal strName As String, ByVal strValue As Object, Optional ByVal strPath As String = "", Optional ByVal bolReplace As Boolean = True)
        Dim regCurrentUser As RegistryKey = Nothing
        Dim regSoftware As RegistryKey = Nothing
        Dim regBelneBex As RegistryKey = Nothing
        Dim regValue As RegistryKey = Nothing

        Try
            regCurrentUser = Registry.CurrentUser
            regSoftware = regCurrentUser.OpenSubKey("Software", True)
            regBelneBex = regSoftware.OpenSubKey("BelneBex", True)

            If Not (regBelneBex Is Nothing) Then
                If strPath <> "" Then
                    ' CreateSubKey also creates any intermediate keys, so a nested path such as
                    ' "Importers\..." works in a single call.
                    regValue = regBelneBex.OpenSubKey(strPath, True)
                    If regValue Is Nothing Then
                        regBelneBex.CreateSubKey(strPath)
                        regValue = regBelneBex.OpenSubKey(strPath, True)
                    End If
                Else
                    regValue = regBelneBex
                End If

                ' SetValue picks the registry kind from the object's type, so an Integer such as 1
                ' is stored as a DWORD and a String as a string value.
                If regValue.GetValue(strName) Is Nothing Or bolReplace = True Then
                    regValue.SetValue(strName, strValue)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Machine-wide counterpart of GetUserConfiguration under HKLM\Software\BelneBex. The keys are
    ''' opened read-only, and objDefault comes back on any absence or error; the install path,
    ''' database path and install language are read this way.
    ''' </summary>
    Public Shared Function GetMachineConfiguration(ByVal strName As String, Optional ByVal strPath As String = "", Optional ByVal objDefault As Object = Nothing) As Object
        Dim regLocalMachine As RegistryKey = Nothing
        Dim regSoftware As RegistryKey = Nothing
        Dim regBelneBex As RegistryKey = Nothing
        Dim regValue As RegistryKey = Nothing

        Try
            regLocalMachine = Registry.LocalMachine
            regSoftware = regLocalMachine.OpenSubKey("Software")
            regBelneBex = regSoftware.OpenSubKey("BelneBex")

            If Not (regBelneBex Is Nothing) Then
                If strPath <> "" Then
                    regValue = regBelneBex.OpenSubKey(strPath)
                Else
                    regValue = regBelneBex
                End If

                If Not (regValue Is Nothing) Then
                    Return regValue.GetValue(strName, objDefault)
                Else
                    Return objDefault
                End If

            Else
                Return objDefault
            End If

        Catch ex As Exception
            Return objDefault
        End Try
    End Function

    ''' <summary>
    ''' Machine-wide writer with the same create-subkey and bolReplace rules as
    ''' SetUserConfiguration. The value parameter is a String, so the value is always stored as a
    ''' string. A failed write, for example without write access to HKLM, is silently ignored.
    ''' </summary>
    Public Shared Sub SetMachineConfiguration(ByVal strName As String, ByVal strValue As String, Optional ByVal strPath As String = "", Optional ByVal bolReplace As Boolean = True)
        Dim regLocalMachine As RegistryKey = Nothing
        Dim regSoftware As RegistryKey = Nothing
        Dim regBelneBex As RegistryKey = Nothing
        Dim regValue As RegistryKey = Nothing

        Try
            regLocalMachine = Registry.LocalMachine
            regSoftware = regLocalMachine.OpenSubKey("Software", True)
            regBelneBex = regSoftware.OpenSubKey("BelneBex", True)

            If Not (regBelneBex Is Nothing) Then
                If strPath <> "" Then
                    regValue = regBelneBex.OpenSubKey(strPath, True)
                    If regValue Is Nothing Then
                        regBelneBex.CreateSubKey(strPath)
                        regValue = regBelneBex.OpenSubKey(strPath, True)
                    End If
                Else
                    regValue = regBelneBex
                End If

                If regValue.GetValue(strName) Is Nothing Or bolReplace = True Then
                    regValue.SetValue(strName, strValue)
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a str element by its id attribute. It returns InnerXml, which keeps any markup, or
    ''' plain InnerText when bolForceText is True, and falls back to the English document when the
    ''' id or the whole language file is missing. strForce only takes effect when this call triggers
    ''' loading.
    ''' </summary>
    Public Shared Function LocalizationString(ByVal intStringId As Integer, Optional ByVal strForce As String = "", Optional ByVal bolForceText As Boolean = False) As String
        If xmlLocalization Is Nothing Then
            ' When the language file failed to load, xmlLocalization is still Nothing, so every
            ' later call runs InitializeLocalization and reloads both files.
            InitializeLocalization(strForce)
        End If

        If Not (xmlLocalization Is Nothing) Then
            ' For id 10143 the query becomes /localization/str[@id = '10143'].
            Dim xmlNode As XmlNode = xmlLocalization.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")
            If xmlNode Is Nothing = False Then
                If bolForceText = True Then
                    Return xmlNode.InnerText()
                Else
                    Return xmlNode.InnerXml
                End If
            Else
                ' drop back
                Return LocalizationDefaultString(intStringId, bolForceText)
            End If
        Else
            ' drop back
            Return LocalizationDefaultString(intStringId, bolForceText)
        End If
    End Function
    ''' <summary>
    ''' Finds an element by its name attribute. xmlPath is appended straight after /localization, so
    ''' it must begin with "/"; an empty xmlPath tests the root element itself. A miss falls back to
    ''' English and finally to strName.
    ''' </summary>
    Public Shared Function LocalizationListString(ByVal strName As String, Optional ByVal strForce As String = "", Optional ByVal xmlPath As String = "") As String
        If xmlLocalization Is Nothing Then
            InitializeLocalization(strForce)
        End If

        If Not (xmlLocalization Is Nothing) Then
            Dim xmlNode As XmlNode = xmlLocalization.SelectSingleNode("/localization" & xmlPath & "[@name = '" & strName & "']")
            If xmlNode Is Nothing = False Then
                Return xmlNode.InnerXml
            Else
                Return LocalizationDefaultListString(strName, xmlPath)
            End If
        Else
            Return LocalizationDefaultListString(strName, xmlPath)
        End If
    End Function
    ''' <summary>
    ''' English-only lookup. When the id or the English file is missing, it returns the marker text
    ''' "Localization failed: " followed by the id instead of Nothing, so callers always receive a
    ''' string.
    ''' </summary>
    Public Shared Function LocalizationDefaultString(ByVal intStringId As Integer, Optional ByVal bolForceText As Boolean = False) As String
        If Not (xmlLocalizationDefault Is Nothing) Then
            Dim xmlNode As XmlNode = xmlLocalizationDefault.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")
            If xmlNode Is Nothing = False Then
                If bolForceText = True Then
                    Return xmlNode.InnerText()
                Else
                    Return xmlNode.InnerXml
                End If
            Else
                Return "Localization failed: " & intStringId
            End If
        Else
            Return "Localization failed: " & intStringId
        End If
    End Function
    ''' <summary>
    ''' Returns strName unchanged when there is no English entry, so an untranslated name is shown
    ''' as it is stored.
    ''' </summary>
    Public Shared Function LocalizationDefaultListString(ByVal strName As String, ByVal xmlPath As String) As String
        If Not (xmlLocalizationDefault Is Nothing) Then
            Dim xmlNode As XmlNode = xmlLocalizationDefault.SelectSingleNode("/localization" & xmlPath & "[@name = '" & strName & "']")
            If xmlNode Is Nothing = False Then
                Return xmlNode.InnerXml
            Else
                Return strName
            End If
        Else
            Return strName
        End If
    End Function

    ''' <summary>
    ''' Dropping both documents makes the next lookup reload them, which lets a new Language
    ''' setting, or a strForce value, take effect.
    ''' </summary>
    Public Shared Sub UnloadLocalization()
        xmlLocalization = Nothing
        xmlLocalizationDefault = Nothing
    End Sub

    ''' <summary>
    ''' Chooses strForce, otherwise the user's Language setting (default "en"), and loads
    ''' localization_&lt;language&gt;.xml from the Localization folder under the install path. Each
    ''' of the two documents is loaded independently and becomes Nothing on any load error.
    ''' </summary>
    Private Shared Sub InitializeLocalization(Optional ByVal strForce As String = "")
        Dim strLanguage As String

        If strForce <> "" Then
            strLanguage = strForce
        Else
            strLanguage = GetUserConfiguration("Language", "", "en")
        End If

        Try
            xmlLocalization = New XmlDocument
            ' The install path is concatenated directly, so the stored InstallPath has to end with
            ' a directory separator for this path to resolve.
            xmlLocalization.Load(GetInstallPath() & "Localization\localization_" & strLanguage & ".xml")
        Catch ex As Exception
            xmlLocalization = Nothing
        End Try
        Try
            xmlLocalizationDefault = New XmlDocument
            xmlLocalizationDefault.Load(GetInstallPath() & "Localization\localization_en.xml")
        Catch ex As Exception
            xmlLocalizationDefault = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw InstallPath registry value, or "" when it is unset. In that case every path
    ''' built from it becomes relative to the current directory.
    ''' </summary>
    Public Shared Function GetInstallPath()
        Return GetMachineConfiguration("InstallPath", "", "")
    End Function
    ''' <summary>
    ''' Returns the raw DatabasePath value. Callers append "Covers", "Photos" or the database file
    ''' name directly, so the value needs a trailing separator.
    ''' </summary>
    Public Shared Function GetDatabasePath()
        Return GetMachineConfiguration("DatabasePath", "", "")
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' literal, and turns "|" into
    ''' "/". For example, O'Brien|Jr becomes O''Brien/Jr. Empty input returns "", and VB string
    ''' comparison treats Nothing as empty, so Nothing also returns "".
    ''' </summary>
    Public Shared Function SecureSQL(ByVal strValue As String)
        If strValue <> "" Then
            strValue = Replace(Replace(strValue, "'", "''"), "|", "/")
            Return strValue
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads SystemBuilder.xml from the install folder and passes the Installer/Name text, framed
    ''' by a fixed marker on each side, to MD5Encryption.Verify along with the Installer/Key text.
    ''' Without the file the result is False; a file missing either node throws.
    ''' </summary>
    Public Shared Function GrantedInstaller() As Boolean
        If File.Exists(GetInstallPath() & "SystemBuilder.xml") Then
            Dim _xmlConfig As New XmlDocument
            _xmlConfig.Load(GetInstallPath() & "SystemBuilder.xml")
            Dim strKey As String = _xmlConfig.SelectSingleNode("Installer/Key").InnerText
            Dim strName As String = _xmlConfig.SelectSingleNode("Installer/Name").InnerText
            Dim MD5 As New MD5Encryption

            Return MD5.Verify("Mm2" & strName & "Mm2", strKey)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Loads the same file again only when GrantedInstaller passes, and returns the Name and Info
    ''' texts on two lines; otherwise it returns Nothing.
    ''' </summary>
    Public Shared Function GrantedInstallerText() As String
        If GrantedInstaller() = True Then
            Dim _xmlConfig As New XmlDocument
            _xmlConfig.Load(GetInstallPath() & "SystemBuilder.xml")
            Dim strName As String = _xmlConfig.SelectSingleNode("Installer/Name").InnerText
            Dim strInfo As String = _xmlConfig.SelectSingleNode("Installer/Info").InnerText

            Return strName & vbCrLf & strInfo
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the LogoGeneral path as stored, relative to the install folder, and only when that
    ''' file exists. Every other case returns Nothing.
    ''' </summary>
    Public Shared Function GrantedInstallerLogo() As String
        If GrantedInstaller() = True Then
            Dim _xmlConfig As New XmlDocument
            _xmlConfig.Load(GetInstallPath() & "SystemBuilder.xml")
            Dim strLogoGeneral As String = _xmlConfig.SelectSingleNode("Installer/LogoGeneral").InnerText

            If File.Exists(GetInstallPath() & strLogoGeneral) Then
                Return strLogoGeneral
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same rule as GrantedInstallerLogo, applied to the LogoAboutPage entry.
    ''' </summary>
    Public Shared Function GrantedInstallerAboutPageLogo() As String
        If GrantedInstaller() = True Then
            Dim _xmlConfig As New XmlDocument
            _xmlConfig.Load(GetInstallPath() & "SystemBuilder.xml")
            Dim strLogoAboutPage As String = _xmlConfig.SelectSingleNode("Installer/LogoAboutPage").InnerText

            If File.Exists(GetInstallPath() & strLogoAboutPage) Then
                Return strLogoAboutPage
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Writes five JPEG files into Covers: the full image as &lt;guid&gt;.jpg, a plain "tmb"
    ''' thumbnail, and "onl", "sbs" and "out" thumbnails, each with a 56x56 overlay in the top-right
    ''' corner. CleanUnusedCovers and DeleteTitle rely on these same prefixes.
    ''' </summary>
    Public Shared Sub SaveTitleImages(ByVal strGuid As String, ByVal imgImage As Image)
        Dim strFilenameCover As String = strGuid & ".jpg"
        Dim strFilenameThumb As String = "tmb" & strGuid & ".jpg"
        Dim strFilenameSeriesBoxSet As String = "sbs" & strGuid & ".jpg"
        Dim strFilenameOnline As String = "onl" & strGuid & ".jpg"
        Dim strFilenameOut As String = "out" & strGuid & ".jpg"

        imgImage.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strFilenameCover, System.Drawing.Imaging.ImageFormat.Jpeg)

        Dim intThumbWidth As Integer = 1
        Dim intThumbHeight As Integer = 1
        Dim intOrigWidth As Integer = imgImage.Width
        Dim intOrigHeight As Integer = imgImage.Height
        Dim bmpThumb As Bitmap
        Dim grlThumb As Graphics

        ' Fits the image inside a 100x140 box while keeping its aspect ratio by comparing
        ' width/100 with height/140. A 500x600 image gives 5 > 4.29, so 100x120; a 300x600 image
        ' gives 3 < 4.29, so 70x140. Smaller images are scaled up the same way.
        If intOrigWidth / 100 > intOrigHeight / 140 Then
            intThumbWidth = 100
            intThumbHeight = CInt(intOrigHeight * (100 / intOrigWidth))
        Else
            intThumbWidth = CInt(intOrigWidth * (140 / intOrigHeight))
            intThumbHeight = 140
        End If

        ' The Bitmap constructor already produces a scaled copy; drawing over it again with
        ' HighQualityBicubic replaces that with a smoother resize.
        bmpThumb = New Bitmap(imgImage, intThumbWidth, intThumbHeight)
        grlThumb = Graphics.FromImage(bmpThumb)
        grlThumb.InterpolationMode = InterpolationMode.HighQualityBicubic
        grlThumb.DrawImage(imgImage, 0, 0, intThumbWidth, intThumbHeight)
        bmpThumb.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strFilenameThumb, ImageFormat.Jpeg)

        bmpThumb.Dispose()

        Dim bmpOnline As Bitmap
        Dim grlOnline As Graphics

        bmpOnline = New Bitmap(imgImage, intThumbWidth, intThumbHeight)
        grlOnline = Graphics.FromImage(bmpOnline)
        grlOnline.InterpolationMode = InterpolationMode.HighQualityBicubic
        grlOnline.DrawImage(imgImage, 0, 0, intThumbWidth, intThumbHeight)
        ' The overlay starts at intThumbWidth - 56, so on a 70-pixel-wide thumbnail it is drawn
        ' from x = 14. The overlay image is read from the Images folder under the install path on
        ' every call.
        grlOnline.DrawImage(Image.FromFile(GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "Online.png"), intThumbWidth - 56, 0, 56, 56)
        bmpOnline.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strFilenameOnline, ImageFormat.Jpeg)

        bmpOnline.Dispose()

        Dim bmpSeriesBoxSet As Bitmap
        Dim grlSeriesBoxSet As Graphics

        bmpSeriesBoxSet = New Bitmap(imgImage, intThumbWidth, intThumbHeight)
        grlSeriesBoxSet = Graphics.FromImage(bmpSeriesBoxSet)
        grlSeriesBoxSet.InterpolationMode = InterpolationMode.HighQualityBicubic
        grlSeriesBoxSet.DrawImage(imgImage, 0, 0, intThumbWidth, intThumbHeight)
        ' Same construction as the online variant, using the SeriesBoxSet overlay and the "sbs"
        ' prefix.
        grlSeriesBoxSet.DrawImage(Image.FromFile(GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "SeriesBoxSet.png"), intThumbWidth - 56, 0, 56, 56)
        bmpSeriesBoxSet.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strFilenameSeriesBoxSet, ImageFormat.Jpeg)

        bmpSeriesBoxSet.Dispose()

        Dim bmpOut As Bitmap
        Dim grlOut As Graphics

        bmpOut = New Bitmap(imgImage, intThumbWidth, intThumbHeight)
        grlOut = Graphics.FromImage(bmpOut)
        grlOut.InterpolationMode = InterpolationMode.HighQualityBicubic
        grlOut.DrawImage(imgImage, 0, 0, intThumbWidth, intThumbHeight)
        ' Same construction again, using the Out overlay and the "out" prefix.
        grlOut.DrawImage(Image.FromFile(GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "Out.png"), intThumbWidth - 56, 0, 56, 56)
        bmpOut.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strFilenameOut, ImageFormat.Jpeg)

        bmpOut.Dispose()
    End Sub

    ''' <summary>
    ''' Any failure sleeps intWaitTime milliseconds and recurses with intRetryNumber + 1, and the
    ''' exception is thrown once intRetryNumber reaches intRetryTimes. With the defaults of 5 and
    ''' 1000, that means up to six attempts with about one second between them. Each attempt has a
    ''' 10-second timeout, and the caller receives the open response stream.
    ''' </summary>
    Public Shared Function DownloadWebDataStream(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As Stream
        Try
            ' A URL whose scheme does not produce an HttpWebRequest fails the cast here and goes
            ' through the same retry path as a network error.
            Dim imgWebRequest As HttpWebRequest = DirectCast(WebRequest.Create(strUrl), HttpWebRequest)
            imgWebRequest.Timeout = 10000
            Dim imgWebResponse As WebResponse = imgWebRequest.GetResponse()
            If imgWebResponse Is Nothing = False Then
                Return imgWebResponse.GetResponseStream()
            Else
                Throw (New Exception("Could not load data from URL: " & strUrl))
            End If
        Catch ex As Exception
            If intRetryNumber = intRetryTimes Then
                Throw (New Exception("Could not load data from URL: " & strUrl))
            Else
                Threading.Thread.Sleep(intWaitTime)
                Return DownloadWebDataStream(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up the extension, including its leading dot, under HKEY_CLASSES_ROOT and maps its
    ''' PerceivedType value video, image or audio to "Video", "Image" or "Music". Everything else
    ''' becomes "None". Each result, "None" included, is cached in dicExtentions, whose string keys
    ''' compare case-sensitively, so ".AVI" and ".avi" get separate entries.
    ''' </summary>
    Public Shared Function GetPerceivedType(ByVal strExtention As String)
        Dim strPerceivedType As String = "None"
        If dicExtentions.Contains(strExtention) = True Then
            Return dicExtentions.Item(strExtention)
        Else
            Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(strExtention)
            If regKey Is Nothing = False Then
                Dim objValue As Object

                objValue = regKey.GetValue("PerceivedType")

                If objValue Is Nothing = False Then
                    ' LCase makes the match against the registry value case-insensitive.
                    Select Case LCase(objValue.ToString)
                        Case "video"
                            strPerceivedType = "Video"
                        Case "image"
                            strPerceivedType = "Image"
                        Case "audio"
                            strPerceivedType = "Music"
                    End Select
                End If

                regKey.Close()
            End If

            dicExtentions.Add(strExtention, strPerceivedType)

            Return strPerceivedType
        End If
    End Function

    ''' <summary>
    ''' Opens the log in append mode for every call and writes one line of timestamp, " - " and the
    ''' message, then closes the file. Any error is discarded. The log file lives in the install
    ''' folder.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal strString As String)
        Try
            strLogger = New StreamWriter(Common.GetInstallPath & "belnebex.log.txt", True, System.Text.Encoding.Default)
            strLogger.WriteLine(Now.ToString & " - " & strString)
            strLogger.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads collection numbers in descending order and returns the first one plus one, so a top
    ''' value of 7 gives "8". It returns "" when that first value is null and 1 when the table has
    ''' no rows. Without a caller connection it opens and closes its own connection to belnebex.mdb;
    ''' a connection the caller supplies is left open.
    ''' </summary>
    Public Shared Function GetNextCollectionNumber(Optional ByVal objConn As OleDb.OleDbConnection = Nothing) As String
        Dim bolClose As Boolean = False

        If objConn Is Nothing Then
            objConn = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
            objConn.Open()

            bolClose = True
        End If

        Dim objCmd As OleDb.OleDbCommand = objConn.CreateCommand
        objCmd.CommandText = "SELECT intCollectionNumber FROM tblTitles ORDER BY intCollectionNumber DESC"
        Dim rdrTitles As OleDb.OleDbDataReader = objCmd.ExecuteReader
        If rdrTitles.Read Then
            Dim intLastCollectionNumber As Integer = -1
            If rdrTitles.IsDBNull(0) = False Then
                intLastCollectionNumber = rdrTitles.GetValue(0)
            End If
            rdrTitles.Close()
            If bolClose = True Then
                objConn.Close()
            End If
            If intLastCollectionNumber = -1 Then
                Return ""
            Else
                Return intLastCollectionNumber + 1
            End If
        Else
            rdrTitles.Close()
            If bolClose = True Then
                objConn.Close()
            End If
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Rewrites the disc rows of a title. When bolPreserveDiscLocations is True, it first copies
    ''' the stored location type, location and slot into items whose LocationType is 3. It then
    ''' deletes every disc row of the title and inserts one row per item. The reads must happen
    ''' before the delete, because that delete removes the stored values.
    ''' </summary>
    Public Shared Function UpdateTitleDiscs(ByVal intTitleId As Integer, ByVal aryItemDiscs As ArrayList, ByVal bolPreserveDiscLocations As Boolean, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand
        Dim rdrValues As OleDb.OleDbDataReader

        If bolPreserveDiscLocations = True Then
            Dim discItem As DiscListItem

            objCmd = objConn.CreateCommand
            objCmd.CommandText = "SELECT COUNT(intId) FROM tblDiscs WHERE intTitle = " & intTitleId
            Dim intCount As Integer = objCmd.ExecuteScalar
            ' With exactly one stored disc, the first item is matched by title alone, so a changed
            ' label still keeps its location. This branch reads Item(0), so an empty list here
            ' raises an exception.
            If intCount = 1 Then
                discItem = aryItemDiscs.Item(0)
                If discItem.LocationType = 3 Then
                    objCmd = objConn.CreateCommand
                    objCmd.CommandText = "SELECT intLocation, nvcLocation, nvcSlot FROM tblDiscs WHERE intTitle = " & intTitleId
                    rdrValues = objCmd.ExecuteReader()
                    If rdrValues.Read = True Then
                        ' A null stored location type keeps 3; null location and slot become "".
                        Dim intLocationType As Integer = 3
                        If rdrValues.IsDBNull(0) = False Then
                            intLocationType = rdrValues.GetValue(0)
                        End If
                        Dim strLocation As String = ""
                        If rdrValues.IsDBNull(1) = False Then
                            strLocation = rdrValues.GetValue(1)
                        End If
                        Dim strSlot As String = ""
                        If rdrValues.IsDBNull(2) = False Then
                            strSlot = rdrValues.GetValue(2)
                        End If

                        discItem.LocationType = intLocationType
                        discItem.Location = strLocation
                        discItem.Slot = strSlot
                    End If
                    rdrValues.Close()
                End If
            Else
                ' With zero or several stored discs, each type-3 item is matched by title and
                ' label, and items without a matching row keep their current values.
                For Each discItem In aryItemDiscs
                    If discItem.LocationType = 3 Then
                        objCmd = objConn.CreateCommand
                        objCmd.CommandText = "SELECT intLocation, nvcLocation, nvcSlot FROM tblDiscs WHERE intTitle = " & intTitleId & " AND nvcLabel = '" & Common.SecureSQL(discItem.Label) & "'"
                        rdrValues = objCmd.ExecuteReader()
                        If rdrValues.Read = True Then
                            Dim intLocationType As Integer = 3
                            If rdrValues.IsDBNull(0) = False Then
                                intLocationType = rdrValues.GetValue(0)
                            End If
                            Dim strLocation As String = ""
                            If rdrValues.IsDBNull(1) = False Then
                                strLocation = rdrValues.GetValue(1)
                            End If
                            Dim strSlot As String = ""
                            If rdrValues.IsDBNull(2) = False Then
                                strSlot = rdrValues.GetValue(2)
                            End If

                            discItem.LocationType = intLocationType
                            discItem.Location = strLocation
                            discItem.Slot = strSlot
                        End If
                        rdrValues.Close()
                    End If
                Next
            End If
        End If

        objCmd = objConn.CreateCommand()
        objCmd.CommandText = "DELETE FROM tblDiscs WHERE intTitle = " & intTitleId
        objCmd.ExecuteNonQuery()

        Dim item As DiscListItem
        For Each item In aryItemDiscs
            Dim strLabel As String = ""
            strLabel = item.Label
            Dim intLocationType As Integer = item.LocationType
            Dim strLocation As String = ""
            strLocation = item.Location
            Dim strSlot As String = item.Slot


            objCmd = objConn.CreateCommand()
            objCmd.CommandText = "INSERT INTO tblDiscs (intTitle, nvcLabel, intLocation, nvcLocation, nvcSlot) VALUES (" & intTitleId & ", '" & Common.SecureSQL(strLabel) & "', " & intLocationType & ", '" & Common.SecureSQL(strLocation) & "', '" & Common.SecureSQL(strSlot) & "')"
            objCmd.ExecuteNonQuery()
        Next
    End Function
    ''' <summary>
    ''' Delete-then-insert rewrite of a title's series links. Concatenating the Boolean places the
    ''' word True or False into the SQL text.
    ''' </summary>
    Public Shared Function UpdateTitleSeries(ByVal intTitleId As Integer, ByVal aryItemSeries As ArrayList, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand

        objCmd = objConn.CreateCommand()
        objCmd.CommandText = "DELETE FROM tblTitleSeries WHERE intTitle = " & intTitleId
        objCmd.ExecuteNonQuery()

        Dim itsItem As SeriesListItem
        For Each itsItem In aryItemSeries
            Dim intTitleSerieId As Integer = itsItem.TitleId
            Dim bolExcludeHolder As Boolean = itsItem.ExcludeHolder

            objCmd = objConn.CreateCommand()
            objCmd.CommandText = "INSERT INTO tblTitleSeries (intTitle, intTitleSerie, bitExcludeHolder) VALUES (" & intTitleId & ", " & intTitleSerieId & ", " & bolExcludeHolder & ")"
            objCmd.ExecuteNonQuery()
        Next
    End Function
    ''' <summary>
    ''' Replaces all genre links of a title with one row per item, each using the item's Item value
    ''' as the genre id.
    ''' </summary>
    Public Shared Function UpdateTitleGenres(ByVal intTitleId As Integer, ByVal aryItemGenres As ArrayList, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand

        objCmd = objConn.CreateCommand()
        objCmd.CommandText = "DELETE FROM tblTitleGenre WHERE intTitle = " & intTitleId
        objCmd.ExecuteNonQuery()

        Dim litItem As ListItem
        For Each litItem In aryItemGenres
            Dim intGenre As Integer = litItem.Item

            objCmd = objConn.CreateCommand()
            objCmd.CommandText = "INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (" & intTitleId & ", " & intGenre & ")"
            objCmd.ExecuteNonQuery()
        Next
    End Function
    ''' <summary>
    ''' Same delete-then-insert rewrite as the genres, applied to category links.
    ''' </summary>
    Public Shared Function UpdateTitleCategories(ByVal intTitleId As Integer, ByVal aryItemCategories As ArrayList, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand

        objCmd = objConn.CreateCommand()
        objCmd.CommandText = "DELETE FROM tblTitleCategory WHERE intTitle = " & intTitleId
        objCmd.ExecuteNonQuery()

        Dim ctyItem As ListItem
        For Each ctyItem In aryItemCategories
            Dim intCategory As Integer = ctyItem.Item

            objCmd = objConn.CreateCommand()
            objCmd.CommandText = "INSERT INTO tblTitleCategory (intTitle, intCategory) VALUES (" & intTitleId & ", " & intCategory & ")"
            objCmd.ExecuteNonQuery()
        Next
    End Function
    ''' <summary>
    ''' Deletes the title's actor links, then resolves each actor by exact name, inserting a
    ''' tblActors row with image and biography when none exists. It reads the id back by name and
    ''' links it with the character text. An actor row that already exists is not updated.
    ''' </summary>
    Public Shared Function UpdateTitleActors(ByVal intTitleId As Integer, ByVal aryItemActors As ArrayList, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand
        Dim rdrValues As OleDb.OleDbDataReader

        objCmd = objConn.CreateCommand()
        objCmd.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & intTitleId
        objCmd.ExecuteNonQuery()

        ' Insert actors
        Dim actItem As PersonListItem
        For Each actItem In aryItemActors
            objCmd = objConn.CreateCommand()
            objCmd.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & Common.SecureSQL(actItem.Name) & "'"
            rdrValues = objCmd.ExecuteReader()

            Dim intActorId As Integer = 0
            If rdrValues.Read = False Then
                rdrValues.Close()

                objCmd = objConn.CreateCommand()
                objCmd.CommandText = "INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography) VALUES ('" & Common.SecureSQL(actItem.Name) & "', '" & Common.SecureSQL(actItem.ImageFile) & "', " & actItem.ImageWidth & ", " & actItem.ImageHeight & ", '" & Common.SecureSQL(actItem.Biography) & "')"
                objCmd.ExecuteNonQuery()

                objCmd = objConn.CreateCommand()
                objCmd.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & Common.SecureSQL(actItem.Name) & "'"
                rdrValues = objCmd.ExecuteReader()
                If rdrValues.Read Then
                    intActorId = rdrValues.GetValue(0)
                End If
                rdrValues.Close()

            Else
                intActorId = rdrValues.GetValue(0)
                rdrValues.Close()
            End If

            ' An id of 0 means the lookup after the insert found nothing, so no link row is
            ' written for that actor.
            If intActorId <> 0 Then
                objCmd = objConn.CreateCommand()
                objCmd.CommandText = "INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (" & intTitleId & "," & intActorId & ",'" & Common.SecureSQL(actItem.Character) & "')"
                objCmd.ExecuteNonQuery()
            End If
        Next
    End Function
    ''' <summary>
    ''' For every item not yet DataLoaded, it fills image and biography fields from the tblActors
    ''' row with the same name. When there is no such row, it fetches them from the plugin
    ''' registered for the item's DataProvider. It writes nothing to the database itself; running it
    ''' before UpdateTitleActors lets that method store the fields for new actors.
    ''' </summary>
    Public Shared Function UpdateActorData(ByVal aryItemActors As ArrayList, ByVal hshDataProviders As Hashtable, ByVal Status As Object, ByVal objConn As OleDbConnection)
        Dim objCmd As OleDb.OleDbCommand = objConn.CreateCommand
        Dim rdrActors As OleDb.OleDbDataReader
        Dim actItem As PersonListItem
        Dim objPlugin As Object
        Dim strDataProviderId As String

        For Each actItem In aryItemActors
            If actItem.DataLoaded = False Then
                objCmd = objConn.CreateCommand
                objCmd.CommandText = "SELECT nvcImage, intImageWidth, intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId FROM tblActors WHERE nvcName = '" & Common.SecureSQL(actItem.Name) & "'"
                rdrActors = objCmd.ExecuteReader
                If rdrActors.Read = False Then
                    Dim objXml As XmlDocument
                    Dim xmlNode As XmlNode

                    ' Items whose DataProvider has no entry in the hashtable get Nothing here, and
                    ' the late-bound calls below then throw.
                    objPlugin = hshDataProviders.Item(actItem.DataProvider)
                    strDataProviderId = actItem.DataProviderId

                    ' Status is late-bound and needs a Text property; the %1 in string 10143 is
                    ' replaced with the actor's name.
                    Status.Text = Replace(LocalizationString(10143), "%1", actItem.Name)

                    Threading.Thread.Sleep(100)

                    objXml = New XmlDocument

                    objXml = objPlugin.RetrievePerson(strDataProviderId)

                    If objXml Is Nothing = False Then
                        xmlNode = objXml.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")
                        If xmlNode Is Nothing = False Then
                            ' The headshot's Location node must hold a file path that
                            ' Image.FromFile can open. A copy is saved as Photos\<new guid>.jpg,
                            ' and that guid is kept as ImageFile.
                            Dim imgCover As Image = Image.FromFile(xmlNode.SelectSingleNode("Location").InnerText)
                            Dim idName As Guid = Guid.NewGuid
                            Dim strGuid As String = idName.ToString

                            imgCover.Save(Common.GetDatabasePath & "Photos" & Path.DirectorySeparatorChar & strGuid & ".jpg", ImageFormat.Jpeg)
                            actItem.ImageFile = strGuid
                            actItem.ImageWidth = imgCover.Width
                            actItem.ImageHeight = imgCover.Height
                            imgCover.Dispose()
                        End If

                        If objXml.SelectSingleNode("Person/Biography") Is Nothing = False Then
                            actItem.Biography = objXml.SelectSingleNode("Person/Biography").InnerText
                        End If
                    End If

                    ' ReleasePerson runs whether or not RetrievePerson returned a document.
                    objPlugin.ReleasePerson(strDataProviderId)
                Else
                    ' A null stored image or biography leaves the item's current value in place,
                    ' while null dimensions become 0.
                    If rdrActors.IsDBNull(0) = False Then
                        actItem.ImageFile = rdrActors.GetValue(0)
                    End If
                    If rdrActors.IsDBNull(1) = False Then
                        actItem.ImageWidth = rdrActors.GetValue(1)
                    Else
                        actItem.ImageWidth = 0
                    End If
                    If rdrActors.IsDBNull(2) = False Then
                        actItem.ImageHeight = rdrActors.GetValue(2)
                    Else
                        actItem.ImageHeight = 0
                    End If
                    If rdrActors.IsDBNull(3) = False Then
                        actItem.Biography = rdrActors.GetValue(3)
                    End If
                End If

                rdrActors.Close()
            End If
        Next
    End Function

    ''' <summary>
    ''' Takes each file in Covers, strips the folder and extension, and strips one tmb, sbs, onl or
    ''' out prefix, so "tmbABC.jpg" becomes "ABC". It deletes the file when no title has that
    ''' nvcCover value, and ignores delete errors. A file name without a dot makes Left receive -1
    ''' and throw.
    ''' </summary>
    Public Shared Sub CleanUnusedCovers(ByVal objConn As OleDbConnection)
        Dim objCmd As OleDbCommand = objConn.CreateCommand
        Dim strFiles() As String = Directory.GetFiles(Common.GetDatabasePath() & "Covers")
        Dim strImage As String
        Dim strTitleId As String

        For Each strImage In strFiles
            strTitleId = Right(strImage, Len(strImage) - InStrRev(strImage, Path.DirectorySeparatorChar))
            strTitleId = Left(strTitleId, InStrRev(strTitleId, ".") - 1)
            If Left(strTitleId, 3) = "sbs" Or Left(strTitleId, 3) = "tmb" Or Left(strTitleId, 3) = "onl" Or Left(strTitleId, 3) = "out" Then
                strTitleId = Right(strTitleId, Len(strTitleId) - 3)
            End If
            objCmd = objConn.CreateCommand
            objCmd.CommandText = "SELECT intID FROM tblTitles WHERE nvcCover = '" & Common.SecureSQL(strTitleId) & "'"
            Dim rdrTitles As OleDbDataReader = objCmd.ExecuteReader
            If rdrTitles.Read = False Then
                Try
                    File.Delete(strImage)
                Catch ex As Exception

                End Try
            End If
            rdrTitles.Close()
        Next
    End Sub

    ''' <summary>
    ''' Opens its own connection and deletes the five cover files named after the title's nvcCover.
    ''' A file error is shown in a message box, and the row deletion continues regardless. It then
    ''' removes the title row and its disc, actor, category, genre and series link rows; tblActors
    ''' rows stay.
    ''' </summary>
    Public Shared Sub DeleteTitle(ByVal intId As Integer)
        Dim strCover As String

        Dim cnnDatabase As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        cnnDatabase.Open()
        Dim cmdUpdate As OleDb.OleDbCommand = cnnDatabase.CreateCommand

        cmdUpdate.CommandText = "SELECT nvcCover FROM tblTitles WHERE intId = " & intId
        ' Convert.ToString turns both a missing row (Nothing) and a null cover into "", so either
        ' case skips the file deletion.
        strCover = Convert.ToString(cmdUpdate.ExecuteScalar)

        If strCover Is Nothing = False Then
            If strCover <> "" Then
                Try
                    If File.Exists(Common.GetDatabasePath() & "Covers\" & strCover & ".jpg") Then
                        File.Delete(Common.GetDatabasePath() & "Covers\" & strCover & ".jpg")
                    End If

                    If File.Exists(Common.GetDatabasePath() & "Covers\tmb" & strCover & ".jpg") Then
                        File.Delete(Common.GetDatabasePath() & "Covers\tmb" & strCover & ".jpg")
                    End If

                    If File.Exists(Common.GetDatabasePath() & "Covers\onl" & strCover & ".jpg") Then
                        File.Delete(Common.GetDatabasePath() & "Covers\onl" & strCover & ".jpg")
                    End If

                    If File.Exists(Common.GetDatabasePath() & "Covers\out" & strCover & ".jpg") Then
                        File.Delete(Common.GetDatabasePath() & "Covers\out" & strCover & ".jpg")
                    End If

                    If File.Exists(Common.GetDatabasePath() & "Covers\sbs" & strCover & ".jpg") Then
                        File.Delete(Common.GetDatabasePath() & "Covers\sbs" & strCover & ".jpg")
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End If

        ' The title row and each linked table are cleared one after another on the same command
        ' object, by id.
        cmdUpdate.CommandText = "DELETE FROM tblTitles WHERE intId = " & intId
        cmdUpdate.ExecuteNonQuery()
        cmdUpdate.CommandText = "DELETE FROM tblDiscs WHERE intTitle = " & intId
        cmdUpdate.ExecuteNonQuery()
        cmdUpdate.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & intId
        cmdUpdate.ExecuteNonQuery()
        cmdUpdate.CommandText = "DELETE FROM tblTitleCategory WHERE intTitle = " & intId
        cmdUpdate.ExecuteNonQuery()
        cmdUpdate.CommandText = "DELETE FROM tblTitleGenre WHERE intTitle = " & intId
        cmdUpdate.ExecuteNonQuery()
        cmdUpdate.CommandText = "DELETE FROM tblTitleSeries WHERE intTitle = " & intId
        cmdUpdate.ExecuteNonQuery()

        cnnDatabase.Close()
    End Sub

End Class
