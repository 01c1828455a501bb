' Sets up the collection-management form and loads one title at a time from a Jet database for
' editing. On load, AddMovie_Load fills the provider list and restores the saved provider, makes
' sure a database path exists in the registry, and then fills the title list, the status counts
' and the rating list. Choosing a title runs cmbMovies_SelectedIndexChanged, which reads that
' title's row and its linked discs, genres, series, categories and actors into controls and into
' form-level lists that later editing code works on. GetDatabasePath supplies the folder that
' every query's connection string and every cover path is built from. CheckLocale prunes unused
' entries from localization XML files, and FitText shortens strings to fit a pixel width.
#Region "Imports"

Imports System.IO
Imports System.Web
Imports System.Data.OleDb
Imports System.Xml
Imports System.Globalization
Imports System.DirectoryServices
Imports Microsoft.Win32

#End Region

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

#Region "Methods"

#Region "Locale checking"

    ''' <summary>
    ''' Deletes every localization/str entry whose id text appears nowhere in the combined contents
    ''' of the check folder. Each XML file in the localization folder is rewritten in place. The
    ''' match is a plain substring search, so an id such as "100" is kept whenever "10005" occurs
    ''' anywhere in the checked text.
    ''' </summary>
    Private Sub CheckLocale()
        Dim strFiles() As String
        Dim strFile As String
        Dim objReader As StreamReader
        Dim objNode As XmlNode
        Dim strContent As String = ""
        Dim strResultOnlineId As String = ""
        Dim strFilePath As String
        Dim strId As String = ""
        Dim objNodeList As XmlNodeList

        strContent = ""
        ' All files in the folder are read in full and joined into one string, so every id lookup
        ' below searches one block of text.
        strFiles = Directory.GetFiles("D:\CheckFiles")
        For Each strFile In strFiles
            objReader = New StreamReader(strFile)
            strContent &= objReader.ReadToEnd
            objReader.Close()
        Next

        For Each strFile In Directory.GetFiles("D:\Localization Files")
            Dim objLocaleDoc As XmlDocument = New XmlDocument()
            objLocaleDoc.Load(strFile)

            objNodeList = objLocaleDoc.SelectNodes("localization/str")
            ' The selected nodes are copied into a separate list first, so removing children from
            ' the document cannot change the collection that is being walked.
            Dim aryNodes As New ArrayList
            For Each objNode In objNodeList
                aryNodes.Add(objNode)
            Next
            For Each objNode In aryNodes
                ' The id is reset for each node so that a value from the previous node can't carry
                ' over when the attribute read fails.
                strId = ""
                Try
                    ' Any exception from GetNodeAttribute is swallowed and strId stays empty, so
                    ' the check at the next If keeps that node.
                    strId = GetNodeAttribute(objNode, "id", 0)
                Catch objException As Exception

                End Try
                If strId <> "" Then
                    If strContent.IndexOf(strId) = -1 Then
                        'Remove
                        objLocaleDoc.SelectSingleNode("localization").RemoveChild(objNode)
                    End If
                End If
            Next
            ' The file is saved whether or not anything was removed.
            objLocaleDoc.Save(strFile)
        Next
    End Sub

#End Region


