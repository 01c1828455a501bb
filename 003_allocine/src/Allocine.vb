' Scrapes film and person data from the film site's HTML pages and returns it as XML documents
' through the DataProvider members. SearchTitle turns a search results page into a list of name
' and identifier pairs. RetrieveTitle takes one of those identifiers, downloads the film, casting
' and gallery pages in turn, and builds a Title element; RetrievePerson does the same for a
' person's page. Every value is cut out of the page text by finding fixed HTML markers with InStr
' and Mid, so the parsing depends on the exact markup of those pages. Downloaded images are saved
' into the folder given through TemporaryStorage, and their paths are recorded per identifier in a
' shared table that ReleaseTitle or ReleasePerson later use to delete the files.
Imports BelneBex

''' <summary>
''' One instance holds the progress fields and the file table for all its calls, so calls that
''' overlap on the same instance share and overwrite that state.
''' </summary>
Public Class Allocine
    Implements DataProvider

    ''' <summary>
    ''' Set only by SearchTitle when its download fails; the retrieve methods report failures
    ''' through strCurrentProcessDescription and a Nothing result instead.
    ''' </summary>
    Dim strLastError As String = ""

    ''' <summary>
    ''' Progress counters read by ProcessCompletePercentage. The starting total of 1 keeps the
    ''' division defined before any retrieval; RetrieveTitle sets the total to 7 and moves the
    ''' current value through 0, 1, 2 and 7.
    ''' </summary>
    Dim intTotalProcesses As Integer = 1
    Dim intCurrentProcessNumber As Integer = 0
    ''' <summary>
    ''' True while idle. SearchTitle sets it to False on entry, and each Return path of SearchTitle,
    ''' RetrieveTitle and RetrievePerson sets it back to True.
    ''' </summary>
    Dim bolProcessCompleted As Boolean = True
    Dim strCurrentProcessDescription As String = Nothing
    ''' <summary>
    ''' Folder prefix for saved images, set through TemporaryStorage. It is joined to the file name
    ''' by plain concatenation, so it needs its own trailing separator; if left as Nothing, VB
    ''' concatenation treats it as empty and the file name has no folder.
    ''' </summary>
    Dim strTemporaryStorage As String = Nothing
    ''' <summary>
    ''' Maps an identifier to an ArrayList of the image file paths written for it, so the Release
    ''' methods can delete them later.
    ''' </summary>
    Dim hshReleaseFileTitles As Hashtable = New Hashtable

    ''' <summary>
    ''' Genre labels accepted from the film page. The parsed genre must equal one entry exactly, as
    ''' a whole and case-sensitive string, before it is translated and written.
    ''' </summary>
    Dim aryGenres() As String = {"Action", "Animation", "Aventure", "Biographie", "Comédie", "Comédie dramatique", "Comédie musicale", "Court métrage", "Dessin animé", "Documentaire", "Drame", "Epouvante-horreur", "Fantastique", "Guerre", "Historique", "Karaté", "Non référencé", "Policier", "Romance", "Science fiction", "Thriller", "Western"}

