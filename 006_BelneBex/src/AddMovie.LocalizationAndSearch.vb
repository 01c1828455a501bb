' Adds the movie dialog's string lookup and the online title search and load. Display text is
' looked up by number or by name: first in the language file the user chose, then in an English
' file, and last in a built-in fallback. A search asks the chosen data provider for matches and
' fills lstResults. LoadData then downloads one title on a worker thread, polls it until it
' finishes, and copies the returned XML into the form's fields, genre list and actor list.
' btnAddTitle checks the trailer path and the title, and then adds or updates the title;
' btnSelectCover loads a cover image by hand.
Imports System.Windows.Forms
Imports System.IO
Imports BelneBex.Forms

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Localization
    ''' </summary>
    Public Function LocalizationString(ByVal intStringId As Integer, Optional ByVal strForce As String = "")
        ' Loads both XML files on first use, then tries the user's language file and falls back to
        ' the English file. For example, if id 10041 is in neither file, or neither file loaded,
        ' the result is "Localization failed: 10041". strForce only matters on a call that finds
        ' xmlLocalization still Nothing, so once a language is loaded, a later strForce is
        ' ignored.
        Dim xmlNode As System.Xml.XmlNode

        ' A failed load leaves xmlLocalization as Nothing, so each later call reads both files
        ' from disk again.
        If xmlLocalization Is Nothing Then
            InitializeLocalization(strForce)
        End If

        If Not xmlLocalization Is Nothing Then
            ' InnerXml, not InnerText, is returned, so any markup inside a str element comes back
            ' as raw tags.
            xmlNode = xmlLocalization.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")
            If Not xmlNode Is Nothing Then
                Return xmlNode.InnerXml
            Else
                Return LocalizationDefaultString(intStringId)
            End If
        Else
            Return LocalizationDefaultString(intStringId)
        End If
    End Function

    ''' <summary>
    ''' Get localization string based on the value being in a list factor
    ''' </summary>
    Public Function LocalizationListString(ByVal strName As String, Optional ByVal strForce As String = "", Optional ByVal xmlPath As String = "")
        ' Looks up an element by its name attribute under a caller-given path. For example,
        ' xmlPath "/genres/genre" and strName "Drama" build "/localization/genres/genre[@name =
        ' 'Drama']". If xmlPath is left empty, the attribute is tested on the localization root
        ' itself.
        Dim xmlNode As System.Xml.XmlNode

        If xmlLocalization Is Nothing Then
            InitializeLocalization(strForce)
        End If

        If Not xmlLocalization Is Nothing Then
            xmlNode = xmlLocalization.SelectSingleNode("/localization" & xmlPath & "[@name = '" & strName & "']")
            If Not xmlNode Is Nothing Then
                Return xmlNode.InnerXml
            Else
                ' The English file is tried next, and the name itself is the last fallback, so the
                ' list always shows some text.
                Return LocalizationDefaultListString(strName, xmlPath)
            End If
        Else
            Return LocalizationDefaultListString(strName, xmlPath)
        End If
    End Function

    ''' <summary>
    ''' The English-only stage of LocalizationString. It is also used directly when the user's file
    ''' lacks the id. It never returns Nothing; a miss returns the "Localization failed" text with
    ''' the id added.
    ''' </summary>
    Public Function LocalizationDefaultString(ByVal intStringId As Integer)
        Dim xmlNode As System.Xml.XmlNode

        If Not xmlLocalizationDefault Is Nothing Then
            xmlNode = xmlLocalizationDefault.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")
            If Not xmlNode Is Nothing Then
                Return xmlNode.InnerXml
            Else
                Return "Localization failed: " & intStringId
            End If
        Else
            Return "Localization failed: " & intStringId
        End If
    End Function

    ''' <summary>
    ''' The English-only stage of LocalizationListString. When the name is not found, it returns the
    ''' name unchanged, so an untranslated value shows as it came in.
    ''' </summary>
    Public Function LocalizationDefaultListString(ByVal strName As String, ByVal xmlPath As String)
        Dim xmlNode As System.Xml.XmlNode

        If Not xmlLocalizationDefault Is Nothing Then
            xmlNode = xmlLocalizationDefault.SelectSingleNode("/localization" & xmlPath & "[@name = '" & strName & "']")
            If Not xmlNode Is Nothing Then
                Return xmlNode.InnerXml
            Else
                Return strName
            End If
        Else
            Return strName
        End If
    End Function


    ''' <summary>
    ''' Fills both XML documents. The language comes from strForce if one is given; otherwise it
    ''' comes from the "Language" user setting, which defaults to "en". Each load is wrapped on its
    ''' own, so one missing file does not stop the other.
    ''' </summary>
    Private Sub InitializeLocalization(Optional ByVal strForce As String = "")
        Dim strLanguage As String

        If strForce <> "" Then
            strLanguage = strForce
        Else
            strLanguage = GetUserConfiguration("Language", , "en")
        End If
        Try
            xmlLocalization = New System.Xml.XmlDocument
            ' The file name is localization_ followed by the language code, e.g. "de" reads
            ' Localization\localization_de.xml under the install path.
            xmlLocalization.Load(GetInstallPath() & "Localization\localization_" & strLanguage & ".xml")
        Catch exptError As Exception
            xmlLocalization = Nothing
        End Try

        Try
            xmlLocalizationDefault = New System.Xml.XmlDocument
            ' The English file is loaded again even when strLanguage is "en", so both documents
            ' may hold the same content.
            xmlLocalizationDefault.Load(GetInstallPath() & "Localization\localization_en.xml")
        Catch exptError As Exception
            xmlLocalizationDefault = Nothing
        End Try
    End Sub


    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' Uses the defaults: a single match is selected at once, and at least two characters are
        ' required.
        PerformSearch()
    End Sub

    ''' <summary>
    ''' bolAutoLoad controls whether a lone result is selected automatically.
    ''' bolAcceptSingleCharacters turns off the length check completely, so with it set even an
    ''' empty search text is passed on to the provider.
    ''' </summary>
    Private Sub PerformSearch(Optional ByVal bolAutoLoad As Boolean = True, Optional ByVal bolAcceptSingleCharacters As Boolean = False)
        Dim objDataProvider As Object
        Dim xmlDocument As System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode
        Dim xmlNodes As System.Xml.XmlNodeList

        'make sure we have a search text to process, at least two letters long
        If Len(txtSearch.Text) > 1 Or bolAcceptSingleCharacters = True Then
            'check if the cmbProvider has something selected
            If Not cmbProvider.SelectedIndex = -1 Then
                ' strDataProviderName here is the form-level field, not a local, so the last
                ' provider used for a search stays stored on the form.
                strDataProviderName = cmbProvider.Items(cmbProvider.SelectedIndex)
                If Not strDataProviderName Is Nothing Then
                    ' Saves the chosen provider name as the user's "DataProvider" setting each
                    ' time a search starts.
                    SetUserConfiguration("DataProvider", strDataProviderName)
                    ' Providers are held in hshDataProviders, keyed by the text shown in
                    ' cmbProvider. The provider is late-bound, so SearchTitle and LastError are
                    ' resolved at run time.
                    objDataProvider = hshDataProviders.Item(cmbProvider.Items(cmbProvider.SelectedIndex))
                    'check if a class of the selected found was found
                    If Not objDataProvider Is Nothing Then
                        ' Earlier results are cleared before the provider is called, so a failed
                        ' search leaves the list empty rather than stale.
                        lstResults.Items.Clear()
                        xmlDocument = objDataProvider.SearchTitle(txtSearch.Text)
                        If Not xmlDocument Is Nothing Then
                            ' The provider's reply is expected to have a Titles root with one
                            ' Title element per match. Each element gives a display name and a
                            ' provider identifier as attributes.
                            xmlNodes = xmlDocument.SelectNodes("Titles/Title")
                            For Each xmlNode In xmlNodes
                                Dim idenDataProviderIdentifier As String
                                Dim strDataProviderTitle As String
                                Dim lstItemIdentifier As ListItem

                                strDataProviderTitle = GetNodeAttribute(xmlNode, "name")
                                idenDataProviderIdentifier = GetNodeAttribute(xmlNode, "identifier")

                                ' The ListItem pairs the shown title with the provider's
                                ' identifier; LoadData later reads that identifier back through
                                ' its Item property.
                                lstItemIdentifier = New ListItem(strDataProviderTitle, idenDataProviderIdentifier)
                                lstResults.Items.Add(lstItemIdentifier)
                            Next

                            ' The status template has two placeholders: %1 becomes the number of
                            ' results and %2 the search text. For example, 3 results for "alien"
                            ' fill them with "3" and "alien".
                            sbpStatus.Text = Replace(Replace(LocalizationString(10041), "%1", lstResults.Items.Count), "%2", txtSearch.Text)

                            If bolAutoLoad = True Then
                                ' Only an exact single match is selected. With zero or several
                                ' results, the user has to choose.
                                If lstResults.Items.Count = 1 Then
                                    lstResults.SelectedIndex = 0
                                End If
                            End If
                        Else
                            ' A Nothing document counts as provider failure, and the provider's
                            ' own LastError text is shown as is.
                            MsgBox(objDataProvider.LastError)
                        End If
                    End If
                End If
            End If
        Else
            MsgBox(LocalizationString(10043))
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection first, so a rating not in the list leaves nothing selected. If the list
    ''' holds the same text twice, the later index wins because the loop does not stop at a match.
    ''' </summary>
    Private Sub SetMPAARating(ByVal strRating As String)
        Dim intCounter As Integer

        cmbMPAARating.SelectedIndex = -1

        For intCounter = 0 To cmbMPAARating.Items.Count - 1
            If cmbMPAARating.Items.Item(intCounter) = strRating Then
                cmbMPAARating.SelectedIndex = intCounter
            End If
        Next
    End Sub

    ''' <summary>
    ''' Downloads a titles data.
    ''' </summary>
    ''' <param name="strDataProviderName">Name of the data provider.</param>
    ''' <param name="strDataProviderId">The data provider id.</param>
    ''' <remarks>When strDataProviderName and/or strDataProviderId are given they are used to fetch
    ''' the data. Otherwise the values selected in the form are used. The values need to be different
    ''' than ""; otherwise they are not recognized.</remarks>
    Private Function LoadData(Optional ByVal strDataProviderName As String = "", Optional ByVal strDataProviderId As String = "") As Object

        ' Returns True unless the provider is missing or gives back no document. A document
        ' without a Title element still counts as success, even though no fields are filled.
        Dim bolLoadError As Boolean = False
        Dim dprDataProvider As System.Object
        Dim lstDataProviderIdentifier As ListItem

        Dim xmlDocument As System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode

        Dim intTitleProductionYear As Integer
        Dim intTitleRuntime As Integer
        Dim intTitleRating As Integer
        Dim strTitleLocalTrailer As String = ""
        Dim xmlDirectorNode As System.Xml.XmlNode
        Dim strTitleMPAARating As String
        Dim strTitleMPAARatingDescription As String
        Dim strTitleDescription As String
        Dim strTitleTagline As String
        Dim strTitleReleaseDate As String
        Dim strTitleOriginalTitle As String
        Dim strTitleLocalTitle As String

        Dim xmlNodes As System.Xml.XmlNodeList
        Dim xmlTempNode As System.Xml.XmlNode

        Dim cmdDatabase As System.Data.OleDb.OleDbCommand
        Dim cnnDatabase As System.Data.OleDb.OleDbConnection
        Dim drdDatabase As System.Data.OleDb.OleDbDataReader

        ' The old cover is disposed and the actor list cleared before anything is downloaded, so
        ' these two are reset even when the load fails.
        If Not picCover.Image Is Nothing Then
            picCover.Image.Dispose()
            picCover.Image = Nothing
        End If
        lstActors.Items.Clear()

        ' A non-empty provider name passed in is kept as it is; only an empty one is replaced by
        ' the current cmbProvider selection.
        If Not strDataProviderName = "" Then
            'if cmbProvider is empty use this value
        ElseIf Not cmbProvider.SelectedIndex = -1 Then
            strDataProviderName = cmbProvider.Items(cmbProvider.SelectedIndex)
        End If

        ' With no identifier passed in, the identifier comes from the item selected in lstResults,
        ' so an item must be selected there in that case.
        If strDataProviderId = "" Then
            'if this variable is empty use this value
            lstDataProviderIdentifier = lstResults.SelectedItem
            strDataProviderId = lstDataProviderIdentifier.Item
        End If

        dprDataProvider = hshDataProviders.Item(strDataProviderName)

        If Not dprDataProvider Is Nothing Then
            Dim dhtDownloadHelper As LoadDataThreadArguments
            Dim thrDownloadThread As Threading.Thread

            dhtDownloadHelper = New LoadDataThreadArguments
            dhtDownloadHelper.objDataProvider = dprDataProvider
            dhtDownloadHelper.strIdentifier = strDataProviderId
            ' ProcessCompleted is cleared before the thread starts. Without this, a flag left True
            ' by an earlier download would end the polling loop at once.
            dprDataProvider.ProcessCompleted = False
            ' The provider is given the install path's Temp folder, with a trailing separator, as
            ' its working storage.
            dprDataProvider.TemporaryStorage = GetInstallPath() & "Temp" & Path.DirectorySeparatorChar

            StatusBar.progressBar.Minimum = 0
            StatusBar.progressBar.Maximum = 100

            ' The download runs on a separate thread through LoadDataThreadArguments, which
            ' carries the provider and identifier there and holds the resulting document
            ' afterwards.
            thrDownloadThread = New Threading.Thread(AddressOf dhtDownloadHelper.Start)
            thrDownloadThread.Start()

            ' The UI thread polls every 100 ms, copying the provider's status text and percentage
            ' into the status bar. DoEvents keeps the form repainting and responding while it
            ' waits. The loop ends only when the provider sets ProcessCompleted.
            Do Until dprDataProvider.ProcessCompleted
                sbpStatus.Text = dprDataProvider.CurrentProcessDescription
                StatusBar.progressBar.Value = dprDataProvider.ProcessCompletePercentage
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop

            sbpStatus.Text = dprDataProvider.CurrentProcessDescription
            ' After the loop the progress bar is set back to 0, but the provider's final status
            ' text is left showing.
            StatusBar.progressBar.Value = 0
            System.Windows.Forms.Application.DoEvents()

            xmlDocument = New System.Xml.XmlDocument
            xmlDocument = dhtDownloadHelper.xmlDocument

            If Not xmlDocument Is Nothing Then
                xmlNode = xmlDocument.SelectSingleNode("Title")
                If Not xmlNode Is Nothing Then
                    ' These elements are read without a null check, so a Title reply must contain
                    ' Title, OriginalTitle, TagLine and Description children.
                    strTitleLocalTitle = xmlNode.SelectSingleNode("Title").InnerText
                    strTitleOriginalTitle = xmlNode.SelectSingleNode("OriginalTitle").InnerText
                    strTitleTagline = xmlNode.SelectSingleNode("TagLine").InnerText
                    strTitleDescription = xmlNode.SelectSingleNode("Description").InnerText
                    ' 1900 marks a year that is missing or could not be parsed; further down it is
                    ' turned into an empty year box instead of being shown.
                    intTitleProductionYear = "1900"
                    Try
                        intTitleProductionYear = CInt(xmlNode.SelectSingleNode("ProductionYear").InnerText)
                    Catch excError As Exception
                        'title production year is not present, don't set it so it keeps "1900"
                    End Try
                    intTitleRuntime = 0
                    Try
                        ' Runtime and rating fall back to 0 when the element is missing or not an
                        ' integer, and 0 is then shown in the text box.
                        intTitleRuntime = CInt(xmlNode.SelectSingleNode("RunningTime").InnerText)
                    Catch excError As Exception
                        'title runtime is not present
                    End Try
                    intTitleRating = 0
                    Try
                        intTitleRating = CInt(xmlNode.SelectSingleNode("Rating").InnerText)
                    Catch excError As Exception
                        'title rating is not present
                    End Try

                    Dim xmlTagNode As System.Xml.XmlNode
                    ' Without an MPAARating element, the rating defaults to "Unrated" with an
                    ' empty description. When the element is present, it must contain both Value
                    ' and Description.
                    strTitleMPAARating = "Unrated"
                    strTitleMPAARatingDescription = ""

                    xmlTagNode = xmlNode.SelectSingleNode("MPAARating")
                    If Not xmlTagNode Is Nothing Then
                        strTitleMPAARating = xmlTagNode.SelectSingleNode("Value").InnerText
                        strTitleMPAARatingDescription = xmlTagNode.SelectSingleNode("Description").InnerText
                    End If

                    ' Only a trailer whose Name matches the exact label is used as the local
                    ' trailer. If several match, the last one's StreamUrl wins, and if none match,
                    ' the trailer stays "".
                    xmlNodes = xmlNode.SelectNodes("Trailers/Trailer")
                    For Each xmlTempNode In xmlNodes
                        If xmlTempNode.SelectSingleNode("Name").InnerText = "Videodetective.com 56 kbps" Then
                            strTitleLocalTrailer = xmlTempNode.SelectSingleNode("StreamUrl").InnerText
                        End If
                    Next

                    ' Only the first Person whose Role is Director is read; its Name and
                    ' Identifier attributes go into the form-level director fields.
                    xmlDirectorNode = xmlNode.SelectSingleNode("Persons/Person[@Role = 'Director']")
                    If Not xmlDirectorNode Is Nothing Then
                        strDirectorName = GetNodeAttribute(xmlDirectorNode, "Name", "")
                        strDirectorIdentifier = GetNodeAttribute(xmlDirectorNode, "Identifier", "")
                    End If

                    strTitleReleaseDate = xmlNode.SelectSingleNode("ReleaseDate").InnerText
                    If Not strTitleReleaseDate = "" Then
                        Dim dtmReleaseDate As DateTime
                        ' CDate parses using the current culture, and the date is then written
                        ' back in that culture's short pattern. For example, under en-US,
                        ' "2004-03-05" becomes "3/5/2004". An empty element leaves the release
                        ' date empty.
                        dtmReleaseDate = CDate(strTitleReleaseDate)
                        strTitleReleaseDate = dtmReleaseDate.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern).ToString
                    Else
                        strTitleReleaseDate = ""
                    End If

                    Dim strCoverPath As String
                    Dim intCoverWidth As Integer
                    Dim intCoverHeight As Integer
                    Dim xmlImageNode As System.Xml.XmlNode
                    strCoverPath = ""
                    intCoverWidth = 0
                    intCoverHeight = 0
                    'cover
                    xmlImageNode = xmlNode.SelectSingleNode("Images/Image[@Type = 'FrontCover']")
                    If Not xmlImageNode Is Nothing Then
                        Dim imgCover As System.Drawing.Image
                        imgCover = Nothing

                        Try
                            ' Location is treated as a local file path. A missing or unreadable
                            ' file just leaves the cover unchanged, and bolCoverChanged stays as
                            ' it was.
                            imgCover = System.Drawing.Image.FromFile(xmlImageNode.SelectSingleNode("Location").InnerText)
                        Catch excError As Exception
                            'cover does not exist
                        End Try

                        If Not imgCover Is Nothing Then
                            Dim msBinaryImage As System.IO.MemoryStream
                            msBinaryImage = New System.IO.MemoryStream
                            ' The image is re-encoded to JPEG in memory and the file-backed image
                            ' disposed. This releases the file, since Image.FromFile keeps its
                            ' source file locked while the image is alive.
                            imgCover.Save(msBinaryImage, System.Drawing.Imaging.ImageFormat.Jpeg)
                            msBinaryImage.Position = 0
                            imgCover.Dispose()

                            If Not picCover.Image Is Nothing Then
                                picCover.Image.Dispose()
                                picCover.Image = Nothing
                            End If

                            ' FromStream needs its stream for as long as the image lives, which is
                            ' why msBinaryImage is left open here.
                            picCover.Image = System.Drawing.Image.FromStream(msBinaryImage)
                            ' Marks the cover as changed so later saving code knows picCover holds
                            ' new data.
                            bolCoverChanged = True
                        End If
                    End If

                    'Genres
                    cnnDatabase = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
                    cnnDatabase.Open()

                    Dim strTempGenre As String
                    Dim strTempLocalizedGenre As String
                    ' The genre list is replaced for every load, so genres from a previously
                    ' loaded title do not carry over.
                    aryItemGenres = New ArrayList

                    xmlNodes = xmlNode.SelectNodes("Genres/Genre")
                    For Each xmlTempNode In xmlNodes
                        strTempGenre = xmlTempNode.InnerText
                        'for each genre intId has to be found
                        cmdDatabase = cnnDatabase.CreateCommand
                        ' Each provider genre name is matched against tblGenres by a parameterised
                        ' query. A name with no row is dropped, while a matching one is stored
                        ' with its localized display text and its database intId.
                        cmdDatabase.CommandText = "SELECT intId FROM tblGenres WHERE nvcName = ?"
                        cmdDatabase.Parameters.AddWithValue("@nvcName", strTempGenre)
                        drdDatabase = cmdDatabase.ExecuteReader
                        ' The localized text is looked up before the row is read, so this happens
                        ' even for genres that are not kept.
                        strTempLocalizedGenre = LocalizationListString(strTempGenre, , "/genres/genre")
                        If drdDatabase.Read Then
                            aryItemGenres.Add(New ListItem(strTempLocalizedGenre, drdDatabase.GetValue(0)))
                        End If
                        ' Each reader is closed before the next command runs, because the single
                        ' open connection is reused for the whole loop.
                        drdDatabase.Close()
                    Next
                    cnnDatabase.Close()

                    'actors
                    xmlNodes = xmlNode.SelectNodes("Persons/Person[@Role = 'Actor']")
                    For Each xmlTempNode In xmlNodes
                        Dim strTempCharacter As String
                        Dim strTempName As String
                        Dim strTempIdentifier As String
                        Dim pilTempActor As PersonListItem

                        ' Each actor keeps its name, optional Character text, provider name and
                        ' provider identifier. Name and Identifier are attributes that default to
                        ' "", while Character is a child element.
                        strTempName = GetNodeAttribute(xmlTempNode, "Name", "")
                        strTempCharacter = ""
                        If Not xmlTempNode.SelectSingleNode("Character") Is Nothing Then
                            strTempCharacter = xmlTempNode.SelectSingleNode("Character").InnerText
                        End If
                        strTempIdentifier = GetNodeAttribute(xmlTempNode, "Identifier", "")

                        pilTempActor = New PersonListItem(strTempName,
                                                          Nothing,
                                                          strTempCharacter,
                                                          Nothing,
                                                          0,
                                                          0,
                                                          strDataProviderName,
                                                          strTempIdentifier,
                                                          False)

                        ' Actors are added in the order the provider lists them.
                        lstActors.Items.Add(pilTempActor)
                    Next

                    ' Single-line fields go through StripeString, which decodes HTML entities and
                    ' removes line breaks; description and tagline keep <br> breaks through
                    ' StripeMultilineString.
                    txtLocalTitle.Text = StripeString(strTitleLocalTitle)
                    txtOriginalTitle.Text = StripeString(strTitleOriginalTitle)
                    ' The 1900 marker set above is shown as an empty year box rather than as the
                    ' year itself.
                    If intTitleProductionYear = 1900 Then
                        txtProductionYear.Text = ""
                    Else
                        txtProductionYear.Text = intTitleProductionYear
                    End If
                    txtDVDRelease.Text = StripeString(strTitleReleaseDate)
                    txtRating.Text = intTitleRating
                    txtLocalTrailer.Text = StripeString(strTitleLocalTrailer)
                    txtRuntime.Text = intTitleRuntime
                    txtDescription.Text = StripeMultilineString(strTitleDescription)
                    txtTagLine.Text = StripeMultilineString(strTitleTagline)
                    txtDirector.Text = StripeString(strDirectorName)
                    ' The combo text is cleared first, so a rating that matches no item leaves the
                    ' box empty instead of showing old text.
                    cmbMPAARating.ResetText()
                    SetMPAARating(CType(strTitleMPAARating, String))
                    txtMPAARatingCause.Text = StripeString(strTitleMPAARatingDescription)
                End If
            Else
                bolLoadError = True
            End If

            ' ReleaseTitle is called with the identifier once the download has finished, whether
            ' or not the document was usable.
            dprDataProvider.ReleaseTitle(strDataProviderId)
        Else
            bolLoadError = True
        End If

        Return Not bolLoadError
    End Function

    ''' <summary>
    ''' Used for single-line text boxes; HTML tags other than entities are kept as they are.
    ''' </summary>
    Public Function StripeString(ByVal strInputString As String) As String
        Dim strTemp As String

        ' HtmlDecode runs first, then every CR and LF is removed without adding a space, e.g. "Tom
        ' &amp;\r\nJerry" becomes "Tom &Jerry".
        strTemp = Trim(Replace(Replace(Replace(System.Web.HttpUtility.HtmlDecode(strInputString), vbCrLf, ""), Chr(10), ""), Chr(13), ""))
        Return strTemp
    End Function

    ''' <summary>
    ''' Used for the description and tagline boxes, where a &lt;br&gt; tag becomes a real line
    ''' break.
    ''' </summary>
    Public Function StripeMultilineString(ByVal strInputString As String) As String
        Dim strTemp As String

        ' Raw line breaks are removed first, so only <br> or <BR> tags end up as line breaks, e.g.
        ' "a\n<br>b" becomes "a" & vbCrLf & "b". Decoding first also turns "&lt;br&gt;" into a
        ' break; "<Br>" and "<br/>" are left as they are.
        strTemp = Trim(Replace(Replace(Replace(Replace(System.Web.HttpUtility.HtmlDecode(strInputString), Chr(13), ""), Chr(10), ""), "<br>", vbCrLf), "<BR>", vbCrLf))
        Return strTemp
    End Function

    Private Sub btnAddTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddTitle.Click
        ' Both flags start True, so an empty trailer path, or a trailer type other than 1 or 2,
        ' passes the checks without any test.
        Dim bolLocalTrailerExists As Boolean = True
        Dim bolLocalTrailerFound As Boolean = True

        'check if the local trailer can be opened, if not then it can't be added
        If Not txtLocalTrailer.Text = "" Then
            ' Type 1 means the trailer is a single file: it must exist and its extension must be
            ' seen as a "Video" type. Type 2 means a folder: it must exist and VideosFound must
            ' find videos in it.
            If intLocalTrailerType = 1 Then
                If File.Exists(txtLocalTrailer.Text) = False Then
                    bolLocalTrailerExists = False
                Else
                    Dim strTempExtension As String
                    ' Takes the file's extension in lower case, e.g. "C:\t\Clip.AVI"
                    ' gives ".avi".
                    strTempExtension = LCase(Path.GetExtension(txtLocalTrailer.Text))
                    If Not GetPerceivedType(strTempExtension) = "Video" Then
                        bolLocalTrailerFound = False
                    End If
                End If
            ElseIf intLocalTrailerType = 2 Then
                If Directory.Exists(txtLocalTrailer.Text) = False Then
                    bolLocalTrailerExists = False
                Else
                    Dim bolVideosFound As Boolean

                    bolVideosFound = VideosFound(txtLocalTrailer.Text)
                    If bolVideosFound = False Then
                        bolLocalTrailerFound = False
                    End If
                End If
            End If
        End If

        'check if running in Add state
        If intTitleEditing = -1 Then
            'add
            If Not txtLocalTitle.Text = "" Then
                If bolLocalTrailerExists <> False Then
                    If bolLocalTrailerFound <> False Then
                        ' A new title with no discs asks how to store it, unless the first series
                        ' in aryItemSeries has ExcludeHolder set; in that case it is added with no
                        ' disc at all.
                        If aryItemDiscs.Count = 0 Then
                            Dim bolExcludeHolderish As Boolean = False
                            If aryItemSeries.Count > 0 Then
                                Dim sliSeries As SeriesListItem
                                sliSeries = aryItemSeries.Item(0)
                                bolExcludeHolderish = sliSeries.ExcludeHolder
                            End If

                            If bolExcludeHolderish = False Then
