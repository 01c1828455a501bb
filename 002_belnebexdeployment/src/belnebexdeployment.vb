' Installer component run by the setup program. Install seeds machine and user registry settings
' and imports values from an older XML config file. It then moves in an older collection database
' and image folders, rewrites stored image paths to the install folder, writes a Media Center
' descriptor and, if requested, start-menu registry entries, and finally warns when the database
' version is low. OnCommitted can open a donation page, and Uninstall removes the descriptor and
' the two extensibility keys. Install depends on the setup passing TargetDir, and optionally
' AllUsers, StartPageMenu and Donation, through Context.Parameters. Its steps run in a fixed
' order: the language code found first feeds the settings and the start-menu title, and the
' database swap comes before the path rewrite and the version check.
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Win32

''' <summary>
''' RunInstallerAttribute(True) lets the setup's installer tooling find and create this class; it
''' then calls the Install, Uninstall and OnCommitted overrides below.
''' </summary>
<RunInstallerAttribute(True)> Public Class belnebexdeployment

    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Holds designer-created components; InitializeComponent fills it and Dispose releases it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Owned components are released only on an explicit Dispose, not during finalization, and
        ' before the base installer cleans up.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    'Do not modify the following code with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New Container
    End Sub
  
    ''' <summary>
    ''' Runs after the install transaction has been committed, so the donation page can only open
    ''' once installation succeeded; the Donation parameter must be exactly "1".
    ''' </summary>
    Protected Overloads Overrides Sub OnCommitted(ByVal savedState As System.Collections.IDictionary)

        ' Donation wanted
        If Context.Parameters("Donation") = "1" Then
          ' Starts Internet Explorer by executable name with a payment-page URL; an exception from
          ' Process.Start is not caught here.
          System.Diagnostics.Process.Start( _
          "iexplore", _
          "https://www.paypal.com/cgi-bin/webscr?cmd=_xclick" & _
          "&business=donate@media.example" & _
          "&item_name=My+Movies" & _
          "&currency_code=USD" & _
          "&no_note=1" & _
          "&no_shipping=1")
        End If

    End Sub

    Public Overrides Sub Install(ByVal savedState As IDictionary)
        ' The base Install runs first, so the installer's own state is recorded before this method
        ' changes the registry, files and database.
        MyBase.Install(savedState)

        ' Supplied by the setup as custom action data. Every path below is built by plain
        ' concatenation, e.g. TargetDir & "belnebex.mdb", so the value is expected to end with a
        ' backslash.
        Dim TargetDir As String = Context.Parameters("TargetDir")

        ' Declared here but set only near the end, from the tblDatabase query.
        Dim intVersion As Integer

        ' Stays "en" unless a localization file matches the machine's language setting; the chosen
        ' code feeds InstallLanguage, the user Language setting and the start-menu title lookup.
        Dim strLanguageCode As String = "en"
        ' Any failure in the search, such as a missing Localization folder or an XML file that
        ' won't load, is swallowed; whatever code was found before the failure, or "en", is kept.
        Try

            ' get the KeyPath from the MachineLanguage registry that contains the Alpha Code of the Local Language
            ' KeyPath is in the form of HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Nls\Language
            '   and it is the "Default" Value in that path we are interested in.

            ' and now the good stuff, do the requested Key path
            Dim RegMachine As RegistryKey = Registry.LocalMachine
            ' Opened read-only; if the key is absent the search is skipped and the default code
            ' stays.
            Dim RegLanguageGroup As RegistryKey = RegMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Nls\Language")
            If RegLanguageGroup IsNot Nothing Then
                Dim stringLanguageCode As String = Nothing

                ' Reads the value named "Default" under that key, not the key's unnamed default
                ' value.
                stringLanguageCode = RegLanguageGroup.GetValue("Default")

                Dim files() As String = Directory.GetFiles(TargetDir & "Localization")

                Dim XmlDoc As XmlDocument
                ' Every file is scanned with no early exit, so when several files list the same
                ' number the last one in enumeration order wins.
                For Each strFile As String In files
                    XmlDoc = New XmlDocument
                    XmlDoc.Load(strFile)
                    Dim nodes As XmlNodeList = XmlDoc.SelectNodes("localization/number")
                    For Each node As XmlNode In nodes
                        ' The match ignores case, and every localization/number node in a file is
                        ' tested, so one file may claim several language numbers.
                        If LCase(node.InnerText) = LCase(stringLanguageCode) Then
                            Dim strFileName As String = System.IO.Path.GetFileName(strFile)
                            ' Takes the text between the first underscore and the last dot of the
                            ' file name. Example: "localization_fr.xml" has "_" at 13 and "." at
                            ' 16, so Mid starts at 14 with length 16 - 13 - 1 = 2, giving "fr".
                            strLanguageCode = Mid(strFileName, InStr(strFileName, "_") + 1, InStrRev(strFileName, ".") - InStr(strFileName, "_") - 1)
                        End If
                    Next
                Next

            End If
        Catch ex As Exception
        End Try

        ' Configure Machine
        SetMachineConfiguration("DatabasePath", TargetDir, "", False)
        ' Every machine setting here passes bolReplace False, so values left by an earlier
        ' installation, DatabasePath included, are kept and only missing ones are seeded.
        SetMachineConfiguration("WebService", "http://webservices.media.example/", "", False)
        SetMachineConfiguration("InstallLanguage", strLanguageCode, "", False)
        SetMachineConfiguration("MPAA_MaxAllowed", "", "Restrictions\Default", False)
        ' The Integer 0 is stored as a DWORD under Restrictions\Default, beside the empty-string
        ' MPAA_MaxAllowed above; both are written only if absent.
        SetMachineConfiguration("Category_Restrict", 0, "Restrictions\Default", False)


        ' Removes machine-wide values; DeleteMachineConfiguration passes False for throwing on a
        ' missing value, so names that are not present are ignored.
        DeleteMachineConfiguration("ActorDirectorView")
        DeleteMachineConfiguration("DVDCopySource-DriveRoots")
        DeleteMachineConfiguration("DVDCopySource-VideoFolders")
        DeleteMachineConfiguration("SaveLastView")
        DeleteMachineConfiguration("ShowChangeData")
        DeleteMachineConfiguration("ShowRemoveTitle")
        DeleteMachineConfiguration("ShowTitleLocation")
        DeleteMachineConfiguration("ShowWatchedStatus")
        DeleteMachineConfiguration("TitleView")
        ' Unlike the values above, MediaFolders is a subkey and is removed together with
        ' everything beneath it.
        DeleteMachineConfigurationKey("MediaFolders")

        ' Configure User
        SetUserConfiguration("Language", strLanguageCode, "", False)

        ' Importing old configuration
        ' Does the file exist in the target location ?
        If IO.File.Exists(TargetDir & "belnebex.exe.config") Then
            ' Everything inside this block runs only when the older config file is present, so a
            ' fresh installation writes none of these imported user settings.
            Dim XmlDoc As New XmlDocument
            XmlDoc.Load(TargetDir & "belnebex.exe.config")

            Dim Node As XmlNode
            Dim NodeList As XmlNodeList

            ' Import DVD Profiler
            Dim strDVDProfilerPath As String = "C:\Program Files\InterVocative Software\DVD Profiler"
            ' Each import follows one pattern: a hard-coded default, an appSettings add element
            ' located by its key attribute, and GetNodeAttribute returning the value attribute or
            ' the default when it is missing.
            Dim NodeDVDProfilerPath As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'DVDProfilerPath']")
            If NodeDVDProfilerPath IsNot Nothing Then
                strDVDProfilerPath = GetNodeAttribute(NodeDVDProfilerPath, "value", strDVDProfilerPath)
            End If
            ' Written under HKCU without replacing; Registry.CurrentUser is the hive of the
            ' account running the setup process.
            SetUserConfiguration("SourceDirectory", strDVDProfilerPath, "Importers\DVD Profiler", False)

            Dim strDVDProfilerFile As String = "C:\collection.xml"
            Dim NodeDVDProfilerFile As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'DVDProfilerFile']")
            If NodeDVDProfilerFile IsNot Nothing Then
                strDVDProfilerFile = GetNodeAttribute(NodeDVDProfilerFile, "value", strDVDProfilerFile)
            End If
            SetUserConfiguration("SourceFile", strDVDProfilerFile, "Importers\DVD Profiler", False)


            ' Import D-Tools
            Dim strDTools As String = "c:\program files\d-tools\daemon.exe"
            Dim NodeDTools As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'D-Tools']")
            If NodeDTools IsNot Nothing Then
                strDTools = GetNodeAttribute(NodeDTools, "value", strDTools)
            End If
            ' These three calls omit the last argument, so bolReplace defaults to True and
            ' existing ImageMounter values are overwritten, unlike the other imported settings.
            SetUserConfiguration("Path", strDTools, "ImageMounter")
            ' The doubled quotes store the text -mount 0,"{0}", with the {0} placeholder kept
            ' literally.
            SetUserConfiguration("ParmsMount", "-mount 0,""{0}""", "ImageMounter")
            SetUserConfiguration("ParmsUnmount", "-unmount 0", "ImageMounter")


            ' Optimize for mouse
            Dim intOptimizeForMouse As Integer = 0
            Dim NodeOptimizeForMouse As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'OptimizeForMouse']")
            If NodeOptimizeForMouse IsNot Nothing Then
                ' Only the exact string "True" maps to 1; "true", "False", a missing attribute or
                ' a missing node all leave 0.
                Dim strValue As String = GetNodeAttribute(NodeOptimizeForMouse, "value", "False")
                If strValue = "True" Then
                    intOptimizeForMouse = 1
                End If
            End If
            ' Passed as an Integer, so it is stored as a DWORD rather than as the text from the
            ' XML.
            SetUserConfiguration("MouseOptimize", intOptimizeForMouse, "", False)

            ' DataProvider
            Dim strDataProvider As String = "IMDB.com"
            Dim NodeDataProvider As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'LastDataProvider']")
            If NodeDataProvider IsNot Nothing Then
                strDataProvider = GetNodeAttribute(NodeDataProvider, "value", strDataProvider)
            End If
            SetUserConfiguration("DataProvider", strDataProvider, "", False)

            ' Button1Function
            Dim strButton1Function As String = "Last Added"
            ' The three button pairs repeat the same lookup; each Function key has a non-empty
            ' default, while each FunctionType defaults to an empty string that is still written
            ' as a value.
            Dim NodeButton1Function As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button1Function']")
            If NodeButton1Function IsNot Nothing Then
                strButton1Function = GetNodeAttribute(NodeButton1Function, "value", strButton1Function)
            End If
            SetUserConfiguration("Button1Function", strButton1Function, "", False)

            ' Button1FunctionType
            Dim strButton1FunctionType As String = ""
            Dim NodeButton1FunctionType As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button1FunctionType']")
            If NodeButton1FunctionType IsNot Nothing Then
                strButton1FunctionType = GetNodeAttribute(NodeButton1FunctionType, "value", strButton1FunctionType)
            End If
            SetUserConfiguration("Button1FunctionType", strButton1FunctionType, "", False)

            ' Button2Function
            Dim strButton2Function As String = "Not Watched"
            Dim NodeButton2Function As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button2Function']")
            If NodeButton2Function IsNot Nothing Then
                strButton2Function = GetNodeAttribute(NodeButton2Function, "value", strButton2Function)
            End If
            SetUserConfiguration("Button2Function", strButton2Function, "", False)

            ' Button2FunctionType
            Dim strButton2FunctionType As String = ""
            Dim NodeButton2FunctionType As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button2FunctionType']")
            If NodeButton2FunctionType IsNot Nothing Then
                strButton2FunctionType = GetNodeAttribute(NodeButton2FunctionType, "value", strButton2FunctionType)
            End If
            SetUserConfiguration("Button2FunctionType", strButton2FunctionType, "", False)

            ' Button3Function
            Dim strButton3Function As String = "Genres"
            Dim NodeButton3Function As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button3Function']")
            If NodeButton3Function IsNot Nothing Then
                strButton3Function = GetNodeAttribute(NodeButton3Function, "value", strButton3Function)
            End If
            SetUserConfiguration("Button3Function", strButton3Function, "", False)

            ' Button3FunctionType
            Dim strButton3FunctionType As String = ""
            Dim NodeButton3FunctionType As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'Button3FunctionType']")
            If NodeButton3FunctionType IsNot Nothing Then
                strButton3FunctionType = GetNodeAttribute(NodeButton3FunctionType, "value", strButton3FunctionType)
            End If
            SetUserConfiguration("Button3FunctionType", strButton3FunctionType, "", False)

            ' DefaultPlayer
            Dim strDefaultPlayer As String = ""
            Dim NodeDefaultPlayer As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'DefaultPlayer']")
            If NodeDefaultPlayer IsNot Nothing Then
                strDefaultPlayer = GetNodeAttribute(NodeDefaultPlayer, "value", strDefaultPlayer)
            End If
            SetUserConfiguration("DefaultPlayer", strDefaultPlayer, "", False)

            ' ExternalPlayerPath
            Dim strExternalPlayerPath As String = ""
            ' The empty defaults for the external player path and parameters are still written, so
            ' both values exist after any import.
            Dim NodeExternalPlayerPath As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'ExternalPlayerPath']")
            If NodeExternalPlayerPath IsNot Nothing Then
                strExternalPlayerPath = GetNodeAttribute(NodeExternalPlayerPath, "value", strExternalPlayerPath)
            End If
            SetUserConfiguration("ExternalPlayerPath", strExternalPlayerPath, "", False)

            ' ExternalPlayerParms
            Dim strExternalPlayerParms As String = ""
            Dim NodeExternalPlayerParms As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'ExternalPlayerParms']")
            If NodeExternalPlayerParms IsNot Nothing Then
                strExternalPlayerParms = GetNodeAttribute(NodeExternalPlayerParms, "value", strExternalPlayerParms)
            End If
            SetUserConfiguration("ExternalPlayerParms", strExternalPlayerParms, "", False)

            ' Display online icons
            Dim intDisplayOnint As Integer = 0
            ' Same exact "True" to 1 mapping as the mouse setting; the old key DisplayOnlineIcon
            ' is stored under the name ShowOnlineIcon.
            Dim NodeDisplayOnint As XmlNode = XmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'DisplayOnlineIcon']")
            If NodeDisplayOnint IsNot Nothing Then
                Dim strValue As String = GetNodeAttribute(NodeDisplayOnint, "value", "False")
                If strValue = "True" Then
                    intDisplayOnint = 1
                End If
            End If
            SetUserConfiguration("ShowOnlineIcon", intDisplayOnint, "", False)

            'Restrictions
            NodeList = XmlDoc.SelectNodes("configuration/appSettings/restrictions/restriction")
            ' Each restriction element with a non-empty name attribute seeds a machine subkey
            ' Restrictions\<name>; the name "*" maps to the Default subkey already seeded above,
            ' so for it nothing existing changes.
            For Each Node In NodeList
                Dim strRestrictionFolder As String = GetNodeAttribute(Node, "name", "")
                If strRestrictionFolder <> "" Then
                    Dim strRestrictionName As String = GetNodeAttribute(Node, "name", "")
                    If strRestrictionFolder = "*" Then strRestrictionFolder = "Default"

                    ' As with the Default entry, values are written only when absent, so existing
                    ' restriction settings under a matching subkey survive.
                    SetMachineConfiguration("MPAA_MaxAllowed", "", "Restrictions\" & strRestrictionFolder, False)
                    SetMachineConfiguration("Category_Restrict", 0, "Restrictions\" & strRestrictionFolder, False)


                End If
            Next

        End If

        ' The deletion is attempted whether or not the file was there, so the import runs at most
        ' once: a later reinstall finds no old config and skips the block. Deletion errors are
        ' ignored.
        Try
            ' Delete XML File
            File.Delete(TargetDir & "belnebex.exe.config")
        Catch ex As Exception

        End Try

        ' Check if the new database exists, if so, move it
        If IO.File.Exists(TargetDir & "../My DVD Collection/dvdcollection.mdb") Then
            ' The current belnebex.mdb is renamed out of the way first because File.Move throws
            ' when the destination exists. This swap must happen before the connections below, so
            ' the path rewrite runs on the database that was moved in.
            IO.File.Move(TargetDir & "belnebex.mdb", TargetDir & "belnebex.emp")
            ' The older collection database now takes the name belnebex.mdb, so the path rewrite
            ' and the version check below both act on it.
            IO.File.Move(TargetDir & "../My DVD Collection/dvdcollection.mdb", TargetDir & "belnebex.mdb")
        End If

        ' Get the path of "Program Files"
        Dim strProgramFiles As String = Left(TargetDir, InStrRev(TargetDir, "\", Len(TargetDir) - 1))

        ' Connect to the database
        Dim OleDbConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & TargetDir & "belnebex.mdb;")
        ' Opening throws if the Jet OLE DB provider or the file is unavailable, and nothing here
        ' catches it, so Install fails.
        OleDbConnection.Open()

        ' A second connection to the same file carries the UPDATE commands while the first one is
        ' occupied by an open data reader.
        Dim OleDbConnection2 As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & TargetDir & "belnebex.mdb;")
        OleDbConnection2.Open()

        ' Run through all titles
        Dim OleDbCommand As System.Data.OleDb.OleDbCommand
        OleDbCommand = OleDbConnection.CreateCommand()

        ' Reads every title; only covers stored under the old sibling folder are rewritten.
        OleDbCommand.CommandText = "SELECT intId, nvcCover FROM tblTitles;"

        ' Start loop of all titles
        Dim OleDbReader As System.Data.OleDb.OleDbDataReader
        OleDbReader = OleDbCommand.ExecuteReader()

        Dim OleDbCommand2 As System.Data.OleDb.OleDbCommand
        Do While OleDbReader.Read()
            Dim intId As Integer = OleDbReader.GetInt32(0)
            Dim strCover As String = ""
            ' A NULL cover column becomes "" and is skipped by the next test.
            If Not OleDbReader.IsDBNull(1) Then
                strCover = OleDbReader.GetString(1)
            End If
            ' Replace all instances of relative path
            If strCover <> "" Then
                ' Prefix test against the old folder. Example: with strProgramFiles "C:\Program
                ' Files\", the prefix "C:\Program Files\My DVD Collection\" has 35 characters, and
                ' "C:\Program Files\My DVD Collection\Covers\a.jpg" matches.
                If Left(strCover, Len(strProgramFiles & "My DVD Collection\")) = strProgramFiles & "My DVD Collection\" Then
                    ' Keeps everything after the prefix and puts TargetDir in front. In the
                    ' example the value has 47 characters, so Right takes the last 12,
                    ' "Covers\a.jpg", giving "C:\Program Files\BelneBex\Covers\a.jpg".
                    Dim strCover2 As String = TargetDir & Right(strCover, (Len(strCover) - Len(strProgramFiles & "My DVD Collection\")))

                    ' A fresh command per row, so parameters added for an earlier row are not
                    ' carried over.
                    OleDbCommand2 = OleDbConnection2.CreateCommand()

                    ' OLE DB binds "?" markers by position, so the parameters must be added in
                    ' this order; the names passed to AddWithValue do not drive the binding.
                    OleDbCommand2.CommandText = "UPDATE tblTitles SET nvcCover = ? WHERE intId = ?"
                    OleDbCommand2.Parameters.AddWithValue("@nvcCover", strCover2)
                    OleDbCommand2.Parameters.AddWithValue("@intId", intId)

                    ' execute query            
                    OleDbCommand2.ExecuteNonQuery()
                End If
            End If

        Loop

        ' Close reader
        OleDbReader.Close()

        ' Run through all actors
        OleDbCommand = OleDbConnection.CreateCommand()

        ' Same rewrite as for titles, applied to actor images.
        OleDbCommand.CommandText = "SELECT intId, nvcImage FROM tblActors;"

        ' Start loop of all actors
        OleDbReader = OleDbCommand.ExecuteReader()

        Do While OleDbReader.Read()
            Dim intId As Integer = OleDbReader.GetInt32(0)
            Dim strImage As String = ""
            If Not OleDbReader.IsDBNull(1) Then
                strImage = OleDbReader.GetString(1)
            End If
            ' Replace all instances of relative path
            If strImage <> "" Then
                If Left(strImage, Len(strProgramFiles & "My DVD Collection\")) = strProgramFiles & "My DVD Collection\" Then
                    Dim strImage2 As String = TargetDir & Right(strImage, (Len(strImage) - Len(strProgramFiles & "My DVD Collection\")))

                    OleDbCommand2 = OleDbConnection2.CreateCommand()

                    OleDbCommand2.CommandText = "UPDATE tblActors SET nvcImage = ? WHERE intId = ?"
                    OleDbCommand2.Parameters.AddWithValue("@nvcImage", strImage2)
                    OleDbCommand2.Parameters.AddWithValue("@intId", intId)

                    ' execute query            
                    OleDbCommand2.ExecuteNonQuery()
                End If
            End If

        Loop

        ' Close reader
        OleDbReader.Close()

        ' Run through all directors
        OleDbCommand = OleDbConnection.CreateCommand()

        ' Same rewrite again for directors; the three loops differ only in table and column names.
        OleDbCommand.CommandText = "SELECT intId, nvcImage FROM tblDirectors;"

        ' Start loop of all directors
        OleDbReader = OleDbCommand.ExecuteReader()

        Do While OleDbReader.Read()
            Dim intId As Integer = OleDbReader.GetInt32(0)
            Dim strImage As String = ""
            If Not OleDbReader.IsDBNull(1) Then
                strImage = OleDbReader.GetString(1)
            End If
            ' Replace all instances of relative path
            If strImage <> "" Then
                If Left(strImage, Len(strProgramFiles & "My DVD Collection\")) = strProgramFiles & "My DVD Collection\" Then
                    Dim strImage2 As String = TargetDir & Right(strImage, (Len(strImage) - Len(strProgramFiles & "My DVD Collection\")))

                    OleDbCommand2 = OleDbConnection2.CreateCommand()

                    OleDbCommand2.CommandText = "UPDATE tblDirectors SET nvcImage = ? WHERE intId = ?"
                    OleDbCommand2.Parameters.AddWithValue("@nvcImage", strImage2)
                    OleDbCommand2.Parameters.AddWithValue("@intId", intId)

                    ' execute query            
                    OleDbCommand2.ExecuteNonQuery()
                End If
            End If

        Loop

        ' Close reader
        OleDbReader.Close()

        ' Disconnects from the database
        OleDbConnection2.Close()

        ' Disconnects from the database
        OleDbConnection.Close()

        'Check if the new covers folder exists
        If IO.Directory.Exists(TargetDir & "../My DVD Collection/Covers") Then
            ' Directory.Delete without the recursive flag requires TargetDir\Covers to exist and
            ' be empty, otherwise it throws and Install stops. The old folder is then moved in
            ' under that name.
            Directory.Delete(TargetDir & "Covers")
            ' Directory.Move needs the destination to be absent, which the delete just above
            ' provides.
            Directory.Move(TargetDir & "../My DVD Collection/Covers", TargetDir & "Covers")
        End If

        'Check if the new photos folder exists
        If IO.Directory.Exists(TargetDir & "../My DVD Collection/Photos") Then
            ' Same replacement for the photo folder, with the same requirement that the existing
            ' folder be empty.
            Directory.Delete(TargetDir & "Photos")
            Directory.Move(TargetDir & "../My DVD Collection/Photos", TargetDir & "Photos")
        End If


        ' Write descriptor file
        Dim mclDoc As New System.Xml.XmlDocument
        ' belnebex.mcl must exist in TargetDir. Load throws otherwise and aborts Install.
        mclDoc.Load(TargetDir & "belnebex.mcl")

        ' Setup the image place holders
        Dim nodeApplication As XmlNode = mclDoc.SelectSingleNode("/application")
        ' SetNodeAttribute adds or overwrites each attribute on the root application element; if
        ' that element is missing the calls return False and the descriptor is saved without these
        ' paths.
        SetNodeAttribute(nodeApplication, "URL", TargetDir & "movies.htm")
        SetNodeAttribute(nodeApplication, "StartImage", TargetDir & "belnebex.png")
        SetNodeAttribute(nodeApplication, "ThumbnailImage", TargetDir & "belnebex.png")

        ' Find the media groups
        Dim strMediaGroup As String = Nothing
        ' A missing MediaCenterPrograms key leaves RegLanguageGroup as Nothing; the resulting
        ' exception is swallowed and the fallback below applies.
        Try
            Dim RegMachine As RegistryKey = Registry.LocalMachine
            Dim RegLanguageGroup As RegistryKey = RegMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\MediaCenterPrograms")
            ' The name "" reads the key's unnamed default value; the result is used as a relative
            ' folder under the programs folder.
            strMediaGroup = RegLanguageGroup.GetValue("")
        Catch ex As Exception

        End Try

        If strMediaGroup Is Nothing Then
            strMediaGroup = "Accessories\Media Center\Media Center Programs\"
        End If

        ' Get the registry entry for the start page menu
        If Context.Parameters("AllUsers") = "1" Then
            ' AllUsers "1" puts the descriptor under the shared programs folder, anything else
            ' under the current user's; the choice is not stored anywhere.
            strMediaGroup = clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.COMMON_PROGRAMS) & "\" & strMediaGroup
        Else
            strMediaGroup = clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.PROGRAMS) & "\" & strMediaGroup
        End If

        ' If the media groups don't exist, create them
        If Not Directory.Exists(strMediaGroup) Then
            ' CreateDirectory builds every missing level, so a nested group path such as the
            ' fallback works.
            Directory.CreateDirectory(strMediaGroup)
        End If

        ' Save throws if the folder cannot be written, for example the shared folder without
        ' rights, and that aborts Install.
        mclDoc.Save(strMediaGroup & "\BelneBex.mcl")

        ' Add me to the start page menu (if requested so..)
        If Context.Parameters("StartPageMenu") = "1" Then

            ' Default title for every registry string below, unless the localized string replaces
            ' it.
            Dim strApplicationTitle As String = "BelneBex"
            'Load the language 
            If IO.File.Exists(TargetDir & "Localization\localization_" & strLanguageCode & ".xml") Then
                Dim docLanguage As XmlDocument = New XmlDocument()
                docLanguage.Load(TargetDir & "Localization\localization_" & strLanguageCode & ".xml")

                ' Falls back to "BelneBex" when either the language file or this string is
                ' missing.
                Dim NodeLanguageString As XmlNode = docLanguage.SelectSingleNode("/localization/str[@id = '99998']")
                If NodeLanguageString IsNot Nothing Then
                    strApplicationTitle = NodeLanguageString.InnerText
                End If
            End If

            ' Any registry failure in this block, such as lacking write rights to HKLM, is caught
            ' and reported in a message box, and installation then continues.
            Try
                ' Find path in registry for extensions
                Dim RegMachine As RegistryKey = Registry.LocalMachine
                Dim RegSoftware As RegistryKey = RegMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")
                If RegSoftware IsNot Nothing Then
                    ' Path to application extension registry
                    Dim regExtensions As RegistryKey = RegSoftware.OpenSubKey("Extensibility", True)
                    If regExtensions Is Nothing Then
                        regExtensions = RegSoftware.CreateSubKey("Extensibility")
                    End If

                    If regExtensions IsNot Nothing Then
                        'Path to the applications key
                        Dim regApplications As RegistryKey = regExtensions.OpenSubKey("Applications", True)
                        If regApplications Is Nothing Then
                            regApplications = regExtensions.CreateSubKey("Applications")
                        End If

                        'Path to the categories keyl
                        Dim regCategories As RegistryKey = regExtensions.OpenSubKey("Categories", True)
                        If regCategories Is Nothing Then
                            regCategories = regExtensions.CreateSubKey("Categories")
                        End If

                        'Path to start page menu key
                        Dim regStartMenu As RegistryKey
                        If regCategories IsNot Nothing Then
                            regStartMenu = regCategories.OpenSubKey("Start Menu", True)
                            If regStartMenu Is Nothing Then
                                regStartMenu = regCategories.CreateSubKey("Start Menu")
                            End If
                        End If

                        ' And evaluates both sides; regStartMenu stays Nothing when Categories
                        ' could not be opened or created, and then nothing is written.
                        If regApplications IsNot Nothing And regStartMenu IsNot Nothing Then
                            Dim regAppsData As RegistryKey

                            ' First, we need to add an application
                            ' key information that defines the application (path, publisher, etc.)
                            regAppsData = regApplications.CreateSubKey("{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                            regAppsData.SetValue("Title", strApplicationTitle)
                            regAppsData.SetValue("Description", strApplicationTitle)
                            regAppsData.SetValue("CompanyName", "Example Media Software")

                            ' Next, we need to add an entry for the application to the Start Menu

                            Dim regAppEntry As RegistryKey
                            ' The menu entry has its own fixed key name, also deleted by
                            ' Uninstall.
                            regAppEntry = regStartMenu.CreateSubKey("{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}")
                            ' AppId references the application installed key that defines
                            ' the application (Path, publisher, etc.)
                            regAppEntry.SetValue("AppId", "{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                            regAppEntry.SetValue("Title", strApplicationTitle)
                            regAppEntry.SetValue("Subtitle", strApplicationTitle)
                            regAppEntry.SetValue("Description", strApplicationTitle)
                            ' Url and the image values are absolute paths into TargetDir, the same
                            ' paths written into the descriptor above.
                            regAppEntry.SetValue("Url", TargetDir & "movies.htm")
                            regAppEntry.SetValue("ThumbnailUrl", TargetDir & "belnebex.png")
                            regAppEntry.SetValue("ImageUrl", TargetDir & "belnebex.png")
                            regAppEntry.SetValue("BackgroundColor", "RGB(15,74,150)")
                            ' The value kind is given explicitly as DWORD.
                            regAppEntry.SetValue("TimeStamp", &H86F4354, RegistryValueKind.DWord)

                        End If

                    End If
                End If

            Catch ex As Exception
                MsgBox("Could not add item to start page menu. Be sure to install as an administrator.")
            End Try
        End If

        ' Open database
        OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & TargetDir & "belnebex.mdb;")
        ' A new connection is opened after the earlier ones were closed; it reads belnebex.mdb as
        ' it stands after any swap above.
        OleDbConnection.Open()

        ' Get version of database
        intVersion = 0
        ' If tblDatabase or its column is missing the error is swallowed and intVersion stays 0,
        ' which triggers the message below.
        Try
            OleDbCommand = OleDbConnection.CreateCommand()

            OleDbCommand.CommandText = "SELECT intVersion FROM tblDatabase"

            OleDbReader = OleDbCommand.ExecuteReader()

            If OleDbReader.Read() Then
                ' The Object value is converted implicitly to Integer; with no rows intVersion
                ' remains 0.
                intVersion = OleDbReader.GetValue(0)
            End If

            OleDbReader.Close()
        Catch ex As Exception

        End Try


        ' Disconnects from the database
        OleDbConnection.Close()

        ' If database is of old version, display a message to the user about "Manage collection"
        If intVersion < 31 Then
            ' Only a modal message during setup; the database itself is not changed here.
            MsgBox("It was detected that your database is of an older version, to upgrade the database, you should start the ""Manage collection"" program from the start menu right after the installation.")
        End If

    End Sub


    ''' <summary>
    ''' Returns the named attribute's value, or DefaultValue when the node is Nothing or lacks the
    ''' attribute; an attribute that is present but empty returns "" rather than the default.
    ''' </summary>
    Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String

        If Node IsNot Nothing Then

            ' GetNamedItem returns an XmlNode, converted implicitly to XmlAttribute here.
            Dim attColor As XmlAttribute = Node.Attributes.GetNamedItem(AttributeName)
            If attColor Is Nothing Then
                Return DefaultValue
            Else
                Return attColor.Value
            End If

        Else
            Return DefaultValue
        End If

    End Function

    ''' <summary>
    ''' Removes the descriptor from both program folders and the two extensibility keys. Settings
    ''' under the BelneBex registry keys are left in place.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)

        ' Find the media groups
        Dim strMediaGroup As String = Nothing
        ' Opened read-only; the extensibility subkeys below are opened writable separately.
        Dim RegMachine As RegistryKey = Registry.LocalMachine
        ' Same lookup and fallback as in Install, so both arrive at the same group folder as long
        ' as the registry value is unchanged in between.
        Try
            Dim RegLanguageGroup As RegistryKey = RegMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center\MediaCenterPrograms")
            strMediaGroup = RegLanguageGroup.GetValue("")
        Catch ex As Exception

        End Try

        If strMediaGroup Is Nothing Then
            strMediaGroup = "Accessories\Media Center\Media Center Programs\"
        End If

        ' Get the registry entry for the start page menu
        If IO.File.Exists(clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.COMMON_PROGRAMS) & "\" & strMediaGroup & "\BelneBex.mcl") Then
            ' Both program folders are checked because Install wrote to only one of them; the file
            ' is deleted only where it exists, and the group folder itself is left in place.
            IO.File.Delete(clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.COMMON_PROGRAMS) & "\" & strMediaGroup & "\BelneBex.mcl")
        End If
        If IO.File.Exists(clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.PROGRAMS) & "\" & strMediaGroup & "\BelneBex.mcl") Then
            IO.File.Delete(clsGetSpecialFolder.GetSpecialFolder(clsGetSpecialFolder.CSIDL.PROGRAMS) & "\" & strMediaGroup & "\BelneBex.mcl")
        End If

        ' ========================================================================
        ' Remove my self from the start page menu
        ' Find path in registry for extensions
        Dim RegSoftware As RegistryKey = RegMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Media Center")
        ' Nothing in this part is inside a Try, so a registry error here propagates out of
        ' Uninstall.
        If RegSoftware IsNot Nothing Then
            ' Path to application extension registry
            Dim regExtensions As RegistryKey = RegSoftware.OpenSubKey("Extensibility", True)

            If regExtensions IsNot Nothing Then
                'Path to the applications key
                Dim regApplications As RegistryKey = regExtensions.OpenSubKey("Applications", True)

                'Path to the categories keyl
                Dim regCategories As RegistryKey = regExtensions.OpenSubKey("Categories", True)

                'Path to start page menu key
                Dim regStartMenu As RegistryKey
                If regCategories IsNot Nothing Then
                    regStartMenu = regCategories.OpenSubKey("Start Menu", True)
                End If

                ' Both keys must already exist; neither is created during removal.
                If regApplications IsNot Nothing And regStartMenu IsNot Nothing Then
                    ' First we need to delete the application key
                    Dim regBelneBex As RegistryKey = regApplications.OpenSubKey("{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                    If regBelneBex IsNot Nothing Then
                        ' The key exists so we'll delete it
                        regApplications.DeleteSubKeyTree("{efaec6d1-c426-4be7-8882-c6d807304cdb}")
                    End If

                    ' Next we need to delete it from the Start Menu
                    Dim regBelneBexMenu As RegistryKey = regStartMenu.OpenSubKey("{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}")
                    If regBelneBexMenu IsNot Nothing Then
                        ' The key exists so we'll delete it
                        regStartMenu.DeleteSubKeyTree("{b0905d9b-6e1e-4052-b4c8-a37e6d04ba9d}")
                    End If
                End If
            End If
        End If
        ' ====================================================================================

    End Sub


    ''' <summary>
    ''' Creates a new attribute from the node's owner document and installs it with SetNamedItem,
    ''' which replaces any existing attribute of the same name. Returns False with no change when
    ''' Node is Nothing.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef Node As XmlNode, ByVal AttributeName As String, ByVal Value As String) As Boolean

        If Node IsNot Nothing Then
            ' Attributes 
            Dim newAttribute As XmlAttribute

            ' Create the attribute
            newAttribute = Node.OwnerDocument.CreateAttribute(AttributeName)
            newAttribute.Value = Value
            Node.Attributes.SetNamedItem(newAttribute)

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removes one value directly under HKLM\Software\BelneBex; a missing BelneBex key or value is
    ''' ignored, but opening Software for writing is not guarded and throws without admin rights.
    ''' </summary>
    Private Sub DeleteMachineConfiguration(ByVal strName As String)

        'Open the registry key
        Dim RegMachine As RegistryKey = Registry.LocalMachine
        Dim RegSoftware As RegistryKey = RegMachine.OpenSubKey("Software", True)
        Dim RegBelneBex As RegistryKey = RegSoftware.OpenSubKey("BelneBex", True)

        ' Delete value
        If Not RegBelneBex Is Nothing Then
            RegBelneBex.DeleteValue(strName, False)
        End If

    End Sub

    ''' <summary>
    ''' Deletes a whole subkey tree under HKLM\Software\BelneBex; every error, including a missing
    ''' subkey, is swallowed.
    ''' </summary>
    Private Sub DeleteMachineConfigurationKey(ByVal strName As String)

        'Open the registry key
        Dim RegMachine As RegistryKey = Registry.LocalMachine
        Dim RegSoftware As RegistryKey = RegMachine.OpenSubKey("Software", True)
        Dim RegBelneBex As RegistryKey = RegSoftware.OpenSubKey("BelneBex", True)

        ' Key exists
        If Not RegBelneBex Is Nothing Then
            Try
                ' Delete key and all sub keys
                RegBelneBex.DeleteSubKeyTree(strName)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes under HKLM\Software\BelneBex, with strPath as an optional subkey. There is no Try
    ''' here, so a failure such as missing admin rights propagates and aborts Install. With
    ''' bolReplace False an existing value is kept. An Integer value is stored as a DWORD and a
    ''' String as a string value.
    ''' </summary>
    Private Sub SetMachineConfiguration(ByVal strName As String, ByVal strValue As Object, Optional ByVal strPath As String = "", Optional ByVal bolReplace As Boolean = True)

        'Create the registry key
        Dim RegMachine As RegistryKey = Registry.LocalMachine
        Dim RegSoftware As RegistryKey = RegMachine.OpenSubKey("Software", True)
        Dim RegBelneBex As RegistryKey = RegSoftware.OpenSubKey("BelneBex", True)

        ' Create the key if it doesn't exist
        If RegBelneBex Is Nothing Then
            ' The key returned by CreateSubKey is not used; the key is reopened writable so
            ' SetValue can follow.
            RegSoftware.CreateSubKey("BelneBex")
            RegBelneBex = RegSoftware.OpenSubKey("BelneBex", True)
        End If

        Dim RegNew As RegistryKey

        ' strPath may hold several levels, e.g. "Restrictions\Default"; CreateSubKey creates each
        ' missing level.
        If strPath <> "" Then
            RegNew = RegBelneBex.OpenSubKey(strPath, True)
            If RegNew Is Nothing Then
                RegBelneBex.CreateSubKey(strPath)
                RegNew = RegBelneBex.OpenSubKey(strPath, True)
            End If
        Else
            RegNew = RegBelneBex
        End If

        ' Save configuration
        If RegNew.GetValue(strName) Is Nothing Or bolReplace Then
            RegNew.SetValue(strName, strValue)
        End If

    End Sub

    ''' <summary>
    ''' Same logic as SetMachineConfiguration but under HKCU\Software\BelneBex, and every exception
    ''' is swallowed, so a failed user setting never stops Install.
    ''' </summary>
    Public Sub SetUserConfiguration(ByVal strName As String, ByVal strValue As Object, Optional ByVal strPath As String = "", Optional ByVal bolReplace As Boolean = True)

        Try

            'Create the registry key
            Dim RegUsers As RegistryKey = Registry.CurrentUser
            Dim RegSoftware As RegistryKey = RegUsers.OpenSubKey("Software", True)
            Dim RegBelneBex As RegistryKey = RegSoftware.OpenSubKey("BelneBex", True)

            ' Create the key if it doesn't exist
            If RegBelneBex Is Nothing Then
                RegSoftware.CreateSubKey("BelneBex")
                RegBelneBex = RegSoftware.OpenSubKey("BelneBex", True)
            End If

            Dim RegNew As RegistryKey
            If strPath <> "" Then
                RegNew = RegBelneBex.OpenSubKey(strPath, True)
                If RegNew Is Nothing Then
                    RegBelneBex.CreateSubKey(strPath)
                    RegNew = RegBelneBex.OpenSubKey(strPath, True)
                End If
            Else
                RegNew = RegBelneBex
            End If

            ' Save configuration
            If RegNew.GetValue(strName) Is Nothing Or bolReplace Then
                RegNew.SetValue(strName, strValue)
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Doubles each single quote and turns each "|" into "/". Example: "it's|a" becomes "it''s/a".
    ''' </summary>
    Private Function SecureSQL(ByVal strValue As String) As Object

        Return Replace(Replace(strValue, "'", "''"), "|", "/")

    End Function


End Class