#Region "Create Dynamic Screen"

    Public Shared Function FitText(ByVal text As String, ByVal pixels As Integer, ByVal thisFont As System.Drawing.Font, ByVal addAfter As String) As String
        ' returns a string that when drawn will fit within the pixel amount that
        ' you pass. This can be used for resizing column widths.
        ' newColumnWidth = FitText(foo, myGridView.Columns(0).Width, Nothing, "...")

        ' we will need a temporary object to grab thne Graphics object
        ' From it, grab a Graphics
        '
        Dim tempLabel As New Windows.Forms.Label
        ' A throwaway Label is used only to obtain a Graphics object for MeasureString; both are
        ' disposed before the function returns.
        Dim g As Drawing.Graphics = tempLabel.CreateGraphics

        ' since we have it, we can grab the font if thisFont is Nothing
        '
        Dim workingPixels As Single = pixels - 1
        ' didTruncate decides both when the loop stops and whether addAfter gets appended.
        Dim didTruncate As Boolean = False
        Dim returnStr As String = String.Empty

        ' When no font is passed, the text is measured with the label's default font.
        If thisFont Is Nothing Then
            thisFont = tempLabel.Font
        End If

        ' now subtract pixels for the addAfter
        '
        If addAfter.Trim.Length > 0 Then
            ' The trimmed suffix width is reserved up front. When it uses up all the space
            ' (workingPixels <= 0), the function returns an empty string.
            workingPixels -= g.MeasureString(addAfter.Trim, thisFont).Width
        End If
        If workingPixels > 0 Then
            ' subtracted addAfter's asking for space
            ' now let's do the real work
            '
            Dim currentSize As Drawing.SizeF
            ' Example: 40 characters measured at 200 px with workingPixels 99 give CInt(40 * 99 /
            ' 200) = CInt(19.8) = 20 characters kept.
            returnStr = text
            ' The loop makes at most one cut. It ends at once when the text already fits, and
            ' otherwise after the first proportional cut because didTruncate becomes True, so the
            ' result is a proportional estimate rather than a re-measured fit.
            Do
                currentSize = g.MeasureString(returnStr, thisFont)
                If currentSize.Width > workingPixels Then
                    ' We need to truncate.
                    '
                    returnStr = returnStr.Substring(0, CInt(returnStr.Length * workingPixels / currentSize.Width))
                    didTruncate = True
                End If
            Loop While currentSize.Width > workingPixels And Not didTruncate

            ' add addAfter - it will display only if truncation occurred
            '
            If didTruncate And addAfter.Trim.Length > 0 Then
                ' The suffix is added only after a cut, so text that already fits is returned
                ' unchanged with no "...".
                returnStr &= addAfter.Trim
            End If
        End If
        ' return
        '
        g.Dispose()
        tempLabel.Dispose()
        Return returnStr

    End Function