#Region "No Discs"
                                WriteLog("Adding title, no discs found.")

                                Dim edmNoDisc As ExtendedMessageBoxDialog
                                edmNoDisc = New ExtendedMessageBoxDialog(LocalizationString(10658),
                                                                         LocalizationString(10659),
                                                                         LocalizationString(10660),
                                                                         LocalizationString(10661),
                                                                         LocalizationString(10697))


                                Select Case edmNoDisc.ShowDialog()
                                    Case System.Windows.Forms.DialogResult.OK
                                        Select Case edmNoDisc.ButtonPressed
                                            ' Button1 asks for a folder, starting at the
                                            ' "LastAddedPath" setting. It creates one disc of type
                                            ' 1 with that path and adds the title only if a folder
                                            ' was chosen.
                                            Case "Button1"
                                                'folder
                                                Dim dliDisc As DiscListItem
                                                Dim strPath As String

                                                SelectFolder.Description = LocalizationString(10666)
                                                SelectFolder.SelectedPath = GetUserConfiguration("LastAddedPath", , "")
                                                If SelectFolder.ShowDialog = DialogResult.OK Then
                                                    aryItemDiscs = New ArrayList
                                                    strPath = SelectFolder.SelectedPath

                                                    WriteLog("Adding online disc.")
                                                    dliDisc = New DiscListItem(LocalizationString(10582), 1, strPath, "")
                                                    aryItemDiscs.Add(dliDisc)
                                                    WriteLog("Adding title.")
                                                    AddTitle()
                                                End If
                                            Case "Button2"
                                                ' Button2 creates one disc of type 3 with no path
                                                ' and adds the title straight away.
                                                aryItemDiscs = New ArrayList
                                                Dim dliDisc As DiscListItem
                                                dliDisc = New DiscListItem(LocalizationString(10582), 3, "", "")
                                                aryItemDiscs.Add(dliDisc)
                                                AddTitle()
                                        End Select
                                    Case System.Windows.Forms.DialogResult.Cancel
                                        'do nothing
                                    Case Else
                                        'do nothing
                                End Select
