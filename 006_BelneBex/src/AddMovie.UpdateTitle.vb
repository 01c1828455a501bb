Option Explicit On

Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.IO

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' UpdateTitle writes the edited form back to the title selected in cmbMovies. It then rewrites
    ''' the title's genres, discs, series, categories and actors, closes the connection, reloads the
    ''' movie list and leaves edit mode. Every sub-save receives this method's open connection
    ''' rather than opening its own, so all the writes below run on the one Jet connection opened
    ''' here.
    ''' </summary>
    Private Sub UpdateTitle()
        'Open the database connection
        Dim objOleDbConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        ' The data source is GetDatabasePath() followed directly by the file name belnebex.mdb, so
        ' that path has to end with a directory separator. The same holds for the Covers paths
        ' built below.
        objOleDbConnection.Open()

        'Get configured data provider
        Dim objDataProvider As Object = hshDataProviders.Item(strDataProviderName)

        'Update the database
        Dim strDVDRelease As Object
        If Not txtDVDRelease.Text = "" Then
            Try
                ' Only text that CDate can read becomes a Jet date literal. For example,
                ' 2005-03-01 is written as #2005-03-01#. Unreadable text falls into the Catch, and
                ' an empty box takes the Else branch; both store NULL. The value is kept as a bare
                ' SQL fragment, without quotes, because it is pasted unquoted into the UPDATE
                ' below.
                strDVDRelease = "#" & CDate(txtDVDRelease.Text).ToString("yyyy-MM-dd") & "#"
            Catch ex As Exception
                strDVDRelease = "NULL"
            End Try
        Else
            strDVDRelease = "NULL"
        End If

        'Process image
        Dim strCoverImageFile As String = ""
        Dim intCoverWidth As Integer = 0
        Dim intCoverHeight As Integer = 0
        ' The width and height come from whatever image the picture box shows, whether it changed
        ' or not. They stay 0 only when the box is empty, and in that case strCoverImageFile also
        ' stays empty, so the row's cover name is cleared.
        If Not picCover.Image Is Nothing Then
            intCoverWidth = picCover.Image.Width
            intCoverHeight = picCover.Image.Height
            ' When the user replaced the cover, the files of the previous name are removed first:
            ' the main image and its tmb, onl, out and sbs variants. Any file error is swallowed,
            ' so a locked or absent file does not stop the save. An unchanged cover simply keeps
            ' its existing name from strCoverGuid.
            If bolCoverChanged Then
                strCoverImageFile = strCoverGuid
                If Not strCoverImageFile = "" Then
                    Try
                        If File.Exists(GetDatabasePath & "Covers\" & strCoverImageFile & ".jpg") Then
                            File.Delete(GetDatabasePath & "Covers\" & strCoverImageFile & ".jpg")
                        End If
                        If File.Exists(GetDatabasePath & "Covers\tmb" & strCoverImageFile & ".jpg") Then
                            File.Delete(GetDatabasePath & "Covers\tmb" & strCoverImageFile & ".jpg")
                        End If
                        If File.Exists(GetDatabasePath & "Covers\onl" & strCoverImageFile & ".jpg") Then
                            File.Delete(GetDatabasePath & "Covers\onl" & strCoverImageFile & ".jpg")
                        End If
                        If File.Exists(GetDatabasePath & "Covers\out" & strCoverImageFile & ".jpg") Then
                            File.Delete(GetDatabasePath & "Covers\out" & strCoverImageFile & ".jpg")
                        End If
                        If File.Exists(GetDatabasePath & "Covers\sbs" & strCoverImageFile & ".jpg") Then
                            File.Delete(GetDatabasePath & "Covers\sbs" & strCoverImageFile & ".jpg")
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' The replacement cover always gets a new GUID name. SaveTitleImages writes the
                ' image files under that name, and the same name is stored in nvcCover below, so
                ' the row and the files on disk agree.
                Dim strGuid As System.Guid = System.Guid.NewGuid()
                strCoverImageFile = strGuid.ToString
                SaveTitleImages(strCoverImageFile, picCover.Image)
            Else
                strCoverImageFile = strCoverGuid
            End If
        End If

        'Get the director id
        Dim objCmd As OleDbCommand
        Dim objRead As OleDbDataReader
        strDirectorName = txtDirector.Text
        Dim intDirectorId As Integer = 0
        objCmd = objOleDbConnection.CreateCommand()
        ' Directors are matched by exact name. When there is no match, a row is inserted with an
        ' empty image and biography, a zero image size, and the current provider name and
        ' identifier. The same SELECT is then run again to read the autonumber the insert
        ' produced. If that second read finds nothing, the title is linked to director 0.
        objCmd.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirectorName) & "'"
        objRead = objCmd.ExecuteReader()
        If Not objRead.Read() Then
            'Director doesn't exist yet, add them
            objRead.Close()
            Dim strSQLDirectorBiographyImage As String = ""
            Dim intDirectorBiographyImageWidth As Integer = 0
            Dim intDirectorBiographyImageHeight As Integer = 0
            Dim strSQLDirectorBiography As String = ""

            objCmd = objOleDbConnection.CreateCommand()
            objCmd.CommandText = "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId)" & _
                              " VALUES ('" & SecureSQL(strDirectorName) & "', '" & SecureSQL(strSQLDirectorBiographyImage) & "', " & _
                              intDirectorBiographyImageWidth & ", " & _
                              intDirectorBiographyImageHeight & "," & _
                              "'" & SecureSQL(strSQLDirectorBiography) & "', '" & SecureSQL(strDataProviderName) & "', '" & SecureSQL(strDirectorIdentifier) & "')"
            objCmd.ExecuteNonQuery()

            objCmd = objOleDbConnection.CreateCommand()
            objCmd.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirectorName) & "'"
            objRead = objCmd.ExecuteReader()
            If Not objRead.Read() Then
                intDirectorId = 0
            Else
                intDirectorId = objRead.GetValue(0)
            End If
        Else
            intDirectorId = objRead.GetValue(0)
        End If
        objRead.Close()

        'Get the MPAA rating
        Dim strMpaaRating As String = "Unrated"
        ' Index 0 is treated like no selection, so both 0 and -1 give "Unrated". Any other entry's
        ' text is looked up by name in tblCertifications, and a name with no row yields
        ' certification id 0.
        If Not cmbMPAARating.SelectedIndex <= 0 Then
            strMpaaRating = cmbMPAARating.Items(cmbMPAARating.SelectedIndex)
        End If

        Dim intCertificationId As Integer
        objCmd = objOleDbConnection.CreateCommand()
        objCmd.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(strMpaaRating) & "'"
        objRead = objCmd.ExecuteReader()
        If objRead.Read() Then
            intCertificationId = objRead.GetValue(0)
        Else
            intCertificationId = 0
        End If
        objRead.Close()

        ' Blank or non-numeric fields are overwritten in the text boxes themselves, so the user
        ' also sees the defaults: year 1900, runtime 0 and rating 0. The year has to be numeric
        ' because CInt in the UPDATE would throw on other text. Rating and runtime also pass
        ' through Val, which reads only leading digits, so "95 min" gives 95.
        If Not IsNumeric(txtProductionYear.Text) Then
            txtProductionYear.Text = "1900"
        End If
        If txtRuntime.Text = "" Then
            txtRuntime.Text = "0"
        End If
        If txtRating.Text = "" Then
            txtRating.Text = "0"
        End If

        ' -1 is stored when the collection-number box is empty or not numeric. For example, "12"
        ' gives 12, while "12a" gives -1.
        Dim intCollectionNumber As Integer = -1
        If Not txtCollectionNumber.Text = "" Then
            If IsNumeric(txtCollectionNumber.Text) Then
                intCollectionNumber = CInt(txtCollectionNumber.Text)
            End If
        End If

        ' The key for the UPDATE is the Item value of the entry selected in cmbMovies. The list
        ' therefore has to still point at the edited title when saving.
        Dim tiId As ListItem = cmbMovies.SelectedItem
        Dim intId As Integer = tiId.Item

        objCmd = objOleDbConnection.CreateCommand()
        ' Text fields are cut to 255 characters to fit their TEXT(255) columns, while the
        ' description is written whole. chkWatched.Checked is concatenated as True or False.
        ' intTrailerType is the column that UpgradeDatabase fills with 1 for a file, 2 for a
        ' folder and -1 otherwise.
        objCmd.CommandText = "UPDATE tblTitles SET " & _
                             "intCollectionNumber = " & CStr(intCollectionNumber) & ", " & _
                             "nvcLocalTitle = '" & SecureSQL(Microsoft.VisualBasic.Left(txtLocalTitle.Text, 255)) & "', " & _
                             "nvcOriginalTitle = '" & SecureSQL(Microsoft.VisualBasic.Left(txtOriginalTitle.Text, 255)) & "', " & _
                             "ntxDescription = '" & SecureSQL(txtDescription.Text) & "', " & _
                             "nvcDirector = '" & SecureSQL(Microsoft.VisualBasic.Left(txtDirector.Text, 255)) & "', " & _
                             "intDirector = " & intDirectorId & ", " & _
                             "intProductionYear = " & CInt(txtProductionYear.Text) & ", " & _
                             "datDVDRelease = " & strDVDRelease & ", " & _
                             "intRating = " & CInt(Val(txtRating.Text)) & ", " & _
                             "intRuntime = " & CInt(Val(txtRuntime.Text)) & ", " & _
                             "nvcCover = '" & strCoverImageFile & "', " & _
                             "intCoverWidth = " & intCoverWidth & ", " & _
                             "intCoverHeight = " & intCoverHeight & ", " & _
                             "nvcTrailerUrl = '" & SecureSQL(Microsoft.VisualBasic.Left(txtLocalTrailer.Text, 255)) & "', " & _
                             "intTrailerType = " & intLocalTrailerType & ", " & _
                             "nvcTagLine = '" & SecureSQL(Microsoft.VisualBasic.Left(txtTagLine.Text, 255)) & "', " & _
                             "bitWatched = " & chkWatched.Checked & ", " & _
                             "intCertification = " & intCertificationId & ", " & _
                             "nvcCertificationCause = '" & SecureSQL(Microsoft.VisualBasic.Left(txtMPAARatingCause.Text, 255)) & "', " & _
                             "nvcDataProvider = '" & SecureSQL(strDataProviderName) & "', " & _
                             "nvcDataProviderId = '" & SecureSQL(strDataProviderId) & "' " & _
                             "WHERE intId = " & intId & ";"
        objCmd.ExecuteNonQuery()

        'Save genres
        UpdateTitleGenres(intId, aryItemGenres, objOleDbConnection)

        'Save Disc Info
        UpdateTitleDiscs(intId, aryItemDiscs, False, objOleDbConnection)

        'Save Series Info
        UpdateTitleSeries(intId, aryItemSeries, objOleDbConnection)

        'Save Category info
        UpdateTitleCategories(intId, aryItemCategories, objOleDbConnection)

        'Save actors related information
        Dim aryPeopleListItems As New ArrayList
        ' The actor items are copied into an ArrayList. That list goes first to UpdateActorData,
        ' together with the provider table and the status bar, and then to UpdateTitleActors,
        ' which writes the title's actor links from the same list.
        For Each objItem As PersonListItem In lstActors.Items
            aryPeopleListItems.Add(objItem)
        Next
        UpdateActorData(aryPeopleListItems, hshDataProviders, sbpStatus, objOleDbConnection)
        UpdateTitleActors(intId, aryPeopleListItems, objOleDbConnection)

        'Close the database
        objOleDbConnection.Close()

        'Set status text to saved
        sbpStatus.Text = LocalizationString(10075, "")

        'Reload the list of movies
        PopulateCmbMovies()

        ' The cancel-edit handler is called directly with Nothing for both arguments, reusing its
        ' code to leave edit mode once the save is done.
        btnCancelEdit_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The schema upgrade runs only on the first activation, guarded by bolFirstLoad. It runs
    ''' before the next collection number is fetched into the box, so that query reads an already
    ''' upgraded database.
    ''' </summary>
    Private Sub AddMovie_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If bolFirstLoad Then
            bolFirstLoad = False
            UpgradeDatabase()
            txtCollectionNumber.Text = GetNextCollectionNumber(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' LoadDataProviders works in two stages. First it copies modules that an earlier run
    ''' downloaded into ModuleUpdates over those in Modules. Then it loads every DLL in Modules,
    ''' registers each provider object in hshDataProviders by its name, and compares versions with
    ''' the list fetched from the web service. Fresh downloads land in ModuleUpdates and are copied
    ''' in only on the next call, which is why the user is asked to restart.
    ''' </summary>
    Private Sub LoadDataProviders()
        'First of all, apply all pending updates
        If Directory.Exists(GetInstallPath & "ModuleUpdates") Then
            Dim bolFail As Boolean = False
            For Each strDestination As String In Directory.GetFiles(GetInstallPath & "ModuleUpdates")
                ' The file name is the text after the last separator. For "a\b\X.dll", the length
                ' is 9 and the last separator is at position 4, so Right(…, 5) gives "X.dll".
                ' Copies overwrite existing modules.
                Dim strModuleFile As String = Microsoft.VisualBasic.Right(strDestination, Len(strDestination) - InStrRev(strDestination, Path.DirectorySeparatorChar))
                Try
                    File.Copy(strDestination, GetInstallPath & "Modules\" & strModuleFile, True)
                Catch ex As Exception
                    bolFail = True
                End Try
            Next
            ' The update folder is deleted only when every copy succeeded. If any copy failed, all
            ' pending files stay and are tried again on the next call.
            If Not bolFail Then
                Directory.Delete(GetInstallPath & "ModuleUpdates", True)
            Else
                MsgBox("Could not copy in updated Data Providers.")
            End If
        End If

        'Check for updated data providers
        Dim strWebService As String = GetMachineConfiguration("WebService", "", Nothing)
        Dim xmlMod As New Xml.XmlDocument
        Try
            ' A failed load leaves xmlMod empty. No provider node is then found and no web-listed
            ' module is queued, but the local modules still load below.
            xmlMod.Load(strWebService & "DataProviders.aspx")
        Catch ex As Exception
        End Try
        Dim bolUpdatesAvailable As Boolean = False
        Dim aryModulesToUpdate As New ArrayList
        Dim strModule As String = Dir(GetInstallPath() & "Modules\*.dll")
        Do Until strModule = ""
            ' Every exported type with a public parameterless constructor is instantiated and read
            ' late-bound for ProviderName, ProviderDescription and Version. Types without such a
            ' constructor are skipped. Version is multiplied by 100 so that 1.2 becomes 120, and
            ' that integer is compared with the moduleversion attribute.
            Dim obj As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(GetInstallPath() & "Modules\" & strModule)
            Dim aryTypes As System.Type() = obj.GetExportedTypes()
            Dim productType As System.Type
            For index As Long = 0 To UBound(aryTypes)
                productType = aryTypes(index)
                Dim constructor As System.Reflection.ConstructorInfo = productType.GetConstructor(System.Type.EmptyTypes)
                If Not constructor Is Nothing Then
                    Dim o As Object = constructor.Invoke(System.Type.EmptyTypes)
                    Dim strProviderName As String = o.ProviderName
                    Dim strProviderDescription As String = o.ProviderDescription
                    Dim intProviderVersion As Integer = o.Version * 100

                    'Check version
                    Dim ndDataProvider As Xml.XmlNode
                    ndDataProvider = xmlMod.SelectSingleNode("DataProviders/DataProvider[@identifier = '" & strProviderName & "']")
                    If Not ndDataProvider Is Nothing Then
                        Dim intVersionWeb As Integer = Integer.Parse(GetNodeAttribute(ndDataProvider, "dataproviderversion", 0))
                        Dim intModuleVersionWeb As Integer = Integer.Parse(GetNodeAttribute(ndDataProvider, "moduleversion", 0))
                        Dim strModuleWeb As String = GetNodeAttribute(ndDataProvider, "module", "")
                        ' Only entries whose dataproviderversion is exactly 100 are compared. When
                        ' their moduleversion is higher than the local one, the module file name
                        ' from the entry is queued.
                        If intVersionWeb = 100 Then 'Current data provider version
                            If intModuleVersionWeb > intProviderVersion Then
                                aryModulesToUpdate.Add(strModuleWeb)
                                bolUpdatesAvailable = True
                            End If
                        End If
                    End If


                    hshDataProviders.Add(strProviderName, o)

                End If
            Next
            strModule = Dir()
        Loop
        ' Every module listed on the web that has no file in Modules is queued together with its
        ' logo file. This way providers not installed at all are offered too, not only newer
        ' versions of installed ones.
        Dim ndDataProviders As Xml.XmlNodeList = xmlMod.SelectNodes("DataProviders/DataProvider")
        Dim ndDataProvider2 As Xml.XmlNode
        Dim strModuleText As String
        Dim strLogoFile As String
        For Each ndDataProvider2 In ndDataProviders
            strModuleText = GetNodeAttribute(ndDataProvider2, "module", "")
            strLogoFile = GetNodeAttribute(ndDataProvider2, "logo", "")
            If Not File.Exists(GetInstallPath() & "Modules\" & strModuleText) Then
                'Need new module
                aryModulesToUpdate.Add(strModuleText)
                aryModulesToUpdate.Add(strLogoFile)
                bolUpdatesAvailable = True
            End If
        Next
        If bolUpdatesAvailable Then
            ' The prompt is skipped when the user setting IgnoreDataProviderUpdates is 1. That is
            ' the value the "Never update" button (Button2) stores.
            If Not GetUserConfiguration("IgnoreDataProviderUpdates", "", 0) = 1 Then
                'Ask if they want to update
                Dim dlg As New ExtendedMessageBoxDialog("One or more updated Data Providers are available, it is highly recommended to update these, do you ""BelneBex"" to automatically update these now?", "Update", "Never update", "Later", "Updated Data Providers")
                If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    If dlg.ButtonPressed = "Button1" Then
                        Dim bolFailures As Boolean = False

                        If Not Directory.Exists(GetInstallPath() & "ModuleUpdates") Then
                            Try
                                Directory.CreateDirectory(GetInstallPath() & "ModuleUpdates")
                            Catch ex As Exception

                            End Try
                        End If
                        If Directory.Exists(GetInstallPath() & "ModuleUpdates") Then
                            For Each strModuleToUpdate As String In aryModulesToUpdate
                                Try
                                    ' A queued name that Path.GetFileName would change, meaning it
                                    ' carries directory parts, is not downloaded and counts as a
                                    ' failure. This keeps every download inside ModuleUpdates. A
                                    ' download exception also counts as a failure, but the
                                    ' remaining modules are still tried.
                                    If Not Path.GetFileName(strModuleToUpdate) = strModuleToUpdate Then
                                        bolFailures = True
                                    Else
                                        DownloadFile(strWebService & "DataProviders\" & strModuleToUpdate, GetInstallPath & "ModuleUpdates\" & strModuleToUpdate, 5, 1000, 0)
                                    End If
                                Catch ex As Exception
                                    bolFailures = True
                                End Try
                            Next
                        Else
                            bolFailures = True
                        End If

                        If Not bolFailures Then
                            MsgBox("Please restart ""Manage Collection"" to load the updated modules.")
                        Else
                            MsgBox("Downloading updates modules failed.")
                        End If
                    ElseIf dlg.ButtonPressed = "Button2" Then
                        SetUserConfiguration("IgnoreDataProviderUpdates", 1, "", True)
                    End If
                End If


            End If
        End If
    End Sub
    Private Function OpenDatabase(Optional ByVal bolRetry As Boolean = False) As String
        If OpenDatabaseFile.ShowDialog = DialogResult.OK Then
            If Not OpenDatabaseFile.FileName = "" Then
                ' The database folder is the chosen path up to and including its last separator,
                ' so a file picked in "D:\Data\" gives "D:\Data\". The folder is accepted only if
                ' it contains both a Covers and a Photos subfolder. Otherwise a message is shown
                ' and the dialog reopens through recursion, until a valid folder is chosen or the
                ' user cancels, which returns Nothing.
                Dim strDirectoryToCheck As String = Microsoft.VisualBasic.Left(OpenDatabaseFile.FileName, InStrRev(OpenDatabaseFile.FileName, Path.DirectorySeparatorChar))
                If Directory.Exists(strDirectoryToCheck & "Covers") And Directory.Exists(strDirectoryToCheck & "Photos") Then
                    Return strDirectoryToCheck
                Else
                    MsgBox(LocalizationString(10444, ""))
                    Return OpenDatabase(False)
                End If
            End If
        End If
        Return Nothing
    End Function

#Region " Windows Form Designer generated code "

#End Region

End Class