#Region "Data Provider Properties"
    Public ReadOnly Property Version() As Double Implements DataProvider.Version
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property ProviderName() As String Implements DataProvider.ProviderName
        Get
            Return "Allociné.fr"
        End Get
    End Property

    Public ReadOnly Property ProviderDescription() As String Implements DataProvider.ProviderDescription
        Get
            Return "Allocine.fr Data Provider v1.02"
        End Get
    End Property

    ''' <summary>
    ''' No login is needed, so the username and password parameters of the search and retrieve
    ''' methods are never read.
    ''' </summary>
    Public ReadOnly Property RequiresLogin() As Boolean Implements DataProvider.RequiresLogin
        Get
            Return False
        End Get
    End Property


    Public ReadOnly Property SupportsTitleSearch() As Boolean Implements DataProvider.SupportsTitleSearch
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsDiscIDSearch() As Boolean Implements DataProvider.SupportsDiscIDSearch
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsUINSearch() As Boolean Implements DataProvider.SupportsUINSearch
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Data Provider Search Methods"
    ''' <summary>
    ''' Downloads the search page for the title and builds a Titles root with one Title element per
    ''' film link, each carrying name and identifier attributes, up to 50 entries. An empty page, or
    ''' one without the "&lt;b&gt;Films" section, yields an empty Titles element. A download that
    ''' still fails after the retries sets LastError and returns Nothing. The identifier written
    ''' here is the value RetrieveTitle expects.
    ''' </summary>
    Public Function SearchTitle(ByVal strTitle As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As System.Xml.XmlDocument Implements DataProvider.SearchTitle
        bolProcessCompleted = False

        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlTitles As System.Xml.XmlNode
        Dim xmlTitle As System.Xml.XmlNode

        xmlTitles = xmlDoc.CreateElement("Titles")
        Dim myWebClient As New System.Net.WebClient
        Dim sContent As String = ""
        Try
            ' EscapeDataString percent-encodes the whole title, so spaces and accented letters are
            ' sent as escapes; for example "é" becomes "%C3%A9".
            sContent = DownloadWebDataString("http://www.allocine.fr/recherche/?motcle=" + System.Uri.EscapeDataString(strTitle))
        Catch ex As Exception
            strLastError = "SearchTitle Exception: " & ex.Message
            bolProcessCompleted = True
            Return Nothing
        End Try


        If sContent <> "" Then
            If InStr(sContent, "<b>Films") > 0 Then
                Dim intIndex As Integer
                Dim intIndex2 As Integer
                Dim intCursor As Integer = 0
                Dim intCursorStop As Integer = 0
                intIndex = 1
                ' Each pass handles one film link. At the end of the pass intIndex is moved one
                ' character past the current match, so the next InStr finds the following link;
                ' intCursor caps the list at 50 entries.
                While InStr(intIndex, sContent, "<h4><a href=""/film/fichefilm_gen_cfilm=") > 0 And intCursor < 50
                    Dim sIdentifier As String
                    Dim sTitle As String

                    ' The link marker is 39 characters long, so adding 39 lands on the first
                    ' character of the film identifier, which runs up to ".html".
                    intCursorStop = InStr(intIndex, sContent, "<h4><a href=""/film/fichefilm_gen_cfilm=") + 39
                    If intCursorStop > 0 Then
                        intIndex2 = InStr(intCursorStop, sContent, ".html")
                    Else
                        intIndex2 = 0
                    End If
                    If intCursorStop > 0 Then
                        sIdentifier = Mid(sContent, intCursorStop, intIndex2 - intCursorStop)

                        ' The title text starts after the next ">", which closes the anchor tag,
                        ' and ends at "</a>". It is HTML-decoded, stripped of CRLF pairs and bold
                        ' tags, so a highlighted hit such as "<b>Alien</b>" gives "Alien".
                        intCursorStop = InStr(intCursorStop, sContent, ">")
                        If intCursorStop > 0 Then
                            intIndex2 = InStr(intCursorStop, sContent, "</a>")
                        Else
                            intIndex2 = 0
                        End If
                        If intCursorStop > 0 Then
                            sTitle = StripeString(Mid(sContent, intCursorStop + 1, intIndex2 - intCursorStop - 1))
                            sTitle = Replace(sTitle, "<b>", "")
                            sTitle = Replace(sTitle, "</b>", "")

                            ' The marker is 33 characters long up to and including "&nbsp;",
                            ' so adding 33 lands on the "(". The Mid below starts one
                            ' character later to skip it and stops before ")", and the result
                            ' is appended as "Title (text)".
                            intCursorStop = InStr(intCursorStop, sContent, "<h4 style=""color: #666666"">&nbsp;(") + 33
                            If intCursorStop > 0 Then
                                intIndex2 = InStr(intCursorStop, sContent, ")")
                            Else
                                intIndex2 = 0
                            End If
                            If intCursorStop > 0 Then
                                sTitle = sTitle + " (" + StripeString(Mid(sContent, intCursorStop + 1, intIndex2 - intCursorStop - 1)) + ")"

                                If Not sTitle = "" Then
                                    xmlTitle = xmlDoc.CreateElement("Title")
                                    SetNodeAttribute(xmlTitle, "name", sTitle)
                                    SetNodeAttribute(xmlTitle, "identifier", sIdentifier)
                                    xmlTitles.AppendChild(xmlTitle)
                                End If
                            End If
                        End If
                    End If
                    intIndex = InStr(intIndex, sContent, "<h4><a href=""/film/fichefilm_gen_cfilm=") + 1
                    intCursor = intCursor + 1
                End While
            End If
        End If
        ' The Titles element becomes the document root even when no hits were found.
        xmlDoc.AppendChild(xmlTitles)

        bolProcessCompleted = True

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Disc ID and UIN lookups are not offered; both return Nothing, matching the False Supports
    ''' flags above.
    ''' </summary>
    Public Function SearchDiscID(ByVal intId As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As System.Xml.XmlDocument Implements DataProvider.SearchDiscID
        Return Nothing
    End Function

    Public Function SearchUIN(ByVal intUin As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As System.Xml.XmlDocument Implements DataProvider.SearchUIN
        Return Nothing
    End Function
#End Region

#Region "Data Provider Retrieve Methods"
    ''' <summary>
    ''' Callers can poll this while a search or retrieval runs, and the setter lets them change the
    ''' flag directly.
    ''' </summary>
    Public Property ProcessCompleted() As Boolean Implements DataProvider.ProcessCompleted
        Get
            Return bolProcessCompleted
        End Get
        Set(ByVal Value As Boolean)
            bolProcessCompleted = Value
        End Set
    End Property

    Public ReadOnly Property ProcessCompletePercentage() As Integer Implements DataProvider.ProcessCompletePercentage
        Get
            ' The / operator gives a Double, so after the casting step 2/7*100 = 28.57, which CInt
            ' rounds to 29. At the end, 7/7 gives 100, and with the initial fields 0/1 gives 0.
            Return CInt(intCurrentProcessNumber / intTotalProcesses * 100)
        End Get
    End Property

    Public ReadOnly Property CurrentProcessDescription() As String Implements DataProvider.CurrentProcessDescription
        Get
            Return strCurrentProcessDescription
        End Get
    End Property

    ''' <summary>
    ''' Builds a Title document from three pages fetched in order: the film page for the fields up
    ''' to the director, the casting page for the actors, and the gallery page for the poster. A
    ''' failed download of any of these pages, or any exception while parsing, returns Nothing with
    ''' ProcessCompleted set to True and a failure text in CurrentProcessDescription. Only the
    ''' poster image itself is allowed to fail quietly. Image paths created here are recorded under
    ''' strIdentifier for ReleaseTitle.
    ''' </summary>
    Public Function RetrieveTitle(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As System.Xml.XmlDocument Implements DataProvider.RetrieveTitle
        Dim FileStreams As System.IO.Stream
        Dim aryFiles As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlTitle As System.Xml.XmlNode
        Dim sSource As String = ""

        xmlTitle = xmlDoc.CreateElement("Title")

        ' Seven steps are declared for progress, but the counter only passes 1 (film page), 2
        ' (casting page) and 7 (done), so the percentage moves 14, 29, then 100.
        intTotalProcesses = 7
        intCurrentProcessNumber = 0
        Try
            strCurrentProcessDescription = "Téléchargement de la fiche du film"
            sSource = DownloadWebDataString("http://www.allocine.fr/film/fichefilm_gen_cfilm=" + strIdentifier + ".html")
        Catch ex As Exception
            strCurrentProcessDescription = "Téléchargement échoué"
            bolProcessCompleted = True
            Return Nothing
        End Try
        intCurrentProcessNumber = 1

        ' A page whose whole text is exactly "<html>" is treated as a failed download.
        If sSource <> "<html>" Then
            Try
                Dim intIndex As Integer
                Dim intIndex2 As Integer

                Dim sRunningTime As String
                Dim aryRunningTimeParts() As String
                Dim sHour As String
                Dim sMinutes As String
                Dim aryRunningTimeSubParts() As String

                Dim xmlTitleField As System.Xml.XmlNode
                Dim xmlOriginalTitle As System.Xml.XmlNode
                Dim xmlORatingField As System.Xml.XmlNode
                Dim xmlTagLineField As System.Xml.XmlNode
                Dim xmlDirectorsField As System.Xml.XmlNode
                Dim xmlActor As System.Xml.XmlNode
                Dim xmlGenresField As System.Xml.XmlNode
                Dim xmlImagesField As System.Xml.XmlNode
                Dim xmlTrailersField As System.Xml.XmlNode
                Dim xmlUserRatingField As System.Xml.XmlNode
                Dim xmlRatingField As System.Xml.XmlNode
                Dim xmlRunningTimeField As System.Xml.XmlNode
                Dim xmlYearField As System.Xml.XmlNode
                Dim xmlReleaseDateField As System.Xml.XmlNode
                Dim xmlSortTitle As System.Xml.XmlNode
                Dim xmlGenre As System.Xml.XmlNode
                Dim xmlPerson As System.Xml.XmlNode
                Dim xmlImage As System.Xml.XmlNode
                Dim xmlLocation As System.Xml.XmlNode

                Dim sTitle As String
                Dim sOTitle As String
                Dim sORating As String
                Dim sTagLine As String
                Dim sDescription As String
                Dim iYear As Integer
                Dim sReleaseDate As String
                Dim sGenre As String
                Dim sDirector As String
                Dim sDirectorId As String
                Dim sImage As String
                Dim sUserRating As String
                Dim sRating As String
                Dim iRating As Integer

                Dim sCastingSource As String
                Dim sImageSource As String
                Dim tempIndex As Integer
                Dim aryDate() As String

                '-------------------------------------------------------------------
                ' Title
                '-------------------------------------------------------------------
                sTitle = ""
                ' "<title>" is 7 characters long, so +7 points at the page title text, which runs
                ' to the next "<". The same trimmed text fills both Title and SortTitle.
                intIndex = InStr(sSource, "<title>") + 7
                If intIndex > 0 Then
                    intIndex2 = InStr(intIndex, sSource, "<")
                Else
                    intIndex2 = 0
                End If
                If intIndex > 0 Then
                    sTitle = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                End If
                xmlTitleField = xmlDoc.CreateElement("Title")
                xmlTitleField.InnerText = sTitle
                xmlTitle.AppendChild(xmlTitleField)

                xmlSortTitle = xmlDoc.CreateElement("SortTitle")
                xmlSortTitle.InnerText = sTitle
                xmlTitle.AppendChild(xmlSortTitle)


                '-------------------------------------------------------------------
                ' OTitle
                '-------------------------------------------------------------------
                sOTitle = ""
                ' Defaults to the local title and is replaced only when the page has an
                ' original-title line. The marker "<h4>Titre original : <i>" is 24 characters
                ' long, so +24 starts at the original title, which runs to the next "<".
                sOTitle = sTitle
                If InStr(sSource, "<h4>Titre original :") > 0 Then
                    intIndex = InStr(sSource, "<h4>Titre original : <i>") + 24
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "<")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sOTitle = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                    End If
                End If
                xmlOriginalTitle = xmlDoc.CreateElement("OriginalTitle")
                xmlOriginalTitle.InnerText = sOTitle
                xmlTitle.AppendChild(xmlOriginalTitle)


                '-------------------------------------------------------------------
                'ORating
                '-------------------------------------------------------------------
                sORating = ""
                ' Writes an element named TagLine that always stays empty; the page's meta
                ' description goes into Description in the next block.
                xmlORatingField = xmlDoc.CreateElement("TagLine")
                xmlORatingField.InnerText = sORating
                xmlTitle.AppendChild(xmlORatingField)


                '-------------------------------------------------------------------
                'TagLine
                '-------------------------------------------------------------------
                sTagLine = ""
                If InStr(sSource, "<meta name=""description""") > 0 Then
                    ' The meta marker is 34 characters long up to the opening quote of content, so
                    ' the description runs from there to the next quote followed by ">". Only
                    ' &quot; is turned back into a quote; other entities stay as they appear in
                    ' the page.
                    intIndex = InStr(sSource, "<meta name=""description"" content=""") + 34
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, """>")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sTagLine = Mid(sSource, intIndex, intIndex2 - intIndex)
                    End If
                    sTagLine = Replace(sTagLine, "&quot;", """")
                End If
                xmlTagLineField = xmlDoc.CreateElement("Description")
                xmlTagLineField.InnerText = sTagLine
                xmlTitle.AppendChild(xmlTagLineField)


                '-------------------------------------------------------------------
                'Year
                '-------------------------------------------------------------------
                iYear = 1900
                ' IndexOf is zero-based, so > 0 finds the label anywhere after the first
                ' character. The value starts two characters past the next ":" to skip ": ", and
                ' ends at "</h4>"; for example ": 2004</h4>" gives 2004. Text that CInt cannot
                ' read leaves the year at 1900, which is also the value written when the label is
                ' missing.
                If sSource.IndexOf("de production") > 0 Then
                    intIndex = InStr(InStr(sSource, "de production"), sSource, ":") + 2
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "</h4>")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sDescription = Mid(sSource, intIndex, intIndex2 - intIndex)
                        Try
                            iYear = CInt(sDescription)
                        Catch ex As Exception
                            iYear = 1900
                        End Try
                    End If
                End If
                xmlYearField = xmlDoc.CreateElement("ProductionYear")
                xmlYearField.InnerText = iYear.ToString
                xmlTitle.AppendChild(xmlYearField)

                '-------------------------------------------------------------------
                'Release Date
                '-------------------------------------------------------------------
                sReleaseDate = ""
                ' The 16-character marker "<h5>Sorti le <b>" is skipped, and the date runs to
                ' "</b><br />". When the marker is missing, ReleaseDate is written empty.
                If InStr(sSource, "<h5>Sorti le <b>") > 0 Then
                    intIndex = InStr(sSource, "<h5>Sorti le <b>") + 16
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "</b><br />")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sReleaseDate = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                        aryDate = Split(sReleaseDate, "&nbsp;")
                        ' Example: "12&nbsp;Mars&nbsp;2004" becomes "12/03/2004". An unknown
                        ' month name leaves the raw text in place. Fewer than three parts
                        ' throws, and the outer Catch then fails the whole title.
                        If aryDate(1) = "Janvier" Then
                            sReleaseDate = aryDate(0) + "/01/" + aryDate(2)
                        ElseIf aryDate(1) = "Février" Then
                            sReleaseDate = aryDate(0) + "/02/" + aryDate(2)
                        ElseIf aryDate(1) = "Mars" Then
                            sReleaseDate = aryDate(0) + "/03/" + aryDate(2)
                        ElseIf aryDate(1) = "Avril" Then
                            sReleaseDate = aryDate(0) + "/04/" + aryDate(2)
                        ElseIf aryDate(1) = "Mai" Then
                            sReleaseDate = aryDate(0) + "/05/" + aryDate(2)
                        ElseIf aryDate(1) = "Juin" Then
                            sReleaseDate = aryDate(0) + "/06/" + aryDate(2)
                        ElseIf aryDate(1) = "Juillet" Then
                            sReleaseDate = aryDate(0) + "/07/" + aryDate(2)
                        ElseIf aryDate(1) = "Août" Then
                            sReleaseDate = aryDate(0) + "/08/" + aryDate(2)
                        ElseIf aryDate(1) = "Septembre" Then
                            sReleaseDate = aryDate(0) + "/09/" + aryDate(2)
                        ElseIf aryDate(1) = "Octobre" Then
                            sReleaseDate = aryDate(0) + "/10/" + aryDate(2)
                        ElseIf aryDate(1) = "Novembre" Then
                            sReleaseDate = aryDate(0) + "/11/" + aryDate(2)
                        ElseIf aryDate(1) = "Décembre" Then
                            sReleaseDate = aryDate(0) + "/12/" + aryDate(2)
                        End If
                    End If
                End If
                xmlReleaseDateField = xmlDoc.CreateElement("ReleaseDate")
                xmlReleaseDateField.InnerText = sReleaseDate
                xmlTitle.AppendChild(xmlReleaseDateField)

                '-------------------------------------------------------------------
                'Runningtime
                '-------------------------------------------------------------------
                If InStr(sSource, "<h4>Dur") > 0 Then
                    intIndex = InStr(sSource, "<h4>Dur") + 11
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "</h4>")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sRunningTime = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                    End If

                    ' Total minutes come from text of the form hours "h" minutes "min". For
                    ' example "1h 45min" splits on "h" into "1" and " 45min", the "min" split
                    ' leaves "45", and the result is 1*60+45 = 105. A value of "2h." gives 120.
                    ' Text without an "h" after its first character gives 0, and a part CDbl
                    ' cannot read throws and fails the whole title.
                    If sRunningTime.IndexOf("h") > 0 Then
                        aryRunningTimeParts = Split(sRunningTime, "h")
                        sHour = Trim(aryRunningTimeParts(0))
                        sMinutes = Trim(aryRunningTimeParts(1))
                        If sMinutes = "." Then
                            sRunningTime = CStr(CDbl(sHour) * 60)
                        Else
                            aryRunningTimeSubParts = Split(aryRunningTimeParts(1), "min")
                            sMinutes = Trim(aryRunningTimeSubParts(0))
                            sRunningTime = CStr(CDbl(sHour) * 60 + CDbl(sMinutes))
                        End If
                    Else
                        sRunningTime = CStr(0)
                    End If

                    xmlRunningTimeField = xmlDoc.CreateElement("RunningTime")
                    xmlRunningTimeField.InnerText = sRunningTime
                    xmlTitle.AppendChild(xmlRunningTimeField)
                End If

                '-------------------------------------------------------------------
                'rating
                '-------------------------------------------------------------------
                sRating = ""

                ' The site rating is read only when "Spectateurs" appears on the page. The number
                ' follows "etoile_" (7 characters) in the first star image name after the image
                ' marker, and runs up to ".gif".
                If InStr(sSource, "Spectateurs") > 0 Then
                    intIndex = InStr(InStr(sSource, "<img src=""http://a69.g.akamai.net/"), sSource, "etoile_") + 7
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, ".gif")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sRating = Mid(sSource, intIndex, intIndex2 - intIndex)
                        ' The dot is swapped for the current culture's currency decimal separator,
                        ' so CDbl reads "3.5" the same way under a comma-decimal culture. The star
                        ' value is then mapped as stars*2+2: 3.5 gives 9, 4 gives 10, and 4.5
                        ' gives 11, which is clamped to 10 below.
                        sRating = Replace(sRating, ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                        sRating = CStr(CDbl(sRating) * 2 + 2)
                    End If
                    Try
                        iRating = CInt(CDbl(sRating))
                    Catch ex As Exception
                        iRating = 0
                    End Try

                    ' Keeps the written rating within 0 to 10; text that still fails to convert
                    ' has already become 0.
                    If iRating < 0 Then
                        iRating = 0
                    ElseIf iRating > 10 Then
                        iRating = 10
                    End If
                    xmlRatingField = xmlDoc.CreateElement("Rating")
                    xmlRatingField.InnerText = iRating.ToString
                    xmlTitle.AppendChild(xmlRatingField)
                End If

                '-------------------------------------------------------------------
                'Rating
                '-------------------------------------------------------------------
                sUserRating = "0"
                ' PersonalRating and RatingBase are always written as "0", because no user rating
                ' is read from the page.
                xmlUserRatingField = xmlDoc.CreateElement("PersonalRating")
                xmlUserRatingField.InnerText = sUserRating
                xmlTitle.AppendChild(xmlUserRatingField)

                '-------------------------------------------------------------------
                'RatingBase
                '-------------------------------------------------------------------
                xmlORatingField = xmlDoc.CreateElement("RatingBase")
                xmlORatingField.InnerText = "0"
                xmlTitle.AppendChild(xmlORatingField)

                '-------------------------------------------------------------------
                'Genre
                '-------------------------------------------------------------------
                xmlGenresField = xmlDoc.CreateElement("Genres")
                Dim aryList As New System.Collections.ArrayList(aryGenres)
                intIndex = 1
                ' Only the first genre link after the genre label is read, from the ">" that ends
                ' its anchor tag to "</a>".
                If InStr(intIndex, sSource, "<h4>Genre : ") > 0 Then
                    intIndex = InStr(InStr(intIndex, sSource, "<a href=""/film/alaffiche_genre_gen_genre"), sSource, ">") + 1
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "</a>")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sGenre = Mid(sSource, intIndex, intIndex2 - intIndex)

                        ' An exact, case-sensitive match against aryGenres is required; an
                        ' unlisted label leaves Genres empty.
                        If aryList.Contains(sGenre) Then
                            xmlGenre = xmlDoc.CreateElement("Genre")
                            xmlGenre.InnerText = TranslateToUSGenres(sGenre)
                            xmlGenresField.AppendChild(xmlGenre)
                        End If
                    End If
                End If
                ' Genres is appended even when it is empty, so the element is always present.
                xmlTitle.AppendChild(xmlGenresField)


                '-------------------------------------------------------------------
                'Director
                '-------------------------------------------------------------------
                xmlDirectorsField = xmlDoc.CreateElement("Persons")
                ' Only one director is read. The name comes from the first "link1" anchor, after
                ' its target attribute and up to "</a>"; the identifier comes from the first
                ' "link1" href.
                If InStr(sSource, "<h4>R") > 0 Then
                    sDirector = ""
                    sDirectorId = ""

                    intIndex = InStr(InStr(InStr(sSource, "<a class=""link1"""), sSource, "target=") + 1, sSource, ">") + 1
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, "</a>")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sDirector = Mid(sSource, intIndex, intIndex2 - intIndex)

                        ' "gen_cpersonne" is 13 characters long, so +14 also skips the following
                        ' "=", and the identifier runs to ".html". Keeping only the text after the
                        ' last "=" drops any prefix; "12345" stays "12345" because InStrRev
                        ' returns 0 and Right keeps the whole string.
                        intIndex = InStr(InStr(sSource, "<a class=""link1"" href="""), sSource, "gen_cpersonne") + 14
                        If intIndex > 0 Then
                            intIndex2 = InStr(intIndex, sSource, ".html")
                        Else
                            intIndex2 = 0
                        End If
                        If intIndex > 0 Then
                            sDirectorId = Mid(sSource, intIndex, intIndex2 - intIndex)
                            sDirectorId = Right(sDirectorId, Len(sDirectorId) - InStrRev(sDirectorId, "=", -1))

                            ' A director without an identifier is dropped, even when a name was
                            ' found.
                            If Not sDirectorId = "" Then
                                xmlPerson = xmlDoc.CreateElement("Person")
                                SetNodeAttribute(xmlPerson, "Name", sDirector)
                                SetNodeAttribute(xmlPerson, "Identifier", sDirectorId)
                                SetNodeAttribute(xmlPerson, "Role", "Director")
                                xmlDirectorsField.AppendChild(xmlPerson)
                            End If
                        End If
                    End If
                End If

                Try
                    strCurrentProcessDescription = "Téléchargement du casting"
                    ' Casting page download. On failure the whole title is abandoned and Nothing
                    ' is returned, discarding the fields already parsed.
                    sCastingSource = DownloadWebDataString("http://www.allocine.fr/film/casting_gen_cfilm=" + strIdentifier + ".html")
                Catch ex As Exception
                    strCurrentProcessDescription = "Téléchargement échoué"
                    bolProcessCompleted = True
                    Return Nothing
                End Try
                intCurrentProcessNumber = 2

                If sCastingSource <> "<html>" Then
                    Try
                        tempIndex = 0
                        Dim bolFlop As Boolean = False
                        Dim sTempCharacter As String
                        Dim xmlCharacter As System.Xml.XmlNode
                        Dim sTempActorId As String
                        Dim sTempActor As String
                        Dim intIndexL As Integer = 0

                        ' The actor list starts at the first "acteur(s)" in a lower-cased copy of
                        ' the page, so the label matches in any letter case. Without the label,
                        ' intIndexL stays 0 and the loop never runs.
                        If InStr(LCase(sCastingSource), "acteur(s)") > 0 Then
                            intIndexL = InStr(LCase(sCastingSource), "acteur(s)")
                        End If

                        Dim intIndexStopper As Integer = 0

                        ' Each pass reads one cast row, starting at intIndexL: first the role text
                        ' in the next h5 element, then the person identifier and the name.
                        ' intIndexStopper counts the rows handled and ends the loop at 30. An
                        ' empty role, or the role "Scénariste", sets it straight to 30, so the
                        ' loop stops at that row without adding it.
                        While Not bolFlop And tempIndex < 100 And intIndexL > 0
                            intIndex = InStr(intIndexL, sCastingSource, "<h5>") + 4
                            If intIndex > 0 Then
                                intIndex2 = InStr(intIndex, sCastingSource, "</h5>")
                            Else
                                intIndex2 = 0
                            End If
                            If intIndex > 0 Then
                                sTempCharacter = Mid(sCastingSource, intIndex, intIndex2 - intIndex)
                                sTempCharacter = StripeString(sTempCharacter)
                                If sTempCharacter = "" Then
                                    intIndexStopper = 30
                                End If
                                ' The cell marker is 78 characters long, and +107 moves 29
                                ' characters further. The identifier runs from there to the next
                                ' ".html", keeping only what follows its last "=".
                                intIndex = InStr(intIndexL, sCastingSource, "<td width=""50%"" valign=""center"" style=""padding:2 0 2 0""><h5><a href=""/personne") + 107
                                If intIndex > 0 Then
                                    intIndex2 = InStr(intIndex, sCastingSource, ".html")
                                Else
                                    intIndex2 = 0
                                End If
                                If sTempCharacter = "Scénariste" Then
                                    intIndexStopper = 30
                                End If

                                If intIndex > 0 Then
                                    If intIndexStopper < 30 Then
                                        sTempActorId = Mid(sCastingSource, intIndex, intIndex2 - intIndex)
                                        sTempActorId = Right(sTempActorId, Len(sTempActorId) - InStrRev(sTempActorId, "=", -1))
                                        If Not sTempActorId = "" Then
                                            ' A row is taken only if a "link1" anchor follows the
                                            ' identifier. The name runs from 14 characters past
                                            ' that anchor, which skips the 13-character attribute
                                            ' plus ">", up to "</h5></td>". The uncredited suffix,
                                            ' "</a>" and &nbsp; are then cleaned out of the name.
                                            If InStr(intIndex, sCastingSource, "class=""link1""") Then
                                                intIndex = InStr(intIndexL, sCastingSource, "class=""link1""") + 14
                                                If intIndex > 0 Then
                                                    intIndex2 = InStr(intIndex, sCastingSource, "</h5></td>")
                                                Else
                                                    intIndex2 = 0
                                                End If
                                                If intIndex > 0 Then
                                                    sTempActor = Mid(sCastingSource, intIndex, intIndex2 - intIndex)
                                                    sTempActor = Replace(sTempActor, "</a><h5><i> (non crdit)</i></h5>", "")
                                                    sTempActor = Replace(sTempActor, "</a>", "")
                                                    sTempActor = Replace(sTempActor, "&nbsp;", " ")
                                                    ' Each actor becomes a Person with Role "Actor" and
                                                    ' a Character child holding the role text, placed in
                                                    ' the same Persons element as the director.
                                                    xmlActor = xmlDoc.CreateElement("Person")
                                                    SetNodeAttribute(xmlActor, "Name", sTempActor)
                                                    SetNodeAttribute(xmlActor, "Identifier", sTempActorId)
                                                    SetNodeAttribute(xmlActor, "Role", "Actor")

                                                    xmlCharacter = xmlDoc.CreateElement("Character")
                                                    xmlCharacter.InnerText = sTempCharacter
                                                    xmlActor.AppendChild(xmlCharacter)

                                                    xmlDirectorsField.AppendChild(xmlActor)
                                                End If
                                            End If
                                        End If
                                        intIndexStopper = intIndexStopper + 1
                                    Else
                                        bolFlop = True
                                    End If
                                End If
                            End If
                            ' The next pass starts where this row's last search ended. If that
                            ' search found nothing, intIndex2 is 0 and the loop ends.
                            intIndexL = intIndex2
                        End While
                    Catch ex As Exception
                        strCurrentProcessDescription = "Download failed."
                        bolProcessCompleted = True
                        Return Nothing
                    End Try
                End If

                xmlTitle.AppendChild(xmlDirectorsField)

                '-------------------------------------------------------------------
                'Trailers
                '-------------------------------------------------------------------
                xmlTrailersField = xmlDoc.CreateElement("Trailers")
                ' Trailers is always written empty.
                xmlTitle.AppendChild(xmlTrailersField)

                '-------------------------------------------------------------------
                'Images
                '-------------------------------------------------------------------
                xmlImagesField = xmlDoc.CreateElement("Images")
                xmlTitle.AppendChild(xmlImagesField)
                sImage = ""
                Try
                    strCurrentProcessDescription = "Téléchargement de la pochette"
                    ' Gallery page download. Unlike a failure of the poster image itself, a
                    ' failure here abandons the whole title.
                    sImageSource = DownloadWebDataString("http://www.allocine.fr/film/galerie_gen_cfilm=" + strIdentifier + ".html")
                Catch ex As Exception
                    strCurrentProcessDescription = "Téléchargement échoué"
                    bolProcessCompleted = True
                    Return Nothing
                End Try
                ' The poster URL comes from the gallery page when its centered cell exists; the
                ' URL runs up to ".jpg", which is then added back. Otherwise it comes from a cell
                ' on the film page and runs to the next quote. If neither marker is found, no
                ' image is written.
                If InStr(sImageSource, "<td  align=""center"" colspan=""2"">") > 0 Then
                    intIndex = InStr(sImageSource, "<td  align=""center"" colspan=""2"">") + 49
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sImageSource, ".jpg")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sImage = Trim(Mid(sImageSource, intIndex, intIndex2 - intIndex))
                        sImage = sImage + ".jpg"
                    End If
                ElseIf InStr(sSource, "<td valign=""top"" style=""padding:0 0 5 0"" width=""100%"">") > 0 Then
                    intIndex = InStr(sSource, "<td valign=""top"" style=""padding:0 0 5 0"" width=""100%"">") + 64
                    If intIndex > 0 Then
                        intIndex2 = InStr(intIndex, sSource, """")
                    Else
                        intIndex2 = 0
                    End If
                    If intIndex > 0 Then
                        sImage = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                    End If
                End If

                If sImage = "" Then
                    'Nothing to do - continue without a poster
                Else
                    Try
                        ' The poster is fetched as a stream, re-encoded as JPEG under a new GUID
                        ' name in the temporary folder, and its path is recorded in aryFiles. Any
                        ' failure here only changes the description, and the title is still
                        ' returned.
                        FileStreams = DownloadWebDataStream(sImage)
                        If FileStreams Is Nothing Then
                            strCurrentProcessDescription = "Download image failed."
                            'Continue without the image
                        Else
                            Dim posterImage As System.Drawing.Image = System.Drawing.Image.FromStream(FileStreams)

                            Dim sGuidName As String = System.Guid.NewGuid.ToString()
                            ' A new GUID for each image keeps file names from colliding across
                            ' titles and repeated calls.
                            Dim strImageFilename As String = strTemporaryStorage + sGuidName + ".jpg"
                            posterImage.Save(strImageFilename, System.Drawing.Imaging.ImageFormat.Jpeg)
                            posterImage.Dispose()

                            aryFiles.Add(strImageFilename)

                            xmlImage = xmlDoc.CreateElement("Image")
                            SetNodeAttribute(xmlImage, "Type", "FrontCover")
                            xmlLocation = xmlDoc.CreateElement("Location")
                            xmlLocation.InnerText = strImageFilename
                            xmlImage.AppendChild(xmlLocation)
                            xmlImagesField.AppendChild(xmlImage)
                        End If
                    Catch ex As Exception
                        strCurrentProcessDescription = "Download image failed."
                        'Continue without the poster image
                    Finally
                        ' Closes the response stream returned by DownloadWebDataStream whether the
                        ' image was saved or an exception was caught.
                        If Not FileStreams Is Nothing Then FileStreams.Close()
                    End Try

                End If

            Catch ex As Exception
                strCurrentProcessDescription = "Download failed."
                bolProcessCompleted = True

                Return Nothing
            End Try
        Else
            strCurrentProcessDescription = "Download failed."
            bolProcessCompleted = True
            Return Nothing
        End If
        ' Progress jumps to 7 of 7 once all three pages have been handled.
        intCurrentProcessNumber = 7

        xmlDoc.AppendChild(xmlTitle)

        ' When this identifier is already stored, the new files are added to its existing
        ' list, so one ReleaseTitle call deletes them all. Persons use the same table, so a
        ' person and a film that share an identifier share one list.
        If hshReleaseFileTitles.ContainsKey(strIdentifier) Then
            CType(hshReleaseFileTitles.Item(strIdentifier), System.Collections.ArrayList).AddRange(aryFiles)
        Else
            hshReleaseFileTitles.Add(strIdentifier, aryFiles)
        End If

        strCurrentProcessDescription = "Téléchargement terminé"
        bolProcessCompleted = True

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Deletes every file recorded under strIdentifier and forgets the entry. For an unknown
    ''' identifier the Hashtable gives Nothing, so nothing is deleted and Remove does nothing. Files
    ''' that no longer exist are skipped by the Exists check.
    ''' </summary>
    Public Sub ReleaseTitle(ByVal strIdentifier As String) Implements DataProvider.ReleaseTitle
        Dim sFile As String

        Dim aryFiles As System.Collections.ArrayList = CType(hshReleaseFileTitles.Item(strIdentifier), System.Collections.ArrayList)
        If (Not aryFiles Is Nothing) Then
            For Each sFile In aryFiles
                If System.IO.File.Exists(sFile) = True Then
                    System.IO.File.Delete(sFile)
                End If
            Next
        End If

        hshReleaseFileTitles.Remove(strIdentifier)
    End Sub

    ''' <summary>
    ''' Builds a Person document with Name, Biography and Images from the person page. A download
    ''' failure or any parsing exception returns Nothing, while a missing headshot is tolerated.
    ''' Unlike RetrieveTitle, this method leaves the progress counters and CurrentProcessDescription
    ''' untouched.
    ''' </summary>
    Public Function RetrievePerson(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As System.Xml.XmlDocument Implements DataProvider.RetrievePerson
        Dim aryFiles As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlPerson As System.Xml.XmlNode
        Dim sSource As String = ""

        xmlPerson = xmlDoc.CreateElement("Person")

        Try
            sSource = DownloadWebDataString("http://www.allocine.fr/personne/fichepersonne_gen_cpersonne=" + strIdentifier + ".html")
        Catch ex As Exception
            bolProcessCompleted = True
            Return Nothing
        End Try

        If sSource <> "" Then
            Try
                Dim intIndex As Integer
                Dim intIndex2 As Integer

                Dim xmlTitleField As System.Xml.XmlNode
                Dim xmlImagesField As System.Xml.XmlNode
                Dim xmlImage As System.Xml.XmlNode
                Dim xmlLocation As System.Xml.XmlNode
                Dim xmlBioField As System.Xml.XmlNode
                Dim xmlBio As Object
                Dim sTitle As String
                Dim FileStreams As System.IO.Stream

                Dim sBio As String
                Dim sSourceBio As String

                '-------------------------------------------------------------------
                ' Title
                '-------------------------------------------------------------------
                sTitle = ""
                ' Uses the same <title> extraction as RetrieveTitle, and the result is written as
                ' Name.
                intIndex = InStr(sSource, "<title>") + 7
                If intIndex > 0 Then
                    intIndex2 = InStr(intIndex, sSource, "<")
                Else
                    intIndex2 = 0
                End If
                If intIndex > 0 Then
                    sTitle = Trim(Mid(sSource, intIndex, intIndex2 - intIndex))
                End If
                xmlTitleField = xmlDoc.CreateElement("Name")
                xmlTitleField.InnerText = sTitle
                xmlPerson.AppendChild(xmlTitleField)

                '-------------------------------------------------------------------
                ' Bio
                '-------------------------------------------------------------------
                sSourceBio = ""

                Try
                    ' The biography is read from a second download of the same person page. A
                    ' failure here is swallowed and leaves the biography empty.
                    sSourceBio = DownloadWebDataString("http://www.allocine.fr/personne/fichepersonne_gen_cpersonne=" + strIdentifier + ".html")
                Catch
                End Try

                sBio = ""
                If sSourceBio <> "" Then
                    ' The biography is read only when a "<b>Biographie</b>" heading exists with a
                    ' colspan="2" cell after it. The text is the first justified h4 block after
                    ' the first such cell: the 25-character marker "<div align="justify"><h4>" is
                    ' skipped, and the text runs to "</h4>".
                    If InStr(sSourceBio, "<b>Biographie</b>") Then
                        If InStr(InStr(sSourceBio, "<b>Biographie</b>"), sSourceBio, "<td colspan=""2""") Then
                            intIndex = InStr(InStr(sSourceBio, "<td colspan=""2"""), sSourceBio, "<div align=""justify""><h4>") + 25
                            If intIndex > 0 Then
                                intIndex2 = InStr(intIndex, sSourceBio, "</h4>")
                            Else
                                intIndex2 = 0
                            End If
                            If intIndex > 0 Then
                                sBio = Mid(sSourceBio, intIndex, intIndex2 - intIndex)
                                ' Line breaks become CRLF, closing anchor tags are removed and
                                ' entities are decoded; opening anchor tags are left in the text.
                                sBio = Replace(sBio, "<br>", vbCrLf)
                                sBio = Replace(sBio, "</a>", "")
                                sBio = System.Web.HttpUtility.HtmlDecode(sBio)
                                sBio = Trim(sBio)
                            End If
                        End If
                    End If
                End If
                xmlBioField = xmlDoc.CreateElement("Biography")
                ' A CDATA section keeps the multi-line text unchanged inside the XML.
                xmlBio = xmlDoc.CreateCDataSection(sBio)
                xmlBioField.AppendChild(xmlBio)
                xmlPerson.AppendChild(xmlBioField)

                '-------------------------------------------------------------------
                'Images
                '-------------------------------------------------------------------
                xmlImagesField = xmlDoc.CreateElement("Images")
                ' The headshot URL is the src of the first img tag after a width="120" attribute.
                ' Adding 10 skips the 9-character "<img src=" and its opening quote, and the URL
                ' runs to the closing quote.
                If InStr(sSource, "<td valign=""top"" style=""padding:0 10 10 0""") Then
                    intIndex = InStr(InStr(sSource, " width=""120"">"), sSource, "<img src=") + 10
                    intIndex2 = InStr(intIndex, sSource, """")
                    Dim sUrl As String = Mid(sSource, intIndex, intIndex2 - intIndex)
                    ' Only URLs ending in "jpg" are downloaded; for a .gif URL the download is
                    ' skipped and Images stays empty.
                    If Mid(sUrl, Len(sUrl) - 2, 3) = "jpg" Then
                        Try
                            FileStreams = DownloadWebDataStream(sUrl)
                            If FileStreams Is Nothing Then
                                'Continue without the image
                            Else
                                Dim posterImage As System.Drawing.Image = System.Drawing.Image.FromStream(FileStreams)
                                Dim sGuidName As String = System.Guid.NewGuid.ToString()
                                Dim strImageFilename As String = strTemporaryStorage + sGuidName + ".jpg"
                                posterImage.Save(strImageFilename, System.Drawing.Imaging.ImageFormat.Jpeg)
                                posterImage.Dispose()
                                aryFiles.Add(strImageFilename)

                                xmlImage = xmlDoc.CreateElement("Image")
                                SetNodeAttribute(xmlImage, "Type", "Headshot")
                                xmlLocation = xmlDoc.CreateElement("Location")
                                xmlLocation.InnerText = strImageFilename
                                xmlImage.AppendChild(xmlLocation)
                                xmlImagesField.AppendChild(xmlImage)
                            End If
                        Catch ex As Exception
                            'Continue without the poster image
                        Finally
                            If Not FileStreams Is Nothing Then FileStreams.Close()
                        End Try
                    End If
                End If
                xmlPerson.AppendChild(xmlImagesField)

            Catch ex As Exception
                bolProcessCompleted = True

                Return Nothing
            End Try
        Else
            bolProcessCompleted = True
            Return Nothing
        End If

        xmlDoc.AppendChild(xmlPerson)

        ' Recorded the same way as in RetrieveTitle, so ReleasePerson can delete the headshot.
        If hshReleaseFileTitles.ContainsKey(strIdentifier) Then
            CType(hshReleaseFileTitles.Item(strIdentifier), System.Collections.ArrayList).AddRange(aryFiles)
        Else
            hshReleaseFileTitles.Add(strIdentifier, aryFiles)
        End If

        bolProcessCompleted = True

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Performs the same steps as ReleaseTitle on the shared table, so either method deletes the
    ''' files recorded under an identifier by either retrieval.
    ''' </summary>
    Public Sub ReleasePerson(ByVal strIdentifier As String) Implements DataProvider.ReleasePerson
        Dim sFile As String

        Dim aryFiles As System.Collections.ArrayList = CType(hshReleaseFileTitles.Item(strIdentifier), System.Collections.ArrayList)
        If (Not aryFiles Is Nothing) Then
            For Each sFile In aryFiles
                If System.IO.File.Exists(sFile) = True Then
                    System.IO.File.Delete(sFile)
                End If
            Next
        End If

        hshReleaseFileTitles.Remove(strIdentifier)
    End Sub
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Maps an accepted genre label to an English genre name by substring tests in a fixed order.
    ''' Labels that contain "Comédie" are tested longest first, so "Comédie dramatique" gives
    ''' "Drama" and "Comédie musicale" gives "Musical" before the plain "Comédie" test can give
    ''' "Comedy". "Dessin animé" and "Animation" both give "Animation". Labels without a branch,
    ''' such as "Action", "Karaté" or "Court métrage", fall through to "Other".
    ''' </summary>
    Private Function TranslateToUSGenres(ByVal Genre As String) As String
        If Genre.IndexOf("Documentaire") > -1 Then
            Return "Documentary"
        ElseIf Genre.IndexOf("Aventure") > -1 Then
            Return "Adventure"
        ElseIf Genre.IndexOf("Science fiction") > -1 Then
            Return "Science-Fiction"
        ElseIf Genre.IndexOf("Fantastique") > -1 Then
            Return "Mystery"
        ElseIf Genre.IndexOf("Policier") > -1 Then
            Return "Crime"
        ElseIf Genre.IndexOf("Thriller") > -1 Then
            Return "Suspense/Thriller"
        ElseIf Genre.IndexOf("Comédie musicale") > -1 Then
            Return "Musical"
        ElseIf Genre.IndexOf("Comédie dramatique") > -1 Then
            Return "Drama"
        ElseIf Genre.IndexOf("Comédie") > -1 Then
            Return "Comedy"
        ElseIf Genre.IndexOf("Drame") > -1 Then
            Return "Drama"
        ElseIf Genre.IndexOf("Romance") > -1 Then
            Return "Romance"
        ElseIf Genre.IndexOf("Dessin animé") > -1 Then
            Return "Animation"
        ElseIf Genre.IndexOf("Animation") > -1 Then
            Return "Animation"
        ElseIf Genre.IndexOf("Epouvante-horreur") > -1 Then
            Return "Horror"
        ElseIf Genre.IndexOf("Guerre") > -1 Then
            Return "War"
        ElseIf Genre.IndexOf("Historique") > -1 Then
            Return "Other"
        ElseIf Genre.IndexOf("Biographie") > -1 Then
            Return "Other"
        ElseIf Genre.IndexOf("Erotique") > -1 Then
            Return "Adult"
        ElseIf Genre.IndexOf("Western") > -1 Then
            Return "Western"
        Else
            Return "Other"
        End If
    End Function

    ''' <summary>
    ''' Must be set before a retrieval so that saved images land in the intended folder.
    ''' </summary>
    Public WriteOnly Property TemporaryStorage() As String Implements DataProvider.TemporaryStorage
        Set(ByVal Value As String)
            strTemporaryStorage = Value
        End Set
    End Property
    Public ReadOnly Property LastError() As String Implements DataProvider.LastError
        Get
            Return strLastError
        End Get
    End Property

    ''' <summary>
    ''' Decodes HTML entities, removes CRLF pairs and trims the result; for example "Tom &amp;amp;
    ''' Jerry" followed by CRLF and a space gives "Tom &amp; Jerry". A lone LF character is kept.
    ''' </summary>
    Private Function StripeString(ByVal strInputString As String) As String
        Return Trim(Replace(System.Web.HttpUtility.HtmlDecode(strInputString), vbCrLf, ""))
    End Function

    ''' <summary>
    ''' Creates the attribute through the node's own document and sets it with SetNamedItem, which
    ''' replaces any attribute of the same name. When the node is Nothing it does nothing and
    ''' returns False.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef nodCurrent As System.Xml.XmlNode, ByVal strAttributeName As String, ByVal strValue As String) As Boolean

        If Not nodCurrent Is Nothing Then
            Dim xmlAttr As System.Xml.XmlAttribute
            xmlAttr = nodCurrent.OwnerDocument.CreateAttribute(strAttributeName)
            xmlAttr.Value = strValue
            nodCurrent.Attributes.SetNamedItem(xmlAttr)

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fetches a page as text and retries on any error. Each attempt waits up to 10 seconds in
    ''' GetResponse; after a failure it sleeps intWaitTime milliseconds and calls itself with
    ''' intRetryNumber+1. With the defaults there are six attempts, numbered 0 to 5, before a
    ''' generic exception is thrown, so an unreachable server costs up to about 6*10+5*1 = 65
    ''' seconds.
    ''' </summary>
    Private Function DownloadWebDataString(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As String
        Try
            Dim objEncoding As System.Text.Encoding
            Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(strUrl), System.Net.HttpWebRequest)
            objRequest.Timeout = 10000
            Dim objResponse As System.Net.WebResponse = objRequest.GetResponse()
            Dim objReader As System.IO.StreamReader
            Dim objStream As System.IO.Stream = objResponse.GetResponseStream()
            ' The body is decoded with code page 28591, whatever charset the server declares.
            objEncoding = System.Text.Encoding.GetEncoding(28591)
            objReader = New System.IO.StreamReader(objStream, objEncoding)
            If Not objResponse Is Nothing Then
                Dim strData As String = objReader.ReadToEnd()
                objReader.Close()
                objResponse.Close()
                Return strData
            End If
            ' This exception is raised inside the Try, so it is retried like any other failure.
            Dim exNoData As New Exception("Could not load data from URL: " + strUrl)
            Throw exNoData
        Catch ex As Exception
            If intRetryNumber = intRetryTimes Then
                Dim exFailed As New Exception("Could not load data from URL: " + strUrl)
                Throw exFailed
            End If
            System.Threading.Thread.Sleep(intWaitTime)
            Return DownloadWebDataString(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same retry scheme as DownloadWebDataString but returns the open response stream.
    ''' The caller owns that stream and must close it, as both image readers do in their Finally
    ''' blocks.
    ''' </summary>
    Private Function DownloadWebDataStream(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As System.IO.Stream
        Try
            Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(strUrl), System.Net.HttpWebRequest)
            objRequest.Timeout = 10000
            Dim objResponse As System.Net.WebResponse = objRequest.GetResponse()
            If Not objResponse Is Nothing Then
                Return objResponse.GetResponseStream()
            End If
            Dim exNoData As New Exception("Could not load data from URL: " + strUrl)
            Throw exNoData
        Catch ex As Exception
            If intRetryNumber = intRetryTimes Then
                Dim exFailed As New Exception("Could not load data from URL: " + strUrl)
                Throw exFailed
            End If
            System.Threading.Thread.Sleep(intWaitTime)
            Return DownloadWebDataStream(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
        End Try
    End Function
#End Region

End Class