#End Region
                            Else
                                AddTitle()
                            End If
                        Else
#Region "Disc(s) found"
                            ' When discs already exist, the title is added with them and no prompt
                            ' is shown.
                            AddTitle()
#End Region
                        End If
                    Else
                        MsgBox(LocalizationString(10657))
                    End If
                Else
                    MsgBox(LocalizationString(10656))
                End If
            Else
                MsgBox(LocalizationString(10067))
            End If
        Else
            'update
            If Not txtLocalTitle.Text = "" Then
                If bolLocalTrailerExists <> False Then
                    If bolLocalTrailerFound <> False Then
                        ' Updating has no disc check; only the title and trailer rules apply.
                        UpdateTitle()
                    Else
                        MsgBox(LocalizationString(10657))
                    End If
                Else
                    MsgBox(LocalizationString(10656))
                End If
            Else
                MsgBox(LocalizationString(10067))
            End If
        End If
    End Sub

    Private Sub btnSelectCover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectCover.Click
        Dim strImageFile As String

        ' The previous cover is disposed only after a new file is chosen. If the file is not a
        ' valid image, the old image is already gone, so the picture box stays empty.
        If OpenCoverFile.ShowDialog = DialogResult.OK Then
            strImageFile = OpenCoverFile.FileName
            Try
                If Not picCover.Image Is Nothing Then
                    picCover.Image.Dispose()
                    picCover.Image = Nothing
                End If

                ' FromFile keeps the chosen file locked for as long as this image is shown.
                picCover.Image = System.Drawing.Image.FromFile(strImageFile)

                bolCoverChanged = True
            Catch excError As Exception
                'bad image file, do nothing
            End Try

            ' When the search box is empty, it is filled with the name of the folder holding the
            ' cover. For example, "C:\Movies\Alien\cover.jpg" gives "C:\Movies\Alien" and then
            ' "Alien".
            If txtSearch.Text = "" Then
                Dim strTarget As String
                strTarget = OpenCoverFile.FileName
                If strTarget = Nothing Then
                    strTarget = ""
                End If

                If Not strTarget = "" Then
                    ' This cuts the path at its last separator to get the folder path. For a file
                    ' in the drive root, "C:\cover.jpg" gives "C:".
                    strTarget = Mid(OpenCoverFile.FileName, 1, InStrRev(OpenCoverFile.FileName, Path.DirectorySeparatorChar) - 1)
                End If
                If Not strTarget = "" Then
                    ' With no separator left, InStrRev returns 0, so Mid returns the whole string;
                    ' "C:" therefore stays "C:".
                    strTarget = Mid(strTarget, InStrRev(strTarget, Path.DirectorySeparatorChar) + 1, Len(strTarget) - InStrRev(strTarget, Path.DirectorySeparatorChar))
                End If
                txtSearch.Text = strTarget
            End If
        End If
    End Sub

End Class
