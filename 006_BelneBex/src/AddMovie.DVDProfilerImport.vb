' Imports the owned titles from an exported collection XML file and its image folder into the
' local Jet database, then removes titles that earlier imports created but this export no longer
' contains. One click handler makes three passes over the same DVD nodes. The first pass inserts
' or updates each owned title with its director, certification, cover, discs, genres and actors.
' The second links box set parents to their children, and the third deletes leftover titles, their
' cover files and orphaned actor links. A GUID made for each run is stamped on every title the
' first pass touches, and the later passes use it to tell this run's titles from leftovers.
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports System.Web

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nothing is read or written until both dialogs are confirmed and the chosen folder holds an
    ''' IMAGES subfolder. If either dialog is cancelled, control falls through to the movie list
    ''' refresh at the end, so the list is repopulated even when no import ran.
    ''' </summary>
    Private Sub mitDVDProfiler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitDVDProfiler.Click
        Dim XmlCurrentTitle As XmlNode
        Dim xdoBelneBex As XmlDocument
        Dim strMessage As String = ""
        Dim strUPC As String
        Dim lngRegion As Integer
        Dim strTitle As String
        Dim strOriginalTitle As String
        Dim strID As String
        Dim xndTitle As XmlNode
        Dim xndOriginalTitle As XmlNode
        Dim xndUPC As XmlNode
        Dim xnlCast As XmlNodeList
        Dim xnlCredits As XmlNodeList
        Dim xndID As XmlNode
        Dim xndReview As XmlNode
        Dim xndReviewFilm As XmlNode
        Dim xndNotes As XmlNode
        Dim xndCredit As XmlNode
        Dim xndCreditType As XmlNode
        Dim xndActors As XmlNodeList
        Dim xndActor As XmlNode
        Dim xndActorFirstName As XmlNode
        Dim xndActorMiddleName As XmlNode
        Dim xndActorLastName As XmlNode
        Dim xndRole As XmlNode
        Dim xndGenres As XmlNodeList
        Dim xndGenre As XmlNode
        Dim xndBoxSet As XmlNode
        Dim xndOverview As XmlNode
        Dim xndProductionYear As XmlNode
        Dim xndReleased As XmlNode
        Dim xndRating As XmlNode
        Dim xndCollectionNumber As XmlNode
        Dim xdnRunningTime As XmlNode
        Dim lngGenreId As Integer
        Dim strActor As String
        Dim strRole As String
        Dim lngCollectionNumber As Integer
        Dim intCertification As Integer
        Dim intActor As Integer
        Dim xdnDiscs As XmlNodeList
        Dim strDescription As String
        Dim strLocation As String
        Dim intItemType As Integer
        Dim strSlot As String
        Dim blnDualSided As Boolean
        Dim objListItem As DiscListItem
        Dim xndDiscLocation As XmlNode
        Dim xndDiscSlot As XmlNode
        Dim strSideAID As String
        Dim strSideBID As String
        Dim strSideATitle As String
        Dim strSideBTitle As String
        Dim strSideALabel As String
        Dim strSideBLabel As String
        Dim strRating As String
        Dim xndDiscSideAID As XmlNode
        Dim xndDiscSideALabel As XmlNode
        Dim xndDiscSideBID As XmlNode
        Dim xndDiscSideBLabel As XmlNode
        Dim intStartPos As Integer
        Dim intEndPos As Integer
        Dim strOnLineLocation As String
        ' Set once per title from whether the title row already existed, then handed to
        ' UpdateTitleDiscs together with the rebuilt disc list.
        Dim blnSplitDvd As Boolean
        Dim newTitle As Boolean
        Dim xmlDiscNode As XmlNode
        Dim xndDiscTitle As XmlNode
        Dim regKey As RegistryKey
        Dim discKey As RegistryKey
        Dim url As String
        Dim downloadXmlData As XmlDocument
        ' Folder that holds one placeholder XML file per disc ID. A file's presence there decides
        ' whether the disc metadata request is sent during this import.
        Dim discInfoCache As String
        Dim xmlDiscInfoCache As XmlDocument
        Dim tempFileName As String
        Dim lngDirectorId As Integer
        Dim lngTempTitleId As Integer

        Dim drTemp As OleDbDataReader
        Dim drNonUsedTitles As OleDbDataReader
        Dim dccNonUsedTitles As OleDbConnection
        Dim cmdNonUsedTitles As OleDbCommand
        Dim xdlSeries As XmlNodeList
        Dim xndSeries As XmlNode
        Dim intSerieTitleId As Integer
        Dim intChildTitleId As Integer
        ' In the box set pass this receives the text of a BoxSetChild node, which is the import ID
        ' of a child title.
        Dim strImportId As String
        ' In the box set pass this receives the ID of the DVD node that owns the BoxSet element,
        ' which is the parent title, despite its name.
        Dim strChildImportId As String
        Dim temp As String

        ' The file and folder dialogs start at the last values saved under this importer's user
        ' configuration section. Each new value is saved only after its dialog returns OK.
        SelectFile.Filter = "XML File|*.xml"
        SelectFile.Title = LocalizationString(10644, "")
        SelectFile.FileName = CType(GetUserConfiguration("SourceFile", "Importers\DVD Profiler", ""), String)
        If SelectFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            SetUserConfiguration("SourceFile", SelectFile.FileName, "Importers\DVD Profiler", True)
            SelectImportFolder.SelectedPath = CType(GetUserConfiguration("SourceDirectory", "Importers\DVD Profiler", ""), String)
            If SelectImportFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
                SetUserConfiguration("SourceDirectory", SelectImportFolder.SelectedPath, "Importers\DVD Profiler", True)
                ' Covers are looked up under IMAGES as "<ID>f.jpg", and people photos under
                ' HEADSHOTS by full name. Only IMAGES is required here; a missing HEADSHOTS folder
                ' just means no photos are attached.
                If Directory.Exists(SelectImportFolder.SelectedPath & "\IMAGES") Then
                    CancelEdit(True)
                    ' The database file name is appended directly to GetDatabasePath, and so are
                    ' the Photos and Covers folders later on. This one connection is opened before
                    ' the Try and closed in its Finally block, and every query in all three passes
                    ' shares it.
                    Dim ocdConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath & "belnebex.mdb;")
                    Dim ocmCommand As OleDbCommand = ocdConnection.CreateCommand
                    ocdConnection.Open()
                    Try
                    xdoBelneBex = New XmlDocument
                    ' With no resolver, loading the export does not fetch DTDs or other external
                    ' resources that the document refers to.
                    xdoBelneBex.XmlResolver = Nothing
                    xdoBelneBex.Load(SelectFile.FileName)
                    ' The same node list drives the title pass and the box set pass. Placeholder
                    ' Disc elements added to the in-memory document during the first pass are
                    ' still present when the second pass walks it.
                    xnlCast = xdoBelneBex.SelectNodes("Collection/DVD")

                    Dim uniqueImportId As String
                    ' A fresh GUID per run. Every title inserted or updated below gets it in
                    ' nvcImportGuid. The box set pass only links titles carrying it, and the
                    ' cleanup pass deletes imported titles that do not carry it.
                    uniqueImportId = Guid.NewGuid.ToString

                    'First pass, import all titles that is owned
                    For Each XmlCurrentTitle In xnlCast
                        ' Reads CollectionType first. The same variable is reused further down for
                        ' CollectionNumber.
                        xndCollectionNumber = XmlCurrentTitle.SelectSingleNode("CollectionType")
                        If Not xndCollectionNumber Is Nothing Then
                            ' The comparison is exact and case-sensitive, so any other collection
                            ' type is skipped. A title skipped here keeps its old import GUID, so
                            ' the cleanup pass deletes it if an earlier run had imported it.
                            If xndCollectionNumber.InnerText = "Owned" Then
                                ' Read common title information
                                strUPC = ""
                                ' An empty UPC is kept as an empty string and is later sent to the
                                ' metadata service unchanged.
                                xndUPC = XmlCurrentTitle.SelectSingleNode("UPC")
                                If Not xndUPC Is Nothing Then
                                    strUPC = xndUPC.InnerText
                                End If
                                ' Only the first Regions/Region element is used. -1 marks a region
                                ' that is missing or not numeric, and it is sent as "-1" in the
                                ' metadata request.
                                lngRegion = -1
                                If Not XmlCurrentTitle.SelectSingleNode("Regions/Region") Is Nothing Then
                                    If IsNumeric(XmlCurrentTitle.SelectSingleNode("Regions/Region").InnerText) Then
                                        lngRegion = CInt(XmlCurrentTitle.SelectSingleNode("Regions/Region").InnerText)
                                    End If
                                End If
                                strTitle = ""
                                strOriginalTitle = ""
                                xndTitle = XmlCurrentTitle.SelectSingleNode("Title")
                                If Not xndTitle Is Nothing Then
                                    strTitle = xndTitle.InnerText
                                End If
                                ' Without an OriginalTitle element, the local title doubles as the
                                ' original title. An element that is present but empty stays
                                ' empty.
                                xndOriginalTitle = XmlCurrentTitle.SelectSingleNode("OriginalTitle")
                                If Not xndOriginalTitle Is Nothing Then
                                    strOriginalTitle = xndOriginalTitle.InnerText
                                Else
                                    strOriginalTitle = strTitle
                                End If


                                ' Titles with no Title text are skipped entirely. Nothing about
                                ' them is written to the database.
                                If strTitle <> "" Then

                                    strID = ""
                                    xndID = XmlCurrentTitle.SelectSingleNode("ID")
                                    If Not xndID Is Nothing Then
                                        strID = xndID.InnerText
                                    End If
                                    ' The ID is the key that ties a database row to the export:
                                    ' nvcImportId stores it, and the cover file name is built from
                                    ' it. A DVD node with no ID is therefore skipped.
                                    If strID <> "" Then
                                        sbpStatus.Text = LocalizationString(10496, "") & " '" & strTitle & "'"
                                        ' Lets the status text repaint and the window process
                                        ' messages during the long import loop.
                                        Application.DoEvents()

                                        Dim strOverview As String
                                        strOverview = ""
                                        xndOverview = XmlCurrentTitle.SelectSingleNode("Overview")
                                        If Not xndOverview Is Nothing Then
                                            strOverview = xndOverview.InnerText
                                        End If


                                        Dim strDirector As String
                                        Dim xndFirstName As XmlNode
                                        Dim xndMiddleName As XmlNode
                                        Dim xndLastName As XmlNode
                                        strDirector = ""
                                        ' Only the first credit whose CreditType is "Direction" or
                                        ' "Director" is used; both Exit For branches stop the loop
                                        ' after that match. A title with no such credit keeps an
                                        ' empty director name, which is still looked up and
                                        ' inserted in tblDirectors below.
                                        xnlCredits = XmlCurrentTitle.SelectNodes("Credits/Credit")
                                        For Each xndCredit In xnlCredits
                                            xndCreditType = xndCredit.SelectSingleNode("CreditType")
                                            If xndCreditType.InnerText = "Direction" Or xndCreditType.InnerText = "Director" Then
                                                xndFirstName = xndCredit.SelectSingleNode("FirstName")
                                                xndMiddleName = xndCredit.SelectSingleNode("MiddleName")
                                                xndLastName = xndCredit.SelectSingleNode("LastName")
                                                ' Parts are joined with single spaces in the order
                                                ' first, middle, last. For example, FirstName "John"
                                                ' with LastName "Ford" and no MiddleName node gives
                                                ' "John Ford". A MiddleName element that is present
                                                ' but empty gives "John  Ford" with two spaces,
                                                ' which is a different name in the exact-match
                                                ' lookups below.
                                                If Not xndFirstName Is Nothing Then
                                                    strDirector = xndFirstName.InnerText
                                                End If
                                                If Not xndMiddleName Is Nothing Then
                                                    strDirector = strDirector & " " & xndMiddleName.InnerText
                                                End If
                                                If Not xndLastName Is Nothing Then
                                                    strDirector = strDirector & " " & xndLastName.InnerText
                                                    Exit For
                                                Else
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        Dim lngProductionYear As Integer
                                        ' 1900 stands in when ProductionYear is missing or not
                                        ' numeric, so the column always receives a number.
                                        lngProductionYear = 1900
                                        xndProductionYear = XmlCurrentTitle.SelectSingleNode("ProductionYear")
                                        If Not xndProductionYear Is Nothing Then
                                            If IsNumeric(xndProductionYear.InnerText) Then
                                                lngProductionYear = CInt(xndProductionYear.InnerText)
                                            End If
                                        End If

                                        Dim datDVDReleaseDate As String = Nothing
                                        xndReleased = XmlCurrentTitle.SelectSingleNode("Released")
                                        If Not xndReleased Is Nothing Then
                                            ' Only text that IsDate accepts under the current
                                            ' culture is kept. It is converted into a Jet date
                                            ' literal further down.
                                            If IsDate(xndReleased.InnerText) Then
                                                datDVDReleaseDate = xndReleased.InnerText
                                            End If
                                        End If


                                        Dim lngRating As Integer
                                        lngRating = 0
                                        xndReview = XmlCurrentTitle.SelectSingleNode("Review")
                                        If Not xndReview Is Nothing Then
                                            xndReviewFilm = xndReview.SelectSingleNode("ReviewFilm")
                                            ' The film review must be numeric and within 0 to 10
                                            ' inclusive; otherwise the rating stays 0. CInt rounds
                                            ' half to even, so "7.5" becomes 8 and "6.5" becomes
                                            ' 6.
                                            If Not xndReviewFilm Is Nothing AndAlso IsNumeric(xndReviewFilm.InnerText) AndAlso (CDbl(xndReviewFilm.InnerText) >= 0 And CDbl(xndReviewFilm.InnerText) <= 10) Then
                                                lngRating = CInt(xndReviewFilm.InnerText)
                                            End If
                                        End If

                                        Dim lngRunningTime As Integer
                                        lngRunningTime = 0
                                        xdnRunningTime = XmlCurrentTitle.SelectSingleNode("RunningTime")
                                        ' Non-numeric or missing running times store 0. CInt
                                        ' rounds a decimal value to a whole number.
                                        If Not xdnRunningTime Is Nothing AndAlso IsNumeric(xdnRunningTime.InnerText) Then
                                            lngRunningTime = CInt(xdnRunningTime.InnerText)
                                        End If

                                        ' The disc list is rebuilt for every title so discs never
                                        ' carry over from the previous title. UpdateTitleDiscs
                                        ' receives it once the title row id is known.
                                        aryItemDiscs = New ArrayList

                                        ' Notes are read once per title because every disc checks
                                        ' them for online-location tags.
                                        xndNotes = XmlCurrentTitle.SelectSingleNode("Notes")

                                        ' Create an empty disc if there are no discs in the xml file
                                        xdnDiscs = XmlCurrentTitle.SelectNodes("Discs/Disc")
                                        ' A title without Disc elements gets a placeholder Disc
                                        ' with a localized description, so every imported title
                                        ' ends up with at least one disc entry. The element is
                                        ' appended under the existing Discs element of the
                                        ' in-memory document.
                                        If xdnDiscs.Count = 0 Then
                                            Dim xmlDisc As XmlNode = xdoBelneBex.CreateElement("Disc")
                                            Dim xmlSingleDescription As XmlNode = xdoBelneBex.CreateElement("Description")
                                            xmlSingleDescription.InnerText = LocalizationString(10582, "")
                                            xmlDisc.AppendChild(xmlSingleDescription)
                                            XmlCurrentTitle.SelectSingleNode("Discs").AppendChild(xmlDisc)
                                        End If

                                        ' Re-selected so the list includes a placeholder disc
                                        ' added just above.
                                        xdnDiscs = XmlCurrentTitle.SelectNodes("Discs/Disc")
                                        Dim discNumber As Integer = 0
                                        For Each xmlDiscNode In xdnDiscs
                                            ' 1-based disc counter. It numbers the fallback
                                            ' descriptions and selects the numbered
                                            ' online-location tag for this disc.
                                            discNumber = discNumber + 1
                                            strDescription = ""
                                            strLocation = ""
                                            ' 3 is the default item type. Below it becomes 1 for
                                            ' an existing online directory, 2 for an existing
                                            ' online file, or 4 for a disc in a registered
                                            ' changer.
                                            intItemType = 3
                                            strSlot = ""

                                            xndDiscTitle = xmlDiscNode.SelectSingleNode("Description")
                                            If Not xndDiscTitle Is Nothing Then
                                                strDescription = xndDiscTitle.InnerText
                                            Else
                                                ' A Disc without a Description gets the localized
                                                ' text followed by its number; the second disc, for
                                                ' example, gets the text with "2" appended.
                                                strDescription = LocalizationString(10584, "") & discNumber
                                            End If

                                            xndDiscLocation = xmlDiscNode.SelectSingleNode("Location")
                                            If Not xndDiscLocation Is Nothing Then
                                                strLocation = xndDiscLocation.InnerText
                                            End If

                                            xndDiscSlot = xmlDiscNode.SelectSingleNode("Slot")
                                            If Not xndDiscSlot Is Nothing Then
                                                strSlot = xndDiscSlot.InnerText
                                            End If

                                            blnDualSided = False
                                            If Not xmlDiscNode.SelectSingleNode("DualSided") Is Nothing Then
                                                ' CType to Boolean accepts "True" and "False" in any
                                                ' letter case. Only a true value marks the disc as
                                                ' dual-sided.
                                                If CType(xmlDiscNode.SelectSingleNode("DualSided").InnerText, Boolean) Then
                                                    blnDualSided = True
                                                End If
                                            End If

                                            strSideAID = ""
                                            strSideBID = ""

                                            strSideBTitle = ""
                                            strSideATitle = ""

                                            strSideALabel = ""
                                            strSideBLabel = ""

                                            xndDiscSideAID = xmlDiscNode.SelectSingleNode("DiscIDSideA")
                                            If Not xndDiscSideAID Is Nothing Then
                                                strSideAID = xndDiscSideAID.InnerText
                                            End If

                                            xndDiscSideALabel = xmlDiscNode.SelectSingleNode("LabelSideA")
                                            If Not xndDiscSideALabel Is Nothing Then
                                                strSideALabel = xndDiscSideALabel.InnerText
                                            End If

                                            ' Side titles have the form "<title>, <disc
                                            ' description>"; for example, title "Alien" with disc
                                            ' "Disc 1" gives "Alien, Disc 1". They go to the
                                            ' metadata service as the disc names.
                                            strSideATitle = strTitle + ", " + strDescription

                                            ' Side B ID, label and title are read only for
                                            ' dual-sided discs; single-sided discs send them as
                                            ' empty strings.
                                            If blnDualSided Then
                                                xndDiscSideBID = xmlDiscNode.SelectSingleNode("DiscIDSideB")
                                                If Not xndDiscSideBID Is Nothing Then
                                                    strSideBID = xndDiscSideBID.InnerText
                                                End If

                                                xndDiscSideBLabel = xmlDiscNode.SelectSingleNode("LabelSideB")
                                                If Not xndDiscSideBLabel Is Nothing Then
                                                    strSideBLabel = xndDiscSideBLabel.InnerText
                                                End If

                                                strSideBTitle = strTitle + ", " + strDescription
                                            End If


                                            ' Try to see if we can find a online location in the notes
                                            intItemType = 3
                                            If Not xndNotes Is Nothing Then
                                                Dim strTempNotes As String = xndNotes.InnerText
                                                ' The unnumbered tag applies to the first disc only.
                                                ' The +17 skips the 16-character "[ONLINELOCATION="
                                                ' plus one more character, and the length stops one
                                                ' short of "]". So a quoted path is expected: for
                                                ' `[ONLINELOCATION="D:\Movies"]` at position 1, the
                                                ' start is 18, "]" is at 28, the end is 27, and Mid
                                                ' takes 9 characters, D:\Movies.
                                                If discNumber = 1 AndAlso InStr(strTempNotes, "[ONLINELOCATION=") <> 0 Then
                                                    intStartPos = InStr(strTempNotes, "[ONLINELOCATION=") + 17
                                                    intEndPos = InStr(intStartPos, strTempNotes, "]") - 1
                                                    strOnLineLocation = Mid(strTempNotes, intStartPos, intEndPos - intStartPos)
                                                    ' A directory takes priority over a file of the same
                                                    ' name. Clearing the slot keeps an online disc from
                                                    ' also being classed as a changer disc below.
                                                    If Directory.Exists(strOnLineLocation) Then
                                                        intItemType = 1
                                                        strLocation = strOnLineLocation
                                                        strSlot = ""
                                                    ElseIf File.Exists(strOnLineLocation) = True Then
                                                        intItemType = 2
                                                        strLocation = strOnLineLocation
                                                        strSlot = ""
                                                    Else
                                                        ' Paths that do not exist are collected into one
                                                        ' message, shown after the import ends. The disc
                                                        ' keeps its type 3 and its location from the export.
                                                        strMessage = strMessage & "Online Path '" & strOnLineLocation & "' for title '" & strTitle & "' was not found. Title not marked as beeing online." & vbNewLine
                                                    End If
                                                End If
                                                ' Runs only when the unnumbered tag did not already
                                                ' set the type, and looks for a tag carrying this
                                                ' disc's number, such as "[ONLINELOCATION2=" for
                                                ' disc 2. The skip grows by the number of digits, so
                                                ' disc 12 skips 19 characters; as above, the value
                                                ' must be quoted and closed by "]".
                                                If intItemType = 3 AndAlso InStr(strTempNotes, "[ONLINELOCATION" & discNumber & "=") <> 0 Then

                                                    intStartPos = InStr(strTempNotes, "[ONLINELOCATION" & discNumber & "=") + 17 + Len(discNumber.ToString)
                                                    intEndPos = InStr(intStartPos, strTempNotes, "]") - 1
                                                    strOnLineLocation = Mid(strTempNotes, intStartPos, intEndPos - intStartPos)
                                                    If Directory.Exists(strOnLineLocation) Then
                                                        intItemType = 1
                                                        strLocation = strOnLineLocation
                                                        strSlot = ""
                                                    ElseIf File.Exists(strOnLineLocation) = True Then
                                                        intItemType = 2
                                                        strLocation = strOnLineLocation
                                                        strSlot = ""
                                                    Else
                                                        strMessage = strMessage & "Online Path '" & strOnLineLocation & "' for title '" & strTitle & "' was not found. Title not marked as beeing online." & vbNewLine
                                                    End If
                                                End If
                                            End If

                                            ' Check if drive is a changer
                                            If strSlot <> "" AndAlso strLocation <> "" Then
                                                ' A disc with both a slot and a location counts as a
                                                ' changer disc when a registry key named after its
                                                ' location exists under the current user's changers
                                                ' key. The key is opened only to test that it exists
                                                ' and is closed straight away.
                                                regKey = Registry.CurrentUser
                                                discKey = regKey.OpenSubKey("Software\BelneBex\DVD Changers\" & strLocation)
                                                If Not discKey Is Nothing Then
                                                    intItemType = 4
                                                    discKey.Close()
                                                End If
                                            End If

                                            ' Add the disc to the title
                                            objListItem = New DiscListItem(strDescription, intItemType, strLocation, strSlot)
                                            ' Discs are added in document order, which is the
                                            ' order UpdateTitleDiscs receives them in.
                                            aryItemDiscs.Add(objListItem)

                                            ' Check if there is an existing MeteData cache file for the currently used disc
                                            If strSideAID <> "" Or strSideBID <> "" Then
                                                ' Becomes True only when this disc needed a new
                                                ' cache file, which means its metadata has not been
                                                ' requested on an earlier run.
                                                Dim blnUpdate As Boolean = False
                                                ' Failure to create the cache folder is ignored
                                                ' here. The placeholder saves below then run against
                                                ' whatever folder exists.
                                                discInfoCache = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MCE\BelneBex\DvdInfoCache"
                                                If Not Directory.Exists(discInfoCache) Then
                                                    Try
                                                        Directory.CreateDirectory(discInfoCache)
                                                    Catch ex2 As Exception

                                                    End Try
                                                End If

                                                If blnDualSided Then
                                                    If strSideAID <> "" Then
                                                        ' A hyphen goes after the eighth character; for
                                                        ' example, "0123456789ABCDEF" becomes
                                                        ' "01234567-89ABCDEF". The hyphenated form names the
                                                        ' cache file and is also what the request sends.
                                                        ' Insert needs an ID of at least eight characters.
                                                        strSideAID = strSideAID.Insert(8, "-")
                                                        tempFileName = discInfoCache & "\" + strSideAID & ".xml"
                                                        ' An empty META-DATA document is saved as a marker,
                                                        ' so the next import finds the file and does not
                                                        ' repeat the request for this side.
                                                        If Not File.Exists(tempFileName) Then
                                                            blnUpdate = True
                                                            xmlDiscInfoCache = New XmlDocument
                                                            xmlDiscInfoCache.InnerXml = "<META-DATA></META-DATA>"
                                                            xmlDiscInfoCache.Save(tempFileName)
                                                        End If
                                                    End If

                                                    If strSideBID <> "" Then
                                                        strSideBID = strSideBID.Insert(8, "-")
                                                        tempFileName = discInfoCache & "\" + strSideBID & ".xml"
                                                        If Not File.Exists(tempFileName) Then
                                                            blnUpdate = True
                                                            xmlDiscInfoCache = New XmlDocument
                                                            xmlDiscInfoCache.InnerXml = "<META-DATA></META-DATA>"
                                                            xmlDiscInfoCache.Save(tempFileName)
                                                        End If
                                                    End If
                                                Else
                                                    ' Single-sided discs use side A only, even if the
                                                    ' export holds a side B ID.
                                                    If strSideAID <> "" Then
                                                        strSideAID = strSideAID.Insert(8, "-")
                                                        tempFileName = discInfoCache & "\" + strSideAID & ".xml"
                                                        If Not File.Exists(tempFileName) Then
                                                            blnUpdate = True
                                                            xmlDiscInfoCache = New XmlDocument
                                                            xmlDiscInfoCache.InnerXml = "<META-DATA></META-DATA>"
                                                            xmlDiscInfoCache.Save(tempFileName)
                                                        End If
                                                    End If
                                                End If

                                                If blnUpdate Then
                                                    ' The configured service address is joined directly
                                                    ' to "movieInfo.aspx", so the stored value must
                                                    ' already end with the path separator.
                                                    url = GetMachineConfiguration("WebService", "", Nothing)
                                                    downloadXmlData = New XmlDocument
                                                    downloadXmlData.XmlResolver = Nothing
                                                    Try
                                                        ' UPC and region are sent as they are, and the text
                                                        ' fields are URL-encoded. Sizes are always 0, and
                                                        ' dualsided is "true" or "false" in lower case.
                                                        downloadXmlData.Load(url & "movieInfo.aspx?upc=" & strUPC & "&region=" & CType(lngRegion, String) & "&discida=" & HttpUtility.UrlEncode(strSideAID) & "&discnamea=" & HttpUtility.UrlEncode(strSideATitle) & "&disclabela=" & HttpUtility.UrlEncode(strSideALabel) & "&sizea=0&discidb=" & HttpUtility.UrlEncode(strSideBID) & "&discnameb=" & HttpUtility.UrlEncode(strSideBTitle) & "&disclabelb=" & HttpUtility.UrlEncode(strSideBLabel) & "&sizeb=0&dualsided=" & blnDualSided.ToString.ToLower)
                                                    Catch ex2 As Exception
                                                        ' A failed request is only logged, so the import
                                                        ' goes on with the next disc. The marker file stays,
                                                        ' so the request is not retried on the next import.
                                                        WriteLog("Loading XML DVD Meta-Data XML from " & url & " failed.")
                                                    End Try
                                                End If
                                            End If
                                        Next

                                        ' -1 marks a CollectionNumber that is missing or not
                                        ' numeric.
                                        lngCollectionNumber = -1
                                        xndCollectionNumber = XmlCurrentTitle.SelectSingleNode("CollectionNumber")
                                        If Not xndCollectionNumber Is Nothing Then
                                            If IsNumeric(xndCollectionNumber.InnerText) Then
                                                lngCollectionNumber = CInt(xndCollectionNumber.InnerText)
                                            End If
                                        End If


                                        ' Every rating outside the tables below stays "Unrated",
                                        ' as does a title without a Rating element. Each later
                                        ' table runs only while the result is still "Unrated", so
                                        ' the first table that matches decides. "PG-13" matches
                                        ' the first table and is upper-cased back to "PG-13",
                                        ' while "15" falls through to the third and becomes "R".
                                        strRating = "Unrated"
                                        xndRating = XmlCurrentTitle.SelectSingleNode("Rating")
                                        If Not xndRating Is Nothing Then
                                            Select Case Lcase(xndRating.InnerText)
                                                Case "g", "pg", "pg-13", "r", "nc-17"
                                                    strRating = UCase(Lcase(xndRating.InnerText))
                                                Case "adult"
                                                    strRating = "NC-17"
                                            End Select

                                            If strRating = "Unrated" Then
                                                ' Codes with the "år" suffix are mapped onto the
                                                ' same five certification names. They run only after
                                                ' the first table found no match.
                                                Select Case Lcase(xndRating.InnerText)
                                                    Case "a"
                                                        strRating = "G"
                                                    Case "7 år"
                                                        strRating = "PG"
                                                    Case "11 år"
                                                        strRating = "PG-13"
                                                    Case "15 år"
                                                        strRating = "R"
                                                    Case "18 år"
                                                        strRating = "NC-17"
                                                End Select
                                            End If
                                            ' Set american certification
                                            If strRating = "Unrated" Then
                                                ' Codes such as "U", "12", "15" and "18" are checked
                                                ' here, still only if nothing earlier matched.
                                                Select Case Lcase(xndRating.InnerText)
                                                    Case "u"
                                                        strRating = "G"
                                                    Case "pg"
                                                        strRating = "PG"
                                                    Case "12"
                                                        strRating = "PG-13"
                                                    Case "15"
                                                        strRating = "R"
                                                    Case "18"
                                                        strRating = "NC-17"
                                                End Select
                                            End If

                                            If strRating = "Unrated" Then
                                                ' The last table adds "M" to PG-13 and "MA" to R.
                                                ' Its "g", "pg" and "r" cases would already have
                                                ' matched the first table.
                                                Select Case Lcase(xndRating.InnerText)
                                                    Case "g"
                                                        strRating = "G"
                                                    Case "pg"
                                                        strRating = "PG"
                                                    Case "m"
                                                        strRating = "PG-13"
                                                    Case "ma"
                                                        strRating = "R"
                                                    Case "r"
                                                        strRating = "NC-17"
                                                End Select
                                            End If
                                        End If

                                        ' The date is stored as a Jet literal such as
                                        ' "#2004-05-18#", or as an unquoted NULL when it is
                                        ' missing or fails to convert. Either way it goes straight
                                        ' into the SQL text below.
                                        Dim datDVDReleaseDB As Object
                                        If Not datDVDReleaseDate Is Nothing Then
                                            Dim reformatDate As Date
                                            Try
                                                reformatDate = CDate(datDVDReleaseDate)
                                                datDVDReleaseDB = "#" & reformatDate.ToString("yyyy-MM-dd") & "#"
                                            Catch ex3 As Exception
                                                datDVDReleaseDB = "NULL"
                                            End Try
                                        Else
                                            datDVDReleaseDB = "NULL"
                                        End If

                                        ocmCommand = ocdConnection.CreateCommand
                                        ' Directors are matched by exact full name, so every title
                                        ' with the same director shares one tblDirectors row.
                                        ocmCommand.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirector) & "'"
                                        drTemp = ocmCommand.ExecuteReader
                                        If drTemp.Read Then
                                            lngDirectorId = drTemp.GetInt32(0)
                                            drTemp.Close()
                                            Dim director As Image = Nothing
                                            ' A GIF headshot is preferred over a JPG of the same
                                            ' name. Unreadable image files are ignored and simply
                                            ' leave no photo.
                                            If File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strDirector & ".gif") Then
                                                Try
                                                    director = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strDirector & ".gif")
                                                Catch
                                                End Try
                                            ElseIf File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strDirector & ".jpg") Then
                                                Try
                                                    director = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strDirector & ".jpg")
                                                Catch ex4 As Exception
                                                End Try
                                            End If
                                            ' The photo is saved as JPEG under Photos with a new
                                            ' GUID name, and the director row records that name
                                            ' and the pixel size. For an existing director this
                                            ' runs whenever a headshot file exists, so every run
                                            ' stores a new copy and points the row at it.
                                            If Not director Is Nothing Then
                                                Dim strPhoto As String = Guid.NewGuid.ToString
                                                director.Save(GetDatabasePath & "Photos" & Path.DirectorySeparatorChar & strPhoto & ".jpg", Drawing.Imaging.ImageFormat.Jpeg)
                                                Dim intDirectorImageWidth As Integer = director.Width
                                                Dim intDirectorImageHeight As Integer = director.Height
                                                ocmCommand = ocdConnection.CreateCommand
                                                ocmCommand.CommandText = "UPDATE tblDirectors SET nvcImage = '" & strPhoto & "', intImageWidth = " & CType(intDirectorImageWidth, String) & ", intImageHeight = " & CType(intDirectorImageHeight, String) & " WHERE intId = " & CType(lngDirectorId, String)
                                                ocmCommand.ExecuteNonQuery()
                                                director.Dispose()
                                            End If
                                        Else
                                            drTemp.Close()
                                            ocmCommand = ocdConnection.CreateCommand
                                            ' A new director is inserted by name and read back by
                                            ' the same name to get its generated id.
                                            ocmCommand.CommandText = "INSERT INTO tblDirectors (nvcName) VALUES ('" & SecureSQL(strDirector) & "')"
                                            ocmCommand.ExecuteNonQuery()
                                            ocmCommand = ocdConnection.CreateCommand
                                            ocmCommand.CommandText = "SELECT intID, nvcImage FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirector) & "'"
                                            drTemp = ocmCommand.ExecuteReader
                                            If drTemp.Read Then
                                                lngDirectorId = drTemp.GetInt32(0)
                                                Dim strExistingImage As String
                                                If Not drTemp.IsDBNull(1) Then
                                                    strExistingImage = drTemp.GetString(1)
                                                End If

                                                ' A photo is attached only when the re-read row has
                                                ' no image name yet.
                                                If strExistingImage = "" Then
                                                    Dim director As Image = Nothing
                                                    If File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strDirector & ".gif") Then
                                                        Try
                                                            director = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strDirector & ".gif")
                                                        Catch
                                                        End Try
                                                    ElseIf File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strDirector & ".jpg") Then
                                                        Try
                                                            director = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strDirector & ".jpg")
                                                        Catch ex4 As Exception
                                                        End Try
                                                    End If
                                                    If Not director Is Nothing Then
                                                        Dim strPhoto As String = Guid.NewGuid.ToString
                                                        director.Save(GetDatabasePath & "Photos" & Path.DirectorySeparatorChar & strPhoto & ".jpg", Drawing.Imaging.ImageFormat.Jpeg)
                                                        Dim intDirectorImageWidth As Integer = director.Width
                                                        Dim intDirectorImageHeight As Integer = director.Height
                                                        ocmCommand = ocdConnection.CreateCommand
                                                        ocmCommand.CommandText = "UPDATE tblDirectors SET nvcImage = '" & strPhoto & "', intImageWidth = " & CType(intDirectorImageWidth, String) & ", intImageHeight = " & CType(intDirectorImageHeight, String) & " WHERE intId = " & CType(lngDirectorId, String)
                                                        ocmCommand.ExecuteNonQuery()
                                                        director.Dispose()
                                                    End If
                                                End If
                                            End If
                                            ' Closes the reader from the read-back query. Both
                                            ' branches leave lngDirectorId set for the title row.
                                            drTemp.Close()
                                        End If
                                        ocmCommand = ocdConnection.CreateCommand
                                        ' Certifications are looked up by the mapped rating name
                                        ' and created when they are missing. If the read-back
                                        ' after the insert finds no row, the title stores
                                        ' certification 0.
                                        ocmCommand.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strRating & "'"
                                        drTemp = ocmCommand.ExecuteReader
                                        If drTemp.Read Then
                                            intCertification = drTemp.GetInt32(0)
                                            drTemp.Close()
                                        Else
                                            drTemp.Close()
                                            ocmCommand.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('" & strRating & "')"
                                            ocmCommand.ExecuteNonQuery()
                                            ocmCommand.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strRating & "'"
                                            drTemp = ocmCommand.ExecuteReader
                                            If drTemp.Read() Then
                                                intCertification = drTemp.GetInt32(0)
                                            Else
                                                intCertification = 0
                                            End If
                                            drTemp.Close()
                                        End If


                                        ' Add images to the database
                                        Dim strCoverImage As String = ""
                                        Dim intCoverWidth As Integer = 0
                                        Dim intCoverHeight As Integer = 0
                                        ' The cover is taken from IMAGES as "<ID>f.jpg" and named
                                        ' with a new GUID, and SaveTitleImages receives that name
                                        ' and the image. Without a readable cover the title stores
                                        ' an empty cover name and zero sizes, which also replaces
                                        ' the cover an existing row had.
                                        If File.Exists(SelectImportFolder.SelectedPath & "\IMAGES\" & strID & "f.jpg") Then
                                            Dim cover As Image = Nothing
                                            Try
                                                cover = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "IMAGES" & Path.DirectorySeparatorChar & strID & "f.jpg")
                                            Catch
                                            End Try
                                            If Not cover Is Nothing Then
                                                strCoverImage = Guid.NewGuid.ToString
                                                intCoverWidth = cover.Width
                                                intCoverHeight = cover.Height
                                                SaveTitleImages(strCoverImage, cover)
                                                cover.Dispose()
                                            End If
                                        End If

                                        ' Update or Insert The title information
                                        ocmCommand = ocdConnection.CreateCommand
                                        ' OleDb parameters are positional: each "?" takes the
                                        ' parameters in the order they are added, and the
                                        ' "@ImportId" name plays no part in matching.
                                        ocmCommand.CommandText = "SELECT intId FROM tblTitles WHERE nvcImportId = ?"
                                        ocmCommand.Parameters.AddWithValue("@ImportId", strID)
                                        drTemp = ocmCommand.ExecuteReader
                                        If drTemp.Read Then
                                            newTitle = False
                                            lngTempTitleId = drTemp.GetInt32(0)
                                            drTemp.Close()
                                            ocmCommand = ocdConnection.CreateCommand
                                            ' Updates every imported column of the existing row
                                            ' and stamps it with this run's GUID. The single "?"
                                            ' in the WHERE clause is the one positional parameter.
                                            ocmCommand.CommandText = "UPDATE tblTitles SET intCollectionNumber = " & CType(lngCollectionNumber, String) & ", nvcLocalTitle = '" & SecureSQL(strTitle) & "', nvcOriginalTitle = '" & SecureSQL(strOriginalTitle) & "', ntxDescription = '" & SecureSQL(strOverview) & "', nvcDirector = '" & SecureSQL(strDirector) & "', intDirector = " & lngDirectorId & ", intProductionYear = " & lngProductionYear & ", datDVDRelease = " & datDVDReleaseDB & ", intRating = " & CType(lngRating, String) & ", intRuntime = " & CType(lngRunningTime, String) & ", nvcImportGuid = '" & uniqueImportId & "', nvcCover = '" & strCoverImage & "' , intCoverWidth = " & intCoverWidth & " , intCoverHeight = " & intCoverHeight & ", intCertification = " & intCertification & " WHERE nvcImportId = ?"
                                            ocmCommand.Parameters.AddWithValue("@ImportId", strID)
                                            ocmCommand.ExecuteNonQuery()
                                        Else
                                            newTitle = True
                                            drTemp.Close()
                                            ocmCommand = ocdConnection.CreateCommand
                                            ' The import ID is the only value passed as a
                                            ' parameter. It sits at the twelfth position in the
                                            ' column list, where the "?" stands.
                                            ocmCommand.CommandText = "INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, datDVDRelease, intRating, intRuntime, nvcImportGuid, nvcImportId, nvcCover, intCoverWidth, intCoverHeight, intCertification) VALUES (" & CType(lngCollectionNumber, String) & ", '" & SecureSQL(strTitle) & "', '" & SecureSQL(strOriginalTitle) & "', '" & SecureSQL(strOverview) & "', '" & SecureSQL(strDirector) & "', " & lngDirectorId & ", " & CType(lngProductionYear, String) & ", " & datDVDReleaseDB & ", " & CType(lngRating, String) & ", " & CType(lngRunningTime, String) & ", '" & uniqueImportId & "', ?,'" & strCoverImage & "'," & intCoverWidth & "," & intCoverHeight & "," & intCertification & ")"
                                            ocmCommand.Parameters.AddWithValue("@ImportId", strID)
                                            ocmCommand.ExecuteNonQuery()
                                            ocmCommand = ocdConnection.CreateCommand
                                            ocmCommand.CommandText = "SELECT intId FROM tblTitles WHERE nvcImportId = ?"
                                            ocmCommand.Parameters.AddWithValue("@ImportId", strID)
                                            drTemp = ocmCommand.ExecuteReader
                                            ' The new row is found again by its import ID to get
                                            ' its generated id. This relies on the insert having
                                            ' just written that ID.
                                            drTemp.Read()
                                            lngTempTitleId = drTemp.GetInt32(0)
                                            drTemp.Close()
                                        End If

                                        ' Existing titles are passed True and new ones False;
                                        ' these are the only values UpdateTitleDiscs ever gets
                                        ' here.
                                        If newTitle Then
                                            blnSplitDvd = False
                                        Else
                                            blnSplitDvd = True
                                        End If
                                        UpdateTitleDiscs(lngTempTitleId, aryItemDiscs, blnSplitDvd, ocdConnection)

                                        ' Delete stored genres for current title
                                        ocmCommand = ocdConnection.CreateCommand
                                        ' Genre links are rebuilt from scratch on every import, so
                                        ' genres removed in the export disappear for this title.
                                        ocmCommand.CommandText = "DELETE FROM tblTitleGenre WHERE intTitle = " & CType(lngTempTitleId, String)
                                        ocmCommand.ExecuteNonQuery()

                                        ' Insert genres for current title
                                        Dim strGenreText As String = "Other"
                                        ' Each Genre element is resolved to a tblGenres id,
                                        ' creating the genre by name if needed, and then linked. A
                                        ' title without Genre elements ends up with no genre
                                        ' links, and a genre listed twice is linked twice.
                                        xndGenres = XmlCurrentTitle.SelectNodes("Genres/Genre")
                                        For Each xndGenre In xndGenres
                                            strGenreText = xndGenre.InnerText
                                            ocmCommand = ocdConnection.CreateCommand
                                            ocmCommand.CommandText = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(strGenreText) & "'"
                                            drTemp = ocmCommand.ExecuteReader
                                            If Not drTemp.Read Then
                                                drTemp.Close()
                                                ocmCommand = ocdConnection.CreateCommand
                                                ocmCommand.CommandText = "INSERT INTO tblGenres (nvcName) VALUES ('" & SecureSQL(strGenreText) & "')"
                                                ocmCommand.ExecuteNonQuery()
                                                ocmCommand = ocdConnection.CreateCommand
                                                ocmCommand.CommandText = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(strGenreText) & "'"
                                                drTemp = ocmCommand.ExecuteReader
                                                If Not drTemp.Read() Then
                                                    ' Genre id 0 is used when the newly inserted genre
                                                    ' cannot be read back; the link row is still written
                                                    ' with it.
                                                    lngGenreId = 0
                                                Else
                                                    lngGenreId = drTemp.GetInt32(0)
                                                End If
                                            Else
                                                lngGenreId = drTemp.GetInt32(0)
                                            End If
                                            drTemp.Close()
                                            ' Reuses the command object last created in this loop
                                            ' iteration, whose reader is closed just above.
                                            ocmCommand.CommandText = "INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (" & CType(lngTempTitleId, String) & ", " & CType(lngGenreId, String) & ")"
                                            ocmCommand.ExecuteNonQuery()
                                        Next

                                        ' Delete stored actors for current titlenumber
                                        ocmCommand = ocdConnection.CreateCommand
                                        ' Actor links are rebuilt the same way as genre links, so
                                        ' cast changes in the export replace the stored cast for
                                        ' this title.
                                        ocmCommand.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & CType(lngTempTitleId, String)
                                        ocmCommand.ExecuteNonQuery()

                                        ' Insert actors for current title
                                        xndActors = XmlCurrentTitle.SelectNodes("Actors/Actor")
                                        ' Each actor is identified by the full name built the same
                                        ' way as the director's, then found or created in
                                        ' tblActors and linked with the role text.
                                        For Each xndActor In xndActors
                                            strRole = ""
                                            xndActorFirstName = xndActor.SelectSingleNode("FirstName")
                                            xndActorMiddleName = xndActor.SelectSingleNode("MiddleName")
                                            xndActorLastName = xndActor.SelectSingleNode("LastName")
                                            xndRole = xndActor.SelectSingleNode("Role")
                                            If Not xndRole Is Nothing Then
                                                strRole = xndRole.InnerText
                                            End If

                                            intActor = 0
                                            strActor = ""
                                            If Not xndActorFirstName Is Nothing Then
                                                strActor = xndActorFirstName.InnerText
                                            End If
                                            If Not xndActorMiddleName Is Nothing Then
                                                strActor = strActor & " " & xndActorMiddleName.InnerText
                                            End If
                                            If Not xndActorLastName Is Nothing Then
                                                strActor = strActor & " " & xndActorLastName.InnerText
                                            End If
                                            ocmCommand = ocdConnection.CreateCommand
                                            ocmCommand.CommandText = "SELECT intID, nvcImage FROM tblActors WHERE nvcName = '" & SecureSQL(strActor) & "'"
                                            drTemp = ocmCommand.ExecuteReader
                                            If drTemp.Read Then
                                                intActor = drTemp.GetInt32(0)
                                                Dim strExistingImage As String = ""
                                                If Not drTemp.IsDBNull(1) Then
                                                    strExistingImage = drTemp.GetString(1)
                                                End If
                                                drTemp.Close()

                                                ' For an actor that already exists, a headshot is
                                                ' attached only if no image is stored yet, so an
                                                ' existing photo is never replaced.
                                                If strExistingImage = "" Then
                                                    Dim actor As Image = Nothing
                                                    If File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strActor & ".gif") Then
                                                        Try
                                                            actor = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strActor & ".gif")
                                                        Catch
                                                        End Try
                                                    ElseIf File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strActor & ".jpg") Then
                                                        Try
                                                            actor = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strActor & ".jpg")
                                                        Catch ex4 As Exception
                                                        End Try
                                                    End If
                                                    If Not actor Is Nothing Then
                                                        Dim strPhoto As String = Guid.NewGuid.ToString
                                                        actor.Save(GetDatabasePath & "Photos" & Path.DirectorySeparatorChar & strPhoto & ".jpg", Drawing.Imaging.ImageFormat.Jpeg)
                                                        Dim intActorImageWidth As Integer = actor.Width
                                                        Dim intActorImageHeight As Integer = actor.Height
                                                        ocmCommand = ocdConnection.CreateCommand
                                                        ocmCommand.CommandText = "UPDATE tblActors SET nvcImage = '" & strPhoto & "', intImageWidth = " & CType(intActorImageWidth, String) & ", intImageHeight = " & CType(intActorImageHeight, String) & " WHERE intId = " & CType(intActor, String)
                                                        ocmCommand.ExecuteNonQuery()
                                                        actor.Dispose()
                                                    End If
                                                End If
                                            Else
                                                drTemp.Close()
                                                ocmCommand = ocdConnection.CreateCommand
                                                ' A new actor is inserted by name and read back by
                                                ' name for its id. A headshot is then attached if a
                                                ' GIF or JPG named after the actor exists.
                                                ocmCommand.CommandText = "INSERT INTO tblActors (nvcName) VALUES ('" & SecureSQL(strActor) & "')"
                                                ocmCommand.ExecuteNonQuery()
                                                ocmCommand = ocdConnection.CreateCommand
                                                ocmCommand.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(strActor) & "'"
                                                drTemp = ocmCommand.ExecuteReader
                                                If drTemp.Read() Then
                                                    intActor = drTemp.GetInt32(0)
                                                    drTemp.Close()
                                                    Dim actor As Image = Nothing
                                                    If File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strActor & ".gif") Then
                                                        Try
                                                            actor = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strActor & ".gif")
                                                        Catch
                                                        End Try
                                                    ElseIf File.Exists(SelectImportFolder.SelectedPath & "\HEADSHOTS\" & strActor & ".jpg") Then
                                                        Try
                                                            actor = Image.FromFile(SelectImportFolder.SelectedPath & Path.DirectorySeparatorChar & "HEADSHOTS" & Path.DirectorySeparatorChar & strActor & ".jpg")
                                                        Catch ex4 As Exception
                                                        End Try
                                                    End If
                                                    If Not actor Is Nothing Then
                                                        Dim strPhoto As String = Guid.NewGuid.ToString
                                                        actor.Save(GetDatabasePath & "Photos" & Path.DirectorySeparatorChar & strPhoto & ".jpg", Drawing.Imaging.ImageFormat.Jpeg)
                                                        Dim intActorImageWidth As Integer = actor.Width
                                                        Dim intActorImageHeight As Integer = actor.Height
                                                        ocmCommand = ocdConnection.CreateCommand
                                                        ocmCommand.CommandText = "UPDATE tblActors SET nvcImage = '" & strPhoto & "', intImageWidth = " & CType(intActorImageWidth, String) & ", intImageHeight = " & CType(intActorImageHeight, String) & " WHERE intId = " & CType(intActor, String)
                                                        ocmCommand.ExecuteNonQuery()
                                                        actor.Dispose()
                                                    End If
                                                Else
                                                    ' If the read-back finds no row, intActor stays 0
                                                    ' and the link below is written with actor 0.
                                                    drTemp.Close()
                                                End If
                                            End If
                                            ocmCommand = ocdConnection.CreateCommand
                                            ' One link row per Actor element, with the role stored
                                            ' as the character name. The same actor appearing
                                            ' twice gives two rows.
                                            ocmCommand.CommandText = "INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (" & CType(lngTempTitleId, String) & ", " & CType(intActor, String) & ",'" & SecureSQL(strRole) & "')"
                                            ocmCommand.ExecuteNonQuery()
                                        Next

                                        ' Delete stored series for current title
                                        ocmCommand = ocdConnection.CreateCommand
                                        ' Series links for this title are cleared here. The box
                                        ' set pass below recreates them from the current export.
                                        ocmCommand.CommandText = "DELETE FROM tblTitleSeries WHERE intTitle = " & CType(lngTempTitleId, String)
                                        ocmCommand.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Process Box Set Parents
                    sbpStatus.Text = LocalizationString(10550, "")
                    ' Runs only after every owned title has been stored, so both ends of each box
                    ' set link already have a row. DVD nodes are walked regardless of their
                    ' collection type, and only titles stamped by this run are found.
                    For Each XmlCurrentTitle In xnlCast
                        xndBoxSet = XmlCurrentTitle.SelectSingleNode("BoxSet")
                        If Not xndBoxSet Is Nothing Then
                            xdlSeries = xndBoxSet.SelectNodes("BoxSetChild")
                            For Each xndSeries In xdlSeries
                                intSerieTitleId = 0
                                intChildTitleId = 0
                                strChildImportId = ""
                                ' The enclosing DVD node is the box set itself. Its ID goes into
                                ' strChildImportId and each BoxSetChild value into strImportId, so
                                ' the names are reversed compared to their roles.
                                strChildImportId = XmlCurrentTitle.SelectSingleNode("ID").InnerText
                                strImportId = ""
                                strImportId = xndSeries.InnerText

                                ocmCommand = ocdConnection.CreateCommand
                                ' Filtering on this run's GUID means only titles stored in the
                                ' first pass can be linked. A box set or child that was skipped,
                                ' for example because it is not owned, is not found and leaves its
                                ' id at 0.
                                ocmCommand.CommandText = "SELECT intID FROM tblTitles WHERE nvcImportId = ? AND nvcImportGuid = '" & uniqueImportId & "'"
                                ocmCommand.Parameters.AddWithValue("@ImportId", strChildImportId)
                                drTemp = ocmCommand.ExecuteReader
                                If drTemp.Read Then
                                    intSerieTitleId = CType(drTemp.GetValue(0), Integer)
                                End If
                                drTemp.Close()

                                ocmCommand = ocdConnection.CreateCommand
                                ocmCommand.CommandText = "SELECT intID FROM tblTitles WHERE nvcImportId = ? AND nvcImportGuid = '" & uniqueImportId & "'"
                                ocmCommand.Parameters.AddWithValue("@ImportId", strImportId)
                                drTemp = ocmCommand.ExecuteReader
                                If drTemp.Read Then
                                    intChildTitleId = CType(drTemp.GetValue(0), Integer)
                                End If
                                drTemp.Close()


                                ' A link is written only when both titles were found. Otherwise
                                ' the child entry is silently skipped.
                                If intChildTitleId <> 0 And intSerieTitleId <> 0 Then
                                    ocmCommand = ocdConnection.CreateCommand()
                                    ' intTitle receives the box set's row id and intTitleSerie the
                                    ' child's row id.
                                    ocmCommand.CommandText = "INSERT INTO tblTitleSeries (intTitle, intTitleSerie) VALUES (" & CType(intSerieTitleId, String) & ", " & CType(intChildTitleId, String) & ")"
                                    ocmCommand.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    Next

                    sbpStatus.Text = LocalizationString(10495, "")
                    Application.DoEvents()

                    ' Find all titles that are not present in the import and that have an importguid (then delete them and clean up)
                    ocmCommand = ocdConnection.CreateCommand
                    ' Selects titles that have an import ID but were not stamped by this run,
                    ' meaning they left the export or stopped qualifying. Rows whose import ID is
                    ' NULL fail the comparison under SQL NULL rules, so titles never imported are
                    ' kept.
                    ocmCommand.CommandText = "SELECT intId FROM tblTitles WHERE nvcImportId <> '' AND nvcImportGuid <> '" & uniqueImportId & "'"
                    drNonUsedTitles = ocmCommand.ExecuteReader
                    ' A second connection runs the lookups and deletes while drNonUsedTitles is
                    ' still being read on the main connection.
                    dccNonUsedTitles = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath & "belnebex.mdb;")
                    dccNonUsedTitles.Open()
                    While drNonUsedTitles.Read
                        lngTempTitleId = drNonUsedTitles.GetInt32(0)
                        cmdNonUsedTitles = dccNonUsedTitles.CreateCommand
                        cmdNonUsedTitles.CommandText = "SELECT nvcCover FROM tblTitles WHERE intId = " & CType(lngTempTitleId, String)
                        temp = CType(cmdNonUsedTitles.ExecuteScalar, String)
                        ' Cover files are removed only when the title recorded a cover name.
                        If temp IsNot Nothing AndAlso temp <> "" Then
                            Try
                                ' The main cover and its "tmb", "onl", "out" and "sbs" variants
                                ' share the same GUID name in Covers. Any error skips the
                                ' remaining files of this title but not the row deletes below.
                                If File.Exists(GetDatabasePath() & "Covers\" & temp & ".jpg") Then
                                    File.Delete(GetDatabasePath() & "Covers\" & temp & ".jpg")
                                End If
                                If File.Exists(GetDatabasePath() & "Covers\tmb" & temp & ".jpg") Then
                                    File.Delete(GetDatabasePath() & "Covers\tmb" & temp & ".jpg")
                                End If
                                If File.Exists(GetDatabasePath() & "Covers\onl" & temp & ".jpg") Then
                                    File.Delete(GetDatabasePath() & "Covers\onl" & temp & ".jpg")
                                End If
                                If File.Exists(GetDatabasePath() & "Covers\out" & temp & ".jpg") Then
                                    File.Delete(GetDatabasePath() & "Covers\out" & temp & ".jpg")
                                End If
                                If File.Exists(GetDatabasePath() & "Covers\sbs" & temp & ".jpg") Then
                                    File.Delete(GetDatabasePath() & "Covers\sbs" & temp & ".jpg")
                                End If
                            Catch ex5 As Exception

                            End Try
                        End If
                        cmdNonUsedTitles = dccNonUsedTitles.CreateCommand
                        ' Removes the title row and its actor links. Genre, series and disc rows
                        ' for the title are not touched here.
                        cmdNonUsedTitles.CommandText = "DELETE FROM tblTitles WHERE intId = " & CType(lngTempTitleId, String)
                        cmdNonUsedTitles.ExecuteNonQuery()
                        cmdNonUsedTitles = dccNonUsedTitles.CreateCommand
                        cmdNonUsedTitles.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & CType(lngTempTitleId, String)
                        cmdNonUsedTitles.ExecuteNonQuery()
                    End While
                    drNonUsedTitles.Close()
                    dccNonUsedTitles.Close()
                    sbpStatus.Text = LocalizationString(10493, "")
                    Application.DoEvents()

                    ' Delete all title actors for link where no title exists
                    ocmCommand = ocdConnection.CreateCommand
                    ' A final sweep removes actor links whose title row no longer exists,
                    ' including links left by titles deleted outside this import.
                    ocmCommand.CommandText = "DELETE FROM tblTitleActor WHERE intTitle NOT IN (SELECT DISTINCT intId FROM tblTitles)"
                    ocmCommand.ExecuteNonQuery()

                    sbpStatus.Text = LocalizationString(10493, "")
                    Application.DoEvents()

                    ' CleanUnusedCovers receives the still-open main connection, before the
                    ' Finally block closes it.
                    CleanUnusedCovers(ocdConnection)
                    Finally
                        ' The readers and the second connection may never have been assigned if an
                        ' error came early, hence the checks before each Close. Closing the main
                        ' connection here also runs when the import throws.
                        If drTemp IsNot Nothing Then drTemp.Close()
                        If drNonUsedTitles IsNot Nothing Then drNonUsedTitles.Close()
                        If dccNonUsedTitles IsNot Nothing Then dccNonUsedTitles.Close()
                    ocdConnection.Close()
                    End Try
                    ' Missing online paths gathered while discs were read are reported together,
                    ' after the database is closed.
                    If strMessage <> "" Then
                        MsgBox(LocalizationString(10487, "") & " " & vbNewLine & strMessage)
                    End If

                    sbpStatus.Text = LocalizationString(10488, "")
                    Application.DoEvents()
                Else
                    ' Reached when the chosen folder has no IMAGES subfolder; nothing has been
                    ' imported at this point.
                    MsgBox(LocalizationString(10489, ""))
                End If
            End If
        End If

        ' Runs on every path through the handler, including cancelled dialogs and a refused
        ' folder, so the movie list always reflects the database.
        PopulateCmbMovies()
    End Sub

End Class