#End Region

    ''' <summary>
    ''' Runs once when the form loads. Its call order matters: the providers are loaded before the
    ''' provider combo is filled, and the database path is settled before any query builds a
    ''' connection string from it.
    ''' </summary>
    Private Sub AddMovie_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Default user settings are created before GetUserConfiguration is read further down.
        Common.CreateDefaultUserSettings()

        SetLocalizationStrings()
        LoadDataProviders()

        ' For an empty provider collection the array bound is -1, which gives a zero-length array,
        ' and the combo simply stays empty. Items appear in whatever order the keys collection
        ' yields.
        Dim arrDataProviders(hshDataProviders.Count - 1) As String
        hshDataProviders.Keys.CopyTo(arrDataProviders, 0)

        For Each strDataProvider As String In arrDataProviders
            cmbProvider.Items.Add(strDataProvider)
        Next

        ' Index 0 is selected first as a fallback. It is then replaced by the position of the
        ' saved provider, or of the default passed to GetUserConfiguration, when that name is in
        ' the list.
        If cmbProvider.Items.Count > 0 Then
            cmbProvider.SelectedIndex = 0
            Dim strProvider As String = Common.GetUserConfiguration("DataProvider", "", "IMDB.com")
            If Not strProvider Is Nothing Then
                cmbProvider.SelectedText = strProvider
                For i As Integer = 0 To cmbProvider.Items.Count - 1
                    ' Items are compared with = on Object, which is a late-bound string comparison
                    ' against the stored provider name.
                    If cmbProvider.Items(i) = strProvider Then
                        cmbProvider.SelectedIndex = i
                    End If
                Next
            End If
        End If

        ' When the registry holds no path, the user is asked for a database through
        ' OpenDatabase(True), and the path is stored only when one comes back.
        If GetDatabasePath() Is Nothing Then
            Dim strOpenDatabase As String = OpenDatabase(True)
            If strOpenDatabase IsNot Nothing Then
                SetDatabasePath(strOpenDatabase)
            End If
        End If

        ' The status bar is set up before PopulateCmbMovies writes the title, actor and director
        ' counts into its panels.
        InitializeStatusBar()
        PopulateCmbMovies()
        PopulateCmbMPAARating()

        OpenCoverFile.FileName = ""
    End Sub

    ''' <summary>
    ''' Loads the chosen title into the editor. intTitleEditing records the combo index, which is -1
    ''' when nothing is selected. In that case no controls change and no database connection is
    ''' opened.
    ''' </summary>
    Private Sub cmbMovies_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMovies.SelectedIndexChanged
        intTitleEditing = cmbMovies.SelectedIndex

        If cmbMovies.SelectedIndex > -1 Then

            btnCancelEdit.Enabled = True
            btnDeleteTitle.Visible = True

            ' The add button's caption switches to a different localized string while an existing
            ' title is being edited.
            btnAddTitle.Text = LocalizationString(10544, "")
            
            'Reset Controls
            lstResults.Items.Clear()
            lstActors.Items.Clear()
            txtSearch.Text = ""
            Dim intMovieId As Integer

            ' PopulateCmbMovies stores each title's intId as the ListItem value, so it is read
            ' back here as the key for every query below.
            Dim objSelectedItem As ListItem = CType(cmbMovies.SelectedItem, ListItem)
            intMovieId = CType(objSelectedItem.Item, Integer)

            ' The registry path is joined straight to the file name, so the stored path must end
            ' with a directory separator for "belnebex.mdb" to resolve.
            Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            Dim objCommand As OleDbCommand
            objConnection.Open()

            objCommand = objConnection.CreateCommand()
            ' This is an inner join on the certification. If a title has no matching
            ' tblCertifications row, Read returns False and no field is changed apart from the
            ' lists cleared above. The reader ordinals below follow the column order of this
            ' SELECT; for example, 18 is intCollectionNumber and 19 is intTrailerType.
            objCommand.CommandText = "SELECT tblTitles.nvcLocalTitle, tblTitles.nvcOriginalTitle, tblTitles.ntxDescription, tblTitles.nvcDirector, tblTitles.intProductionYear, tblTitles.datDVDRelease, tblTitles.intRating, tblTitles.intRuntime, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, tblTitles.nvcTagLine, tblTitles.bitWatched, tblTitles.nvcTrailerUrl, tblCertifications.nvcName, tblTitles.nvcCertificationCause, tblTitles.nvcDataProvider, tblTitles.nvcDataProviderId, tblTitles.intCollectionNumber, tblTitles.intTrailerType FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblTitles.intId = " & intMovieId & ";"
            Dim objMovieReader As OleDbDataReader = objCommand.ExecuteReader
            If objMovieReader.Read Then
                txtCollectionNumber.Text = ""
                ' A collection number of -1, like a null, is shown as an empty box.
                If Not objMovieReader.IsDBNull(18) Then
                    If Not objMovieReader.GetValue(18) = -1 Then
                        txtCollectionNumber.Text = objMovieReader.GetValue(18)
                    End If
                End If
                If Not objMovieReader.IsDBNull(19) Then
                    ' When the trailer type column is null, intLocalTrailerType keeps its current
                    ' value.
                    intLocalTrailerType = CType(objMovieReader.GetValue(19), Integer)
                End If
                If Not objMovieReader.IsDBNull(0) Then
                    txtLocalTitle.Text = objMovieReader.GetString(0)
                Else
                    txtLocalTitle.Text = ""
                End If
                If Not objMovieReader.IsDBNull(1) Then
                    txtOriginalTitle.Text = objMovieReader.GetString(1)
                Else
                    txtOriginalTitle.Text = ""
                End If
                If Not objMovieReader.IsDBNull(2) Then
                    txtDescription.Text = objMovieReader.GetString(2)
                Else
                    txtDescription.Text = ""
                End If
                If Not objMovieReader.IsDBNull(3) Then
                    txtDirector.Text = objMovieReader.GetString(3)
                Else
                    txtDirector.Text = ""
                End If
                ' A production year of 1900 is shown as an empty box. This column is read without
                ' a null check.
                If objMovieReader.GetInt32(4) = 1900 Then
                    txtProductionYear.Text = ""
                Else
                    txtProductionYear.Text = objMovieReader.GetInt32(4)
                End If
                If Not objMovieReader.IsDBNull(5) Then
                    ' The date is formatted with the current culture's short date pattern, the
                    ' same pattern that SetLocalizationStrings shows in lblDateFormat.
                    txtDVDRelease.Text = CType(objMovieReader.GetDateTime(5).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern), String)
                Else
                    txtDVDRelease.Text = ""
                End If
                If Not objMovieReader.IsDBNull(6) Then
                    txtRating.Text = objMovieReader.GetInt32(6)
                Else
                    txtRating.Text = ""
                End If
                If Not objMovieReader.IsDBNull(7) Then
                    txtRuntime.Text = objMovieReader.GetInt32(7)
                Else
                    txtRuntime.Text = ""
                End If
                
                ' Image.FromFile keeps its source file open until the image is disposed, so the
                ' previous cover is disposed before another one is loaded.
                If Not picCover.Image Is Nothing Then
                    picCover.Image.Dispose()
                    picCover.Image = Nothing
                End If
                If Not objMovieReader.IsDBNull(8) Then
                    If objMovieReader.GetString(8) <> "" Then
                        ' nvcCover holds a file base name, and the cover is expected at <database
                        ' path>Covers\<name>.jpg. Every failure path clears both the picture and
                        ' strCoverGuid, and bolCoverChanged is reset only when a cover loads
                        ' successfully.
                        If File.Exists(GetDatabasePath() & "Covers\" & objMovieReader.GetString(8) & ".jpg") Then
                            Try
                                picCover.Image = Image.FromFile(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & objMovieReader.GetString(8) & ".jpg")
                                bolCoverChanged = False
                                strCoverGuid = objMovieReader.GetString(8)
                            Catch exImage As Exception
                                picCover.Image = Nothing
                                strCoverGuid = ""
                            End Try
                        Else
                            picCover.Image = Nothing
                            strCoverGuid = ""
                        End If
                    Else
                        picCover.Image = Nothing
                        strCoverGuid = ""
                    End If
                Else
                    picCover.Image = Nothing
                    strCoverGuid = ""
                End If
                If Not objMovieReader.IsDBNull(11) Then
                    txtTagLine.Text = objMovieReader.GetString(11)
                Else
                    txtTagLine.Text = ""
                End If
                ' The watched flag is read without a null check.
                chkWatched.Checked = objMovieReader.GetBoolean(12)
                If Not objMovieReader.IsDBNull(13) Then
                    txtLocalTrailer.Text = objMovieReader.GetString(13)
                Else
                    txtLocalTrailer.Text = ""
                End If
                
                ' A null certification name falls back to "Unrated", which is the first entry
                ' PopulateCmbMPAARating adds.
                If Not objMovieReader.IsDBNull(14) Then
                    cmbMPAARating.ResetText()
                    SetMPAARating(objMovieReader.GetString(14))
                Else
                    cmbMPAARating.ResetText()
                    SetMPAARating("Unrated")
                End If
                If Not objMovieReader.IsDBNull(15) Then
                    txtMPAARatingCause.Text = objMovieReader.GetString(15)
                Else
                    txtMPAARatingCause.Text = ""
                End If
                If Not objMovieReader.IsDBNull(16) Then
                    strDataProviderName = objMovieReader.GetString(16)
                Else
                    strDataProviderName = ""
                End If
                If Not objMovieReader.IsDBNull(17) Then
                    strDataProviderId = objMovieReader.GetString(17)
                Else
                    strDataProviderId = ""
                End If

                sbpStatus.Text = LocalizationString(10253, "") & " '" & txtLocalTitle.Text & "'."
                ' Each reader is closed before the next command runs on the same connection.
                objMovieReader.Close()

                ' The disc, genre, series and category lists are rebuilt from scratch for every
                ' selection, so nothing from the previously chosen title remains in them.
                aryItemDiscs = New ArrayList

                'Get discs
                objCommand = objConnection.CreateCommand()
                objCommand.CommandText = "SELECT intId, nvcLabel, intLocation, nvcLocation, nvcSlot FROM tblDiscs WHERE intTitle = " & intMovieId & ";"
                objMovieReader = objCommand.ExecuteReader
                Dim intDiscId, intMediaType As Integer
                Dim strDiscLabel, strLocation, strSlot As String
                While objMovieReader.Read
                    strDiscLabel = ""
                    If Not objMovieReader.IsDBNull(1) Then
                        strDiscLabel = CType(objMovieReader.GetValue(1), String)
                    End If
                    ' The tblDiscs column intLocation is passed as the media-type argument of
                    ' DiscListItem, while nvcLocation and nvcSlot are passed as text; null labels,
                    ' locations and slots become empty strings.
                    intMediaType = CType(objMovieReader.GetValue(2), Integer)
                    strLocation = ""
                    If Not objMovieReader.IsDBNull(3) Then
                        strLocation = CType(objMovieReader.GetValue(3), String)
                    End If
                    strSlot = ""
                    If Not objMovieReader.IsDBNull(4) Then
                        strSlot = CType(objMovieReader.GetValue(4), String)
                    End If
                    aryItemDiscs.Add(New DiscListItem(strDiscLabel, intMediaType, strLocation, strSlot))
                End While
                objMovieReader.Close()

                aryItemGenres = New ArrayList

                'Get genres
                objCommand = objConnection.CreateCommand()
                objCommand.CommandText = "SELECT tblGenres.intId, tblGenres.nvcName FROM tblGenres, tblTitleGenre WHERE tblTitleGenre.intGenre = tblGenres.intId AND tblTitleGenre.intTitle = " & intMovieId & ";"
                objMovieReader = objCommand.ExecuteReader
                Dim intGenreId As Integer
                Dim strGenre As String
                While objMovieReader.Read
                    intGenreId = CType(objMovieReader.GetValue(0), Integer)
                    strGenre = ""
                    strGenre = CType(objMovieReader.GetValue(1), String)

                    ' The stored genre name is replaced by its localized form from the
                    ' "/genres/genre" list, and the database id stays with the item.
                    strGenre = LocalizationListString(strGenre, "", "/genres/genre")

                    aryItemGenres.Add(New ListItem(strGenre, intGenreId))
                End While
                objMovieReader.Close()

                aryItemSeries = New ArrayList

                'Get series
                objCommand = objConnection.CreateCommand()
                ' tblTitleSeries links this title to other titles. Each row gives the linked
                ' title's id and local title plus its bitExcludeHolder flag.
                objCommand.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitleSeries.bitExcludeHolder FROM tblTitles, tblTitleSeries WHERE tblTitles.intId = tblTitleSeries.intTitleSerie AND tblTitleSeries.intTitle = " & intMovieId
                objMovieReader = objCommand.ExecuteReader
                Dim intSerieId As Integer
                Dim strSerie As String
                Dim bolExclude As Boolean

                While objMovieReader.Read
                    intSerieId = CType(objMovieReader.GetValue(0), Integer)
                    strSerie = CType(objMovieReader.GetValue(1), String)
                    bolExclude = CType(objMovieReader.GetBoolean(2), Boolean)

                    aryItemSeries.Add(New SeriesListItem(strSerie, intSerieId, bolExclude))
                End While
                objMovieReader.Close()

                aryItemCategories = New ArrayList
                'Get categories
                objCommand = objConnection.CreateCommand()
                objCommand.CommandText = "SELECT tblCategories.intId, tblCategories.nvcName FROM tblCategories, tblTitleCategory WHERE tblTitleCategory.intCategory = tblCategories.intId AND tblTitleCategory.intTitle = " & intMovieId & ";"
                objMovieReader = objCommand.ExecuteReader
                Dim intCategoryId As Integer
                Dim strCategory As String
                While objMovieReader.Read
                    intCategoryId = CType(objMovieReader.GetValue(0), Integer)
                    strCategory = ""
                    strCategory = CType(objMovieReader.GetValue(1), String)
                    aryItemCategories.Add(New ListItem(strCategory, intCategoryId))
                End While
                objMovieReader.Close()

                'Get actors
                objCommand = objConnection.CreateCommand()
                ' Actors are ordered by the link row's intId and are added straight to lstActors,
                ' which was cleared earlier, rather than to a form-level list.
                objCommand.CommandText = "SELECT tblActors.nvcName, tblActors.nvcImage, tblActors.intImageWidth, tblActors.intImageHeight, tblActors.ntxBiography, tblTitleActor.nvcCharacter FROM tblActors, tblTitleActor WHERE tblTitleActor.intActor = tblActors.intId AND tblTitleActor.intTitle = " & intMovieId & " ORDER BY tblTitleActor.intId;"
                objMovieReader = objCommand.ExecuteReader

                Dim intHeight, intWidth As Integer
                Dim objPerson As PersonListItem
                Dim strBiography As String
                Dim strName, strImageLink, strCharacter As String
                While objMovieReader.Read
                    strName = ""
                    strName = CType(objMovieReader.GetValue(0), String)
                    strImageLink = ""
                    If Not objMovieReader.IsDBNull(1) Then
                        strImageLink = CType(objMovieReader.GetValue(1), String)
                    End If
                    intWidth = 0
                    If Not objMovieReader.IsDBNull(2) Then
                        intWidth = CType(objMovieReader.GetValue(2), Integer)
                    End If
                    intHeight = 0
                    If Not objMovieReader.IsDBNull(3) Then
                        intHeight = CType(objMovieReader.GetValue(3), Integer)
                    End If
                    strBiography = ""
                    If Not objMovieReader.IsDBNull(4) Then
                        strBiography = CType(objMovieReader.GetValue(4), String)
                    End If
                    strCharacter = ""
                    If Not objMovieReader.IsDBNull(5) Then
                        strCharacter = CType(objMovieReader.GetValue(5), String)
                    End If

                    ' Null image, size, biography and character columns are passed on as empty
                    ' strings or 0.
                    objPerson = New PersonListItem(strName, strBiography, strCharacter, strImageLink, intWidth, intHeight, "", "", True)

                    lstActors.Items.Add(objPerson)
                End While
                objMovieReader.Close()

                ' The location label is computed only after all the lists for this title have been
                ' rebuilt.
                lblLocation.Text = LocationString()
            End If

            objConnection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills captions from LocalizationString by numeric id, always with "" as the second argument.
    ''' The date-format hint comes from the current culture instead, and the window title is a fixed
    ''' English string.
    ''' </summary>
    Private Sub SetLocalizationStrings()
        lblSearch.Text = LocalizationString(10000, "")
        btnSearch.Text = LocalizationString(10002, "")

        lblEdit.Text = LocalizationString(10003, "")
        cmbMovies.Text = LocalizationString(10004, "")
        btnCancelEdit.Text = LocalizationString(10005, "")
        lblLocalTitle.Text = LocalizationString(10006, "")
        lblOriginalTitle.Text = LocalizationString(10007, "")
        lblProductionYear.Text = LocalizationString(10008, "")
        lblDVDRelease.Text = LocalizationString(10009, "")
        lblDateFormat.Text = "(" & CultureInfo.CurrentCulture().DateTimeFormat().ShortDatePattern & ")"
        lblGenre.Text = LocalizationString(10010, "")
        lblRating.Text = LocalizationString(10011, "")
        lblTrailerUrl.Text = LocalizationString(10013, "")
        lblRuntime.Text = LocalizationString(10014, "")
        lblDirector.Text = LocalizationString(10015, "")
        lblTagLine.Text = LocalizationString(10016, "")
        lblMPAARating.Text = LocalizationString(10017, "")
        lblMPAARatingCause.Text = LocalizationString(10560, "")
        lblDescription.Text = LocalizationString(10019, "")

        btnAddTitle.Text = LocalizationString(10022, "")
        btnDeleteTitle.Text = LocalizationString(10023, "")

        chkWatched.Text = LocalizationString(10024, "")
        btnSelectCover.Text = LocalizationString(10026, "")
        lblActors.Text = LocalizationString(10027, "")

        mitFile.Text = LocalizationString(10241, "")
        mitSupport.Text = LocalizationString(10242, "")
        mitImport.Text = LocalizationString(10243, "")
        mitDatabase.Text = LocalizationString(10416, "")
        mitDatabaseOpen.Text = LocalizationString(10417, "")
        mitExit.Text = LocalizationString(10244, "")
        mitDVDProfiler.Text = LocalizationString(10245, "")
        mitForum.Text = LocalizationString(10247, "")
        mitUpdates.Text = LocalizationString(10248, "")
        mitAbout.Text = LocalizationString(10249, "")

        mitOnlineTitles.Text = LocalizationString(10287, "")
        mitOfflineTitles.Text = LocalizationString(10288, "")

        btnImportCover.Text = LocalizationString(10025, "")
        OpenCoverFile.Title = LocalizationString(10459, "")

        lblCategories.Text = LocalizationString(10553, "")
        lblSeries.Text = LocalizationString(10554, "")
        lblDataProvider.Text = LocalizationString(10593, "")
        lblCollectionNumber.Text = LocalizationString(10594, "")
        lblSearchResults.Text = LocalizationString(10595, "")
        mitConfigure.Text = LocalizationString(10596, "")
        mitDVDChangers.Text = LocalizationString(10597, "")
        mitTextFile.Text = LocalizationString(10598, "")
        mitTextDataProviderId.Text = LocalizationString(10599, "")
        mitImageMounter.Text = LocalizationString(10646, "")
        btnEditActors.Text = LocalizationString(10688, "")


        ' This caption is set directly, not looked up, so it is the same for every language.
        Me.Text = "Manage Collection"
    End Sub

    ''' <summary>
    ''' Adds a fixed list of six ratings with no clearing first, so each call appends another copy.
    ''' "Unrated" comes first and matches the fallback used when a title has no certification name.
    ''' </summary>
    Private Sub PopulateCmbMPAARating()
        cmbMPAARating.Items.Add("Unrated")
        cmbMPAARating.Items.Add("G")
        cmbMPAARating.Items.Add("PG")
        cmbMPAARating.Items.Add("PG-13")
        cmbMPAARating.Items.Add("R")
        cmbMPAARating.Items.Add("NC-17")
    End Sub

    ''' <summary>
    ''' Rebuilds the title combo and the three status counts from the database.
    ''' </summary>
    Private Sub PopulateCmbMovies()
        ' The selection is set to -1 before clearing. If the change handler fires, it sees -1,
        ' only resets intTitleEditing, and loads nothing.
        cmbMovies.SelectedIndex = -1
        cmbMovies.Items.Clear()

        Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        objConnection.Open()

        'First fill the cmbMovies
        Dim objCommand As OleDbCommand = objConnection.CreateCommand()
        ' Titles are sorted by local title. Each ListItem shows the title and carries intId, which
        ' the selection handler reads back. nvcLocalTitle is read without a null check.
        objCommand.CommandText = "SELECT intId, nvcLocalTitle FROM tblTitles ORDER BY nvcLocalTitle;"

        Dim objReader As OleDbDataReader = objCommand.ExecuteReader
        While objReader.Read
            Dim intValue As Integer = objReader.GetInt32(0)
            Dim strDisplay As String = objReader.GetString(1)

            Dim objListItem As New ListItem(strDisplay, intValue)
            cmbMovies.Items.Add(objListItem)
        End While
        objReader.Close()

        objCommand = objConnection.CreateCommand()
        objCommand.CommandText = "SELECT Count(intId) FROM tblTitles"
        ' ExecuteScalar returns the count as an object, and it is appended after the localized
        ' label with a single space.
        sbpTotalMovies.Text = LocalizationString(10250, "") & " " & objCommand.ExecuteScalar()

        objCommand = objConnection.CreateCommand()
        objCommand.CommandText = "SELECT Count(intId) FROM tblActors"
        sbpTotalActors.Text = LocalizationString(10251, "") & " " & objCommand.ExecuteScalar()

        objCommand = objConnection.CreateCommand()
        objCommand.CommandText = "SELECT Count(intId) FROM tblDirectors"
        sbpTotalDirectors.Text = LocalizationString(10252, "") & " " & objCommand.ExecuteScalar()


        objConnection.Close()
    End Sub

    ''' <summary>
    ''' Reads DatabasePath under HKEY_LOCAL_MACHINE\Software\BelneBex. Returns Nothing when the key
    ''' or the value is missing.
    ''' </summary>
    Public Function GetDatabasePath()
        ' Despite its name, currentUserKey refers to the local machine hive, not the current user
        ' hive.
        Dim currentUserKey As RegistryKey = Registry.LocalMachine
        Dim subKey As RegistryKey

        Dim sysKey As RegistryKey = currentUserKey.OpenSubKey("Software")
        subKey = sysKey.OpenSubKey("BelneBex")

        If Not subKey Is Nothing Then
            Return subKey.GetValue("DatabasePath")
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes DatabasePath under HKEY_LOCAL_MACHINE\Software\BelneBex. The key is opened writable
    ''' but never created, so when the BelneBex key is absent nothing is stored and the next
    ''' GetDatabasePath call still returns Nothing.
    ''' </summary>
    Public Sub SetDatabasePath(ByVal strPath As String)
        Dim currentUserKey As RegistryKey = Registry.LocalMachine
        Dim subKey As RegistryKey

        Dim sysKey As RegistryKey = currentUserKey.OpenSubKey("Software")
        subKey = sysKey.OpenSubKey("BelneBex", True)

        If Not subKey Is Nothing Then
            subKey.SetValue("DatabasePath", strPath)
        End If
    End Sub

#End Region

End Class
