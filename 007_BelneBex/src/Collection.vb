' Exposes a COM-visible class that gives a media collection front end its configuration,
' localization, plug-in, parental-restriction and lookup data. Many public members ending in
' "Common" only forward to routines defined elsewhere in the partial class, so COM callers can
' reach them. The plug-in loaders scan DLLs under the install path's Modules folders by reflection
' and cache instances in hashtables keyed by a name property. Database lookups open a new Jet OLE
' DB connection on each call and return pipe-joined strings, with names in single quotes, that
' script callers split into arrays. Restriction settings are read per user under
' "Restrictions\<user>" in machine configuration, falling back to "Restrictions\Default".
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Threading
Imports System.IO
Imports Microsoft
Imports System.Web
Imports System.Runtime.InteropServices
Imports WMPLib
Imports System.Data.Odbc
Imports System.Reflection
Imports System.Xml

<ComClass(Collection.ClassId, Collection.InterfaceId, Collection.EventsId)> _
Partial Public Class Collection

    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the COM identities of the class, its
    ''' interface and its events; changing any of them gives the class a new identity, so COM
    ''' clients registered against the old values would no longer bind to it.
    ''' </summary>
    Public Const ClassId As String = "887FEC41-2048-4804-9AA9-2765046D9702"
    Public Const InterfaceId As String = "790D54EC-5970-4F61-BD33-A7D6871E41EA"
    Public Const EventsId As String = "0AB3FCCE-4406-4F5D-B262-2831F9E1F28E"

    Private strFocusTableHtml As String
    Private strItemTitle As String = ""
    Private strItemOriginalTitle As String = ""
    Private strItemTagLine As String = ""
    Private strItemDescription As String = ""
    Private strItemDirector As String = ""
    Private intItemYear As Integer = 1900
    Private strItemDVDRelease As String = ""
    Private intItemRating As Integer = -1
    Private intItemRuntime As Integer = -1
    Private strItemCover As String = ""
    Private intItemCoverWidth As Integer = 0
    Private intItemCoverHeight As Integer = 0
    Private strItemGenre As String = ""
    Private intItemOnline As Integer = 0
    Private bolItemWatched As Boolean = False
    Private intItemCollectionNumber As Integer = 0
    Private strItemFolder As String = ""
    Private strItemTrailer As String = ""
    Private intItemTrailerType As Integer = -1
    Private strItemMPAARating As String = "Unrated"
    Private strItemMPAARatingCause As String = ""
    Private strItemDataProvider As String = ""
    Private strItemDataProviderLogo As String = ""
    Private strItemDataProviderId As String = ""
    Private strActorName As String = ""
    Private strActorPhoto As String = ""
    Private intActorPhotoWidth As Integer = 0
    Private intActorPhotoHeight As Integer = 0
    Private strActorBiography As String = ""
    Private strDirectorName As String = ""
    Private strDirectorPhoto As String = ""
    Private intDirectorPhotoWidth As Integer = 0
    Private intDirectorPhotoHeight As Integer = 0
    Private strDirectorBiography As String = ""
    Private xmlTrailers As XmlDocument = Nothing
    Private xmlStreams As XmlDocument = Nothing

    ' Make a shared variable because you sometimes need to ask
    ' a copy thread the status of the most-recently-created copy.
    Private Shared datCopyStarted As Date
    ' Declare variables to hold the thread's arguments.
    Private objAddThreadArguments As AddTitleThreadArguments
    Private objUpdateThreadArguments As UpdateTitleThreadArguments

    ''' <summary>
    ''' Win32 keybd_event flag that marks a key release, and the virtual-key code of the left
    ''' Windows key, for use with the keybd_event declaration below.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As Integer = 2
    Private Const VK_LWIN As Integer = 91

    ''' <summary>
    ''' Cache of data-provider plug-in instances keyed by their ProviderName. It is filled lazily by
    ''' GetDataProviderNames; Hashtable.Add throws on a duplicate key, so two providers with the
    ''' same name cannot both be stored.
    ''' </summary>
    Private hshDataProviders As Hashtable = New Hashtable
    ''' <summary>
    ''' Cache of DVD changer handler instances keyed by HandlerName. LoadDVDChangerHandlers catches
    ''' and logs a failed add, so a duplicate name is skipped rather than ending the load.
    ''' </summary>
    Private hshDVDChangerHandlers As Hashtable = New Hashtable
    Private nodListItemTemplate As XmlNode

    ''' <summary>
    ''' keybd_event synthesizes a key press or release. CreateHardLink, bound to its ANSI entry
    ''' point, adds a second directory entry for an existing file.
    ''' </summary>
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    Private Declare Function CreateHardLink Lib "kernel32.dll" Alias "CreateHardLinkA" (ByVal lpFileName As String, ByVal lpExistingFileName As String, ByRef lpSecurityAttributes As Long) As Long

    Private Shared strImageMounterPath As String = ""
    Private Shared strExternalPlayerPath As String = ""
    Private Shared strMountFile As String = Nothing
    Private Shared strExternalPlayerParms As String = Nothing
    Private Shared bolExternalPlayerExited As Boolean = False
    Private Shared intTotalSourceBytes As Long = 0
    Private Shared intTotalFinishedBytes As Long = 0
    Private Shared bolFinished As Boolean = False
    Private Shared bolFailed As Boolean = False
    Private Shared strSourceDriveShared As String = Nothing
    Private Shared strTargetFolderShared As String = Nothing
    Private Shared aryGenres() As String = {"Accessories", "Action", "Adult", "Adventure", "Animation", "Anime", "Classic", "Comedy", "Crime", "Documentary", "Drama", "Family", "Fantasy", "Film-Noir", "Foreign", "Horror", "Martial Arts", "Music", "Musical", "Mystery", "Romance", "Science-Fiction", "Short", "Special Interest", "Sports", "Suspense/Thriller", "Television", "War", "Western", "Other"}

    ''' <summary>
    ''' Each member ending in "Common" passes its arguments unchanged to the routine of the same
    ''' name without the suffix, making that routine callable through the COM interface.
    ''' </summary>
    Public Sub CreateDefaultUserSettingsCommon()
        CreateDefaultUserSettings()
    End Sub

    Public Sub SetUserConfigurationCommon(ByVal strName As String, ByVal strValue As Object, Optional ByVal strPath As String = "", Optional ByVal bolReplace As Boolean = True)
        SetUserConfiguration(strName, strValue, strPath, bolReplace)
    End Sub

    Public Function GetUserConfigurationCommon(ByVal strName As String, Optional ByVal strPath As String = "", Optional ByVal objDefault As Object = Nothing) As Object
        Return GetUserConfiguration(strName, strPath, objDefault)
    End Function

    ''' <summary>
    ''' The third argument is always False here, so COM callers cannot choose the other mode of
    ''' LocalizationString.
    ''' </summary>
    Public Function LocalizationStringCommon(ByVal intStringId As Integer, Optional ByVal strForce As String = "") As String
        Dim strString As String

        strString = LocalizationString(intStringId, strForce, False)
        Return strString

    End Function

    ''' <summary>
    ''' Declared as a Function with no return type or value, so it returns Nothing as an Object to
    ''' callers; WriteLogCommon below behaves the same way.
    ''' </summary>
    Public Function UnloadLocalizationCommon()
        Call UnloadLocalization()
    End Function
    
    Public Function GrantedInstallerCommon() As Boolean
        Return GrantedInstaller()
    End Function
    
    Public Function GrantedInstallerTextCommon() As String
        Return GrantedInstallerText()
    End Function
    
    Public Function GrantedInstallerLogoCommon() As String
        Return GrantedInstallerLogo()
    End Function

    Public Function GrantedInstallerAboutPageLogoCommon() As String
        Return GrantedInstallerAboutPageLogo()
    End Function

    Public Function WriteLogCommon(ByVal strString As String)
        Call WriteLog(strString)
    End Function

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Writes both restriction values under "Restrictions\&lt;strName&gt;" and replaces any
    ''' existing values. GetMPAAMaxAllowed and GetCategoryRestricted read them back. The default
    ''' category of 0 is treated by GetCategoryRestrictedName as "no category restriction", because
    ''' only values above 0 are looked up.
    ''' </summary>
    Public Function SetMPAAMaxAllowed(ByVal strName As String, ByVal strMPAAMaxAllowed As String, Optional ByVal intCategoryRestrict As Integer = 0)
        SetMachineConfiguration("MPAA_MaxAllowed", strMPAAMaxAllowed, "Restrictions\" & strName, True)
        SetMachineConfiguration("Category_Restrict", intCategoryRestrict, "Restrictions\" & strName, True)
    End Function

    ''' <summary>
    ''' Instantiates every exported type that has a public parameterless constructor in every DLL in
    ''' the Modules folder, and registers it under its late-bound ProviderName. There is no error
    ''' handling, so a type without ProviderName, or a duplicate name, raises an exception out of
    ''' this method and leaves the table partly filled.
    ''' </summary>
    Private Sub LoadDataProviders()
        Dim strModuleFile As String
        Dim insAssembly As Assembly
        Dim aryAssemblyTypes() As System.Type
        Dim udeEnumerate As Int64

        ' Dir with a pattern starts an enumeration, and each later Dir() with no arguments returns
        ' the next match, ending with "". Another Dir call with a pattern made inside this loop
        ' would restart the enumeration.
        strModuleFile = Dir(GetInstallPath() & "Modules\*.dll")

        Do Until strModuleFile = ""
            ' Load the "Core" assembly.
            insAssembly = System.Reflection.Assembly.LoadFrom(GetInstallPath() & "Modules\" & strModuleFile)
            aryAssemblyTypes = insAssembly.GetExportedTypes()
            ' Examine each Type.
            For udeEnumerate = 0 To UBound(aryAssemblyTypes)
                ' See if this one can be instantiated without parameters.
                Dim constructor As System.Reflection.ConstructorInfo = aryAssemblyTypes(udeEnumerate).GetConstructor(Type.EmptyTypes)
                ' If so, get the ProviderName and ProviderDescription properties.
                If constructor IsNot Nothing Then
                    Dim obj As Object = constructor.Invoke(Type.EmptyTypes)
                    Dim strName As String
                    Dim strDescription As String
                    ' Late binding: a type without a ProviderName member raises
                    ' MissingMemberException at run time, because the object is only known as
                    ' Object.
                    strName = obj.ProviderName
                    strDescription = obj.ProviderDescription
                    hshDataProviders.Add(strName, obj)
                End If
            Next
            strModuleFile = Dir()
        Loop
    End Sub

    ''' <summary>
    ''' Follows the same Dir and reflection scan as LoadDataProviders, but over the "Modules\DVD
    ''' Changers" folder, with logging. Only the HandlerName read and the table add are inside the
    ''' Try, so a constructor that throws still aborts the whole load.
    ''' </summary>
    Private Sub LoadDVDChangerHandlers()
        Dim strModuleFile As String
        Dim insAssembly As Assembly
        Dim aryAssemblyTypes() As System.Type
        Dim udeEnumerate As Int64

        WriteLog("Loading DVD Changer Handlers")
        strModuleFile = Dir(GetInstallPath() & "Modules\DVD Changers\*.dll")
        ' An empty first Dir result means no DLL matched. The method logs the searched pattern and
        ' returns, leaving the handler table unchanged.
        If strModuleFile = "" Then
            WriteLog("No handler found in directory: " & GetInstallPath() & "Modules\DVD Changers\*.dll")
            Exit Sub
        End If
        Do Until strModuleFile = ""
            WriteLog("Found handler " & strModuleFile)
            ' Load the "Core" assembly.
            insAssembly = System.Reflection.Assembly.LoadFrom(GetInstallPath() & "Modules\DVD Changers\" & strModuleFile)
            aryAssemblyTypes = insAssembly.GetExportedTypes()
            ' Examine each Type.
            For udeEnumerate = 0 To UBound(aryAssemblyTypes)
                ' See if this one can be instantiated without parameters.
                WriteLog("Found class, checking constructor.")
                Dim constructor As System.Reflection.ConstructorInfo = aryAssemblyTypes(udeEnumerate).GetConstructor(Type.EmptyTypes)
                ' If so, get the HandlerName property.
                If constructor IsNot Nothing Then
                    WriteLog("Constructor found, adding handler")
                    Dim obj As Object = constructor.Invoke(Type.EmptyTypes)
                    Dim strHandlerName As String
                    ' A missing HandlerName member or a duplicate key lands in the Catch. The type
                    ' is skipped and scanning continues with the next one.
                    Try
                        strHandlerName = obj.HandlerName
                        WriteLog("Trying to add handler: " & strHandlerName)
                        hshDVDChangerHandlers.Add(strHandlerName, obj)
                    Catch ex As Exception
                        WriteLog("Adding failed.")
                    End Try
                End If
            Next
            strModuleFile = Dir()
        Loop
    End Sub

    ''' <summary>
    ''' Turns the four-part assembly version into a shorter display string by arithmetic on its
    ''' digits.
    ''' </summary>
    Public Function GetVersion() As String
        Dim strVersion As String
        Dim strBuild As String

        strVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
        strBuild = CStr((Int32.Parse(strVersion.Replace(".", "")) / 10) - 100)
        strVersion = strBuild.ToString()
        ' Inserting after the first character turns "10" into "1.0". A one-character result such
        ' as "5" becomes "5.", because Insert at index equal to the length appends.
        strVersion = strVersion.Insert(1, ".")
        Return strVersion
    End Function

    ''' <summary>
    ''' Loads providers only while the table is empty, so an install with no providers rescans the
    ''' folder on every call. Key order follows the Hashtable's internal order, not the order in
    ''' which the files were found.
    ''' </summary>
    Public Function GetDataProviderNames()
        If hshDataProviders.Count = 0 Then
            Call LoadDataProviders()
        End If
        ' When Count is 0 this declares an empty array (upper bound -1), and String.Join then
        ' returns "".
        Dim aryNames(hshDataProviders.Count - 1) As String
        hshDataProviders.Keys.CopyTo(aryNames, 0)
        Return String.Join("|", aryNames)

    End Function

    ''' <summary>
    ''' Returns each localization file's localization/id text in quotes, joined by "|". A file
    ''' without that node contributes '?' so positions stay aligned with GetLanguageIds, which walks
    ''' the same folder. Any file that is not well-formed XML makes Load throw.
    ''' </summary>
    Public Function GetLanguageNames()
        Dim dirFile As IO.DirectoryInfo
        Dim strFile As String
        Dim nodNode As XmlNode
        Dim strTemp As String
        Dim xmlLocalization As XmlDocument
        Dim intCount As Integer

        For Each strFile In IO.Directory.GetFiles(GetInstallPath() & "\Localization")
            xmlLocalization = New XmlDocument
            xmlLocalization.Load(strFile)
            nodNode = xmlLocalization.SelectSingleNode("localization/id")
            If nodNode IsNot Nothing Then
                ' strTemp starts as Nothing. VB string concatenation and the <> "" test treat
                ' Nothing as an empty string, so an empty folder ends in the "" branch below.
                strTemp = strTemp & "'" & nodNode.InnerText & "'|"
            Else
                strTemp = strTemp & "'?'|"
            End If
        Next

        If strTemp <> "" Then
            ' Drops the trailing "|" left by the loop.
            GetLanguageNames = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetLanguageNames = ""
        End If

    End Function

    ''' <summary>
    ''' Derives each language id from the file name rather than the file contents, in the same
    ''' Directory.GetFiles order that GetLanguageNames uses, so index i of both results refers to
    ''' the same file.
    ''' </summary>
    Public Function GetLanguageIds()
        Dim dirFile As IO.DirectoryInfo
        Dim strFile As String
        Dim strTemp As String
        Dim strShortFileName As String
        Dim strLanguageId As String

        For Each strFile In IO.Directory.GetFiles(GetInstallPath() & "\Localization")
            strShortFileName = Path.GetFileName(strFile)
            ' Takes the text between the first "_" and the last ".". For example,
            ' "strings_en-US.xml" has "_" at position 8 and "." at 14, giving Mid(name, 9, 5) =
            ' "en-US". A name with no "_" has InStr 0, so "english.xml" yields "english".
            strLanguageId = Mid(strShortFileName, InStr(strShortFileName, "_") + 1, InStrRev(strShortFileName, ".") - InStr(strShortFileName, "_") - 1)
            strTemp = strTemp & "'" & strLanguageId & "'|"
        Next

        If strTemp <> "" Then
            GetLanguageIds = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetLanguageIds = ""
        End If

    End Function

    ''' <summary>
    ''' Checks that the file exists first, so a missing database returns False without attempting a
    ''' connection. Any exception while opening also returns False.
    ''' </summary>
    Public Function CanAccessDatabase() As Boolean
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        If Not File.Exists(GetDatabasePath() & "belnebex.mdb") Then
            Return False
        End If

        Try
            Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                         "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            objConnection.Open()

            objConnection.Close()
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Filter names in name order, each wrapped in single quotes and joined by "|". With
    ''' bolEscapeJavaScript set, each name passes through EscapeJavaScript before quoting, for
    ''' callers that embed the result in script literals.
    ''' </summary>
    Public Function GetFilterNames(Optional ByVal bolEscapeJavaScript As Boolean = False)
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                                     "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        Dim drrDataReader As System.Data.OleDb.OleDbDataReader
        Dim strTemp As String


        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT nvcName FROM tblFilters ORDER BY nvcName;"
        drrDataReader = cmdOleDBCommand.ExecuteReader
        While drrDataReader.Read
            Dim strFilterName As String = drrDataReader.GetValue(0)
            If bolEscapeJavaScript Then strFilterName = EscapeJavaScript(strFilterName)
            strTemp = strTemp & "'" & strFilterName & "'|"
        End While
        objConnection.Close()

        If strTemp <> "" Then
            GetFilterNames = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetFilterNames = ""
        End If

    End Function

    ''' <summary>
    ''' Uses the same ORDER BY nvcName as GetFilterNames, so the n-th id here matches the n-th name
    ''' there.
    ''' </summary>
    Public Function GetFilterIds()
        Dim strTemp As String
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                             "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        Dim drrDataReader As System.Data.OleDb.OleDbDataReader


        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT intId FROM tblFilters ORDER BY nvcName;"
        drrDataReader = cmdOleDBCommand.ExecuteReader
        While drrDataReader.Read
            Dim intFilter As Integer = drrDataReader.GetValue(0)
            strTemp = strTemp & intFilter & "|"
        End While
        objConnection.Close()

        If strTemp <> "" Then
            GetFilterIds = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetFilterIds = ""
        End If

    End Function

    ''' <summary>
    ''' Rows with an empty name are excluded. GetCategoryIds uses the identical WHERE and ORDER BY,
    ''' which keeps the two lists position-aligned.
    ''' </summary>
    Public Function GetCategoryNames(Optional ByVal bolEscapeJavaScript As Boolean = False)
        Dim strTemp As String
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                                    "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        Dim drrDataReader As System.Data.OleDb.OleDbDataReader


        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT nvcName FROM tblCategories WHERE nvcName <> '' ORDER BY nvcName;"
        drrDataReader = cmdOleDBCommand.ExecuteReader
        While drrDataReader.Read
            Dim strCategoryName As String = drrDataReader.GetValue(0)
            If bolEscapeJavaScript Then strCategoryName = EscapeJavaScript(strCategoryName)
            strTemp = strTemp & "'" & strCategoryName & "'|"
        End While
        objConnection.Close()

        If strTemp <> "" Then
            GetCategoryNames = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetCategoryNames = ""
        End If

    End Function

    Public Function GetCategoryIds()
        Dim strTemp As String
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                             "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        Dim drrDataReader As System.Data.OleDb.OleDbDataReader


        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT intId FROM tblCategories WHERE nvcName <> ''  ORDER BY nvcName;"
        drrDataReader = cmdOleDBCommand.ExecuteReader
        While drrDataReader.Read
            Dim intCategory As Integer = drrDataReader.GetValue(0)
            strTemp = strTemp & intCategory & "|"
        End While
        objConnection.Close()

        If strTemp <> "" Then
            GetCategoryIds = Mid(strTemp, 1, Len(strTemp) - 1)
        Else
            GetCategoryIds = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the certification name stored for the user, or for the current Windows user when
    ''' none is given. If that user has no entry, the "Default" entry is used, and if neither exists
    ''' the result is Nothing.
    ''' </summary>
    Public Function GetMPAAMaxAllowed(Optional ByVal strUser As String = "") As String
        Dim strMPAAMaxAllowed As String = Nothing

        If strUser = "" Then strUser = Environment.UserName

        ' First, check whether the user's specified a specific MPAA score they're
        ' allowed to see...
        strMPAAMaxAllowed = GetMachineConfiguration("MPAA_MaxAllowed", "Restrictions\" & strUser, strMPAAMaxAllowed)
        If strMPAAMaxAllowed Is Nothing Then strMPAAMaxAllowed = GetMachineConfiguration("MPAA_MaxAllowed", "Restrictions\Default", strMPAAMaxAllowed)

        GetMPAAMaxAllowed = strMPAAMaxAllowed
    End Function

    ''' <summary>
    ''' Uses -1 as a "not set for this user" marker: when the per-user lookup returns its -1
    ''' default, the "Default" entry is read with 0 as its own default. So 0 means no restriction
    ''' configured anywhere.
    ''' </summary>
    Public Function GetCategoryRestricted(Optional ByVal strUser As String = "") As Integer
        If strUser = "" Then strUser = Environment.UserName

        Dim intCategoryRestrict As Integer = -1

        intCategoryRestrict = GetMachineConfiguration("Category_Restrict", "Restrictions\" & strUser, intCategoryRestrict)
        If intCategoryRestrict = -1 Then intCategoryRestrict = GetMachineConfiguration("Category_Restrict", "Restrictions\Default", 0)

        GetCategoryRestricted = intCategoryRestrict

    End Function

    ''' <summary>
    ''' Resolves the restriction the same way as GetCategoryRestricted, then looks up the category
    ''' name. It returns "" when the value is 0 or below, or when no row has that id.
    ''' </summary>
    Public Function GetCategoryRestrictedName(Optional ByVal strUser As String = "") As String
        If strUser = "" Then strUser = Environment.UserName

        Dim intCategoryRestrict As Integer = -1

        intCategoryRestrict = GetMachineConfiguration("Category_Restrict", "Restrictions\" & strUser, intCategoryRestrict)
        If intCategoryRestrict = -1 Then intCategoryRestrict = GetMachineConfiguration("Category_Restrict", "Restrictions\Default", 0)

        If intCategoryRestrict > 0 Then
            Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                                        "Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
            Dim drrDataReader As System.Data.OleDb.OleDbDataReader

            objConnection.Open()
            cmdOleDBCommand = objConnection.CreateCommand
            cmdOleDBCommand.Connection = objConnection
            cmdOleDBCommand.CommandText = "SELECT nvcName FROM tblCategories WHERE intId = " & intCategoryRestrict
            drrDataReader = cmdOleDBCommand.ExecuteReader
            Dim strName As String = ""
            If drrDataReader.Read Then
                strName = drrDataReader.GetString(0)
            End If
            drrDataReader.Close()
            objConnection.Close()
            Return strName
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Translates the configured maximum certification into its intSort number. Nothing configured
    ''' returns 10. An empty string selects the highest intSort, because ExecuteScalar takes the
    ''' first row of the descending list. A name with no matching row gives ExecuteScalar Nothing,
    ''' which converts to 0.
    ''' </summary>
    Public Function GetMPAAMaxAllowedNumber() As Integer
        Dim strMPAAMaxAllowed As String
        Dim strUser As String

        strUser = Environment.UserName
        strMPAAMaxAllowed = GetMPAAMaxAllowed(strUser)
        If strMPAAMaxAllowed Is Nothing Then strMPAAMaxAllowed = GetMPAAMaxAllowed("Default")

        If strMPAAMaxAllowed IsNot Nothing Then
            Dim intMPAASort As Integer
            Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
            Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                                                    "Data Source=" & GetDatabasePath() & "belnebex.mdb;")

            objConnection.Open()
            cmdOleDBCommand = objConnection.CreateCommand
            cmdOleDBCommand.Connection = objConnection
            If strMPAAMaxAllowed <> "" Then
                ' OLE DB binds "?" placeholders by position, so the parameter name passed to
                ' AddWithValue does not affect matching.
                cmdOleDBCommand.CommandText = "SELECT intSort FROM tblCertifications WHERE nvcName = ?"
                cmdOleDBCommand.Parameters.AddWithValue("@nvcName", strMPAAMaxAllowed)
            Else
                cmdOleDBCommand.CommandText = "SELECT intSort FROM tblCertifications ORDER BY intSort DESC;"
            End If
            intMPAASort = cmdOleDBCommand.ExecuteScalar
            objConnection.Close()
            Return intMPAASort
        Else
            Return 10
        End If


    End Function

    ''' <summary>
    ''' Enumerates each subkey of a device table under HKEY_LOCAL_MACHINE and formats its DvcFN and
    ''' DvcUserAcct values, "" when absent, as "new Array('name','user')" script fragments joined by
    ''' "|". A missing table key yields "".
    ''' </summary>
    Public Function GetExtenderDevices() As String

        Dim objRegistry As Microsoft.Win32.Registry
        Dim objRegistryKey As Microsoft.Win32.RegistryKey
        Dim strSubKeys As String()
        Dim objRegistryExtenderKey As Microsoft.Win32.RegistryKey
        Dim strKey As String
        Dim strDeviceName As String
        Dim strDeviceUser As String
        Dim strDevice As String, strDevices As String


        objRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\MediaCenterPeripheral\DeviceTable")
        If Not objRegistryKey Is Nothing Then
            strSubKeys = objRegistryKey.GetSubKeyNames
            For Each strKey In strSubKeys
                objRegistryExtenderKey = objRegistryKey.OpenSubKey(strKey)
                strDeviceName = objRegistryExtenderKey.GetValue("DvcFN", "")
                strDeviceUser = objRegistryExtenderKey.GetValue("DvcUserAcct", "")
                objRegistryExtenderKey.Close()
                strDevice = "new Array('" & EscapeJavaScript(strDeviceName) & "','" & EscapeJavaScript(strDeviceUser) & "')"
                strDevices = strDevices & strDevice & "|"
            Next
            objRegistryKey.Close()

        End If

        If strDevices <> "" Then
            GetExtenderDevices = Mid(strDevices, 1, Len(strDevices) - 1)
        Else
            GetExtenderDevices = ""
        End If

    End Function

    ''' <summary>
    ''' Decides access from the title's certification name. "unrated" depends only on
    ''' bolBlockUnrated. A known name is allowed when its position in the list below is at most
    ''' intMaxAllowed, and an unknown name is denied. When no title row is found, the Else branch
    ''' returns nothing explicitly, so the Boolean result is False.
    ''' </summary>
    Public Function ParentalTitleAllowed(ByVal intTitle As Integer, ByVal bolBlockUnrated As Boolean, ByVal intMaxAllowed As Integer) As Boolean
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand

        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                                                   "Data Source=" & GetDatabasePath() & "belnebex.mdb;")

        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT tblCertifications.nvcName FROM tblCertifications, tblTitles WHERE tblTitles.intCertification = tblCertifications.intId AND tblTitles.intId = " & intTitle & ";"
        Dim drrDataReader As System.Data.OleDb.OleDbDataReader = cmdOleDBCommand.ExecuteReader
        If drrDataReader.Read Then
            ' Positions give the ranking: g=1, pg=3, pg-13=4, r=6, nc-17=7. IndexOf returns the
            ' first match, so the blank entries only make "" resolve to 0. Example: "PG-13"
            ' lowercases to index 4, which is allowed with intMaxAllowed 4 and denied with 3.
            Dim arlMPAAOrder As New ArrayList
            arlMPAAOrder.Add("")
            arlMPAAOrder.Add("g")
            arlMPAAOrder.Add("")
            arlMPAAOrder.Add("pg")
            arlMPAAOrder.Add("pg-13")
            arlMPAAOrder.Add("")
            arlMPAAOrder.Add("r")
            arlMPAAOrder.Add("nc-17")
            arlMPAAOrder.Add("")

            Dim strMPAARating As String = "Unrated"

            ' A NULL certification becomes "", which maps to index 0 and is therefore allowed
            ' whenever intMaxAllowed is 0 or more.
            If Not drrDataReader.IsDBNull(0) Then
                strMPAARating = drrDataReader.GetString(0)
            Else
                strMPAARating = ""
            End If
            drrDataReader.Close()
            objConnection.Close()

            'Check if the user can view this title
            If LCase(strMPAARating) <> "unrated" Then
                If arlMPAAOrder.IndexOf(LCase(strMPAARating)) > -1 Then
                    If arlMPAAOrder.IndexOf(LCase(strMPAARating)) <= intMaxAllowed Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                If Not bolBlockUnrated Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            drrDataReader.Close()
            objConnection.Close()
        End If

    End Function

    ''' <summary>
    ''' Returns the filter's name. When no row matches, ExecuteScalar returns Nothing, and that
    ''' becomes the result.
    ''' </summary>
    Public Function GetFilterTitle(ByVal intId As Integer) As String
        Dim cmdOleDBCommand As System.Data.OleDb.OleDbCommand
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " & _
                              "Data Source=" & GetDatabasePath() & "belnebex.mdb;")


        objConnection.Open()
        cmdOleDBCommand = objConnection.CreateCommand
        cmdOleDBCommand.CommandText = "SELECT nvcName FROM tblFilters WHERE intId = " & intId
        GetFilterTitle = cmdOleDBCommand.ExecuteScalar()
        objConnection.Close()

    End Function

    ''' <summary>
    ''' Reads the default value of the registered open command under HKEY_CLASSES_ROOT for the file
    ''' type named in the key, and strips the " %1" argument placeholder to leave the command line
    ''' itself. When the key is absent, the result is Nothing.
    ''' </summary>
    Public Function GetTheaterTekInstallPath() As String
        Dim objRegistry As Microsoft.Win32.Registry
        Dim objRegistryKey As Microsoft.Win32.RegistryKey
        Dim strCommand As String

        objRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("TheaterTek.playback\shell\open\command")
        If Not objRegistryKey Is Nothing Then
            strCommand = objRegistryKey.GetValue("")
            objRegistryKey.Close()
            Return strCommand.Replace(" %1", "")
        Else
            Return Nothing
        End If

    End Function

End Class
