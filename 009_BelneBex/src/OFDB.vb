' Fetches film data from the OFDb.de web site by downloading HTML pages, pulling fields out with
' regular expressions, and returning them as XML through the DataProvider interface. SearchTitle
' turns a search result page into Title elements that carry numeric identifiers. RetrieveTitle
' takes one of those identifiers and reads the film page, possibly a long description page, and
' then each DVD release page. From these it builds one Title document and saves cover images as
' temporary JPEG files. The files are recorded per identifier so that ReleaseTitle can delete them
' later. Step number, description, completion flag and last error sit in fields that
' SetCurrentProcess writes and the progress properties read.
Option Strict On

Imports System.Collections
Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Public Class OFDB
    Implements DataProvider
    Private mCurrentProcessDescription As String = Nothing
    Private mCurrentProcessNumber As Integer = 0
    ''' <summary>
    ''' Maps a title identifier to the ArrayList of image files saved for it; RetrieveTitle adds or
    ''' extends entries and ReleaseTitle deletes the files and removes the entry.
    ''' </summary>
    Private mFilesPerMovie As New Hashtable
    Private mLastError As String = String.Empty
    Private mProcessCompleted As Boolean = True
    ''' <summary>
    ''' Image files of the retrieval in progress: RetrieveTitle replaces it with a new list,
    ''' AddImageNode appends to it, and ReleaseTitle also reuses this field while deleting.
    ''' </summary>
    Private mTemporaryFiles As ArrayList
    ''' <summary>
    ''' Folder for downloaded images; when unset or empty, RetrieveTitle switches it to the system
    ''' temp path before any image is saved.
    ''' </summary>
    Private mTemporaryStorage As String
    ''' <summary>
    ''' Divisor for ProcessCompletePercentage; RetrieveTitle sets it to one more than the number of
    ''' release pages found.
    ''' </summary>
    Private mTotalProcesses As Integer = 1
    ''' <summary>
    ''' Target genre names; TranslateToUSGenres returns a genre unchanged only when it equals one of
    ''' these exactly, case included.
    ''' </summary>
    Private mUSGenres As New ArrayList("Accessories,Action,Adult,Adventure,Animation,Anime,Classic,Comedy,Crime,Documentary,Drama,Family,Fantasy,Film-Noir,Foreign,Horror,Martial Arts,Music,Musical,Mystery,Romance,Science-Fiction,Short,Special Interest,Sports,Suspense/Thriller,Television,War,Western,Other".Split(","c))

    ReadOnly Property CurrentProcessDescription() As String Implements DataProvider.CurrentProcessDescription
        Get
            Return mCurrentProcessDescription
        End Get
    End Property

    ReadOnly Property LastError() As String Implements DataProvider.LastError
        Get
            Return mLastError
        End Get
    End Property

    Property ProcessCompleted() As Boolean Implements DataProvider.ProcessCompleted
        Get
            Return mProcessCompleted
        End Get
        Set(ByVal Value As Boolean)
            mProcessCompleted = Value
        End Set
    End Property

    ReadOnly Property ProcessCompletePercentage() As Integer Implements DataProvider.ProcessCompletePercentage
        Get
            Try
                ' Example: with three release pages mTotalProcesses is 4, so steps 2, 3 and 4
                ' report 50, 75 and 100. The division gives a Double that CInt rounds, and the
                ' catch returns 0 if the conversion fails.
                Dim intPercentage As Integer = CInt(mCurrentProcessNumber * 100 / mTotalProcesses)
                If intPercentage > 100 Then
                    intPercentage = 100
                End If
                Return intPercentage
            Catch exc As Exception
                Return 0
            End Try
        End Get
    End Property

    ReadOnly Property ProviderDescription() As String Implements DataProvider.ProviderDescription
        Get
            Return "OFDb.de Data Provider v1.00"
        End Get
    End Property

    ReadOnly Property Version() As Double Implements DataProvider.Version
        Get
            Return 1
        End Get
    End Property

    ReadOnly Property ProviderName() As String Implements DataProvider.ProviderName
        Get
            Return "OFDb.de"
        End Get
    End Property

    ReadOnly Property RequiresLogin() As Boolean Implements DataProvider.RequiresLogin
        Get
            Return False
        End Get
    End Property

    ReadOnly Property SupportsDiscIDSearch() As Boolean Implements DataProvider.SupportsDiscIDSearch
        Get
            Return False
        End Get
    End Property

    ReadOnly Property SupportsTitleSearch() As Boolean Implements DataProvider.SupportsTitleSearch
        Get
            Return True
        End Get
    End Property

    ReadOnly Property SupportsUINSearch() As Boolean Implements DataProvider.SupportsUINSearch
        Get
            Return False
        End Get
    End Property

    WriteOnly Property TemporaryStorage() As String Implements DataProvider.TemporaryStorage
        Set(ByVal Value As String)
            mTemporaryStorage = Value
        End Set
    End Property

    Public Sub ReleasePerson(ByVal Identifier As String) Implements DataProvider.ReleasePerson
    End Sub

    ''' <summary>
    ''' Deletes each recorded file that still exists and ignores failures on single files, so the
    ''' rest are still tried. For an unknown identifier the Hashtable yields Nothing, so nothing is
    ''' deleted, and Remove then does nothing.
    ''' </summary>
    Public Sub ReleaseTitle(ByVal Identifier As String) Implements DataProvider.ReleaseTitle
        Try
            mTemporaryFiles = CType(mFilesPerMovie(Identifier), ArrayList)
            If Not mTemporaryFiles Is Nothing Then
                Dim strFilename As String
                For Each strFilename In mTemporaryFiles
                    Try
                        If System.IO.File.Exists(strFilename) Then
                            System.IO.File.Delete(strFilename)
                        End If
                    Catch
                    End Try
                Next
            End If
            mFilesPerMovie.Remove(Identifier)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Always returns Nothing; this provider offers no person data.
    ''' </summary>
    Public Function RetrievePerson(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.RetrievePerson
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, after setting a German status text and LastError, when the film page
    ''' download fails or any exception occurs while parsing. Otherwise returns a document whose
    ''' root Title element holds the fields in the order they are added below.
    ''' </summary>
    Public Function RetrieveTitle(ByVal Identifier As String, Optional ByVal Username As String = Nothing, Optional ByVal Password As String = Nothing) As XmlDocument Implements DataProvider.RetrieveTitle
        Dim nodTitle As XmlNode
        Dim xdoOut As New XmlDocument
        Dim nodImages As XmlNode
        Dim nodPersons As XmlNode
        Dim nodReleaseInfo As XmlNode
        Dim nodRating As XmlNode
        Dim xmlTitle As String
        Dim strTitle As String
        Dim matRelInfo As Match
        Dim matReleases As MatchCollection
        Dim regReleases As Regex
        Dim strDescription As String = String.Empty
        Dim strFirstDate As String = String.Empty
        Dim strLink As String
        Dim strRunningTime As String = String.Empty
        Dim strTitleInfo As String
        Dim blnImage As Boolean = False
        Dim blnBackCover As Boolean = False


        nodTitle = xdoOut.CreateElement("Title")

        ' A fresh list per call, so only this retrieval's images are recorded under Identifier at
        ' the end.
        mTemporaryFiles = New ArrayList
        SetCurrentProcess(0, "Lade Filminfos...", False)
        ' An empty string means every attempt failed, because DownloadWebDataString catches its
        ' own exceptions.
        strTitleInfo = DownloadWebDataString("http://www.ofdb.de/view.php?page=film&fid=" & Identifier)
        If strTitleInfo <> String.Empty Then
            Try
                '1: Parse releases
                regReleases = New Regex("href=""(?<Link>view\.php\?page=fassung&fid=\d{1,6}&vid=\d{1,6})"">(?<Release>DVD:[^<]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                ' Only links whose label begins with DVD: are collected; each one is fetched as a
                ' release page in the loop further down.
                matReleases = regReleases.Matches(strTitleInfo)
                ' One step for analysing the film page plus one per release, so the last release
                ' step reaches 100 percent.
                mTotalProcesses = matReleases.Count + 1

                'Parse data into title node
                SetCurrentProcess(1, "Analysiere Filminfos ...", False)

                ' ParseData returns the decoded, trimmed Data group, or an empty string when
                ' nothing matches, so a missing field becomes an empty element rather than an
                ' error.
                strTitle = ParseData("serif""\s+size=""3""\><b\>(?<Data>[^<]+)", strTitleInfo)
                AddSubNode(nodTitle, "Title", strTitle)
                AddSubNode(nodTitle, "SortTitle", strTitle)
                xmlTitle = ParseData("Originaltitel.*?Daten\x22\x3E\x3Cb\x3E\s*(?<Data>[^\<]+)", strTitleInfo)
                ' Falls back to the display title, so OriginalTitle is filled whenever a title was
                ' found.
                If xmlTitle = String.Empty Then
                    xmlTitle = strTitle
                End If
                AddSubNode(nodTitle, "OriginalTitle", xmlTitle)
                AddSubNode(nodTitle, "TagLine", String.Empty)

                'Get Description
                xmlTitle = ParseData("\<b\>Inhalt:\</b\>(?<Data>[^<]*)", strTitleInfo)
                ' The short text is kept unless the link pattern after the Inhalt label also
                ' matches. In that case GetLongDescription replaces it, and may return "nicht
                ' verfügbar" if the second page fails.
                If xmlTitle <> String.Empty Then
                    strLink = ParseData("\x3Cb\x3EInhalt:\x3C/b\x3E[^\x3C]*\x3Ca\shref=""(?<Data>[^""]*).*?mehr\x5D\x3C/b\x3E", strTitleInfo)
                    If strLink <> String.Empty Then
                        xmlTitle = GetLongDescription(strLink)
                    End If
                Else
                    xmlTitle = "nicht verfügbar"
                End If
                AddSubNode(nodTitle, "Description", xmlTitle)

                ' The greedy .* backtracks to the last year link after the label, not the first;
                ' with no match the year defaults to 1900.
                xmlTitle = ParseData("Erscheinungsjahr.*Kat=Jahr\x26Text=(?<Data>\d\d\d\d)+?", strTitleInfo)
                If xmlTitle = String.Empty Then
                    xmlTitle = "1900"
                End If
                AddSubNode(nodTitle, "ProductionYear", xmlTitle)

                xmlTitle = ParseData("Note:\s(?<Data>\d\.\d{1,2})+?", strTitleInfo)
                If xmlTitle <> String.Empty Then
                    ' The site value uses a dot, and swapping it for the culture's currency
                    ' decimal separator lets CDbl parse it. For example, "7.45" becomes "7,45"
                    ' under a comma culture, then 7.45, which CInt rounds to 7. CInt rounds halves
                    ' to even, so 6.5 gives 6.
                    xmlTitle = xmlTitle.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                    Try
                        xmlTitle = CInt(CDbl(xmlTitle)).ToString
                    Catch
                        xmlTitle = "0"
                    End Try
                Else
                    xmlTitle = "0"
                End If

                AddSubNode(nodTitle, "Rating", xmlTitle)
                AddSubNode(nodTitle, "PersonalRating", "0")
                AddSubNode(nodTitle, "RatingBase", "0")

                xmlTitle = ParseData("Herstellungsland.*?Kat=Land.*?\>(?<Data>[^<]+)", strTitleInfo)
                AddSubNode(nodTitle, "OriginCountry", xmlTitle)

                'Getting genres from www.ofdb.de and converting them to the appropriate US genre list.
                regReleases = New Regex("href=""view.php\?page=genre&Genre=.*?>+?(?<Data>[^<]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' The Genres node is kept in nodReleaseInfo; genres without a translation are
                ' dropped, so the element may stay empty.
                nodReleaseInfo = AddSubNode(nodTitle, "Genres", String.Empty)
                For Each matRelInfo In regReleases.Matches(strTitleInfo)
                    xmlTitle = TranslateToUSGenres(DecodeStr(matRelInfo.Groups("Data").Value))
                    If xmlTitle <> String.Empty Then
                        AddSubNode(nodReleaseInfo, "Genre", xmlTitle)
                    End If
                Next

                'Get movie persons data
                nodPersons = AddSubNode(nodTitle, "Persons", String.Empty)
                ' The lazy .*? stops at the first closing row tag after the label, which limits
                ' each person search to that one table row. Without a match Value is empty and no
                ' Person is added.
                regReleases = New Regex("Regie:.*?</tr>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ParseForPersons(nodPersons, "Director", regReleases.Match(strTitleInfo).Value)
                regReleases = New Regex("Darsteller:.*?</tr>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ParseForPersons(nodPersons, "Actor", regReleases.Match(strTitleInfo).Value)

                'Initialising sub elements
                AddSubNode(nodTitle, "Trailers", String.Empty)

                ' A Nothing string compares equal to String.Empty in VB, so an unset
                ' TemporaryStorage also falls back to the temp path.
                If mTemporaryStorage = String.Empty Then
                    mTemporaryStorage = System.IO.Path.GetTempPath()
                End If
                nodImages = AddSubNode(nodTitle, "Images", String.Empty)
                'Getting front image
                xmlTitle = ParseData("img\ssrc=""(?<Data>images/film/[^""]+)", strTitleInfo)
                ' The film page image is preferred. blnImage records success, so the release loop
                ' looks for a front cover only when this one was missing or failed.
                If xmlTitle <> String.Empty Then
                    blnImage = AddImageNode(nodImages, xmlTitle, "FrontCover")
                End If

                For Each matRelInfo In matReleases
                    'Load release
                    mCurrentProcessNumber += 1
                    SetCurrentProcess(mCurrentProcessNumber, "Release: " & matRelInfo.Groups("Release").Value, False)

                    strTitleInfo = DownloadWebDataString("http://www.ofdb.de/" & matRelInfo.Groups("Link").Value)
                    ' A release page that cannot be downloaded is skipped without failing the
                    ' whole title.
                    If strTitleInfo <> String.Empty Then

                        'Get MPAA release
                        If strDescription = String.Empty Then
                            ' The rating comes from the first release page that has rating text;
                            ' later pages are not consulted for it.
                            xmlTitle = ParseData("Freigabe:.*?\<b\>(?<Data>[^<]+)", strTitleInfo)
                            If xmlTitle <> String.Empty Then
                                strDescription = TranslateToMPAA(xmlTitle)
                            End If
                        End If

                        ' Keeps the earliest valid date across all releases. IsDate and CDate
                        ' parse with the current culture, and text that is not a date is ignored.
                        xmlTitle = ParseData("V&Ouml;-Termin:.*?\<b\>(?<Data>[^<]+)", strTitleInfo)
                        If IsDate(xmlTitle) Then
                            If strFirstDate = String.Empty Then
                                strFirstDate = xmlTitle
                            Else
                                If CDate(xmlTitle) < CDate(strFirstDate) Then
                                    strFirstDate = xmlTitle
                                End If
                            End If
                        End If

                        ' Takes the first two- or three-digit number after the label, from the
                        ' first release page that has one.
                        If strRunningTime = "" Then
                            strRunningTime = ParseData("Laufzeit:.*?(?<Data>\d{2,3})", strTitleInfo)
                        End If

                        'Get front cover image
                        If blnImage = False Then
                            ' The front pattern includes _f in the file name. Searching stops
                            ' after the first image that is saved successfully.
                            xmlTitle = ParseData("img\ssrc=""(?<Data>images/fassung.*?_f\x2E[^""]+)", strTitleInfo)
                            If xmlTitle <> String.Empty Then
                                blnImage = AddImageNode(nodImages, xmlTitle, "FrontCover")
                            End If
                        End If

                        'Get back cover image
                        If blnBackCover = False Then
                            ' Same as the front cover, but with the back pattern that includes _b.
                            xmlTitle = ParseData("img\ssrc=""(?<Data>images/fassung.*?_b\x2E[^""]+)", strTitleInfo)
                            If xmlTitle <> String.Empty Then
                                blnBackCover = AddImageNode(nodImages, xmlTitle, "BackCover")
                            End If
                        End If

                    End If
                Next

                ' ReleaseDate stays empty when no release had a parsable date; MPAARating's Value
                ' is likewise empty when no rating text was found.
                AddSubNode(nodTitle, "ReleaseDate", strFirstDate)

                nodRating = AddSubNode(nodTitle, "MPAARating", String.Empty)
                AddSubNode(nodRating, "Value", strDescription)
                AddSubNode(nodRating, "Description", String.Empty)

                If strRunningTime = String.Empty Then strRunningTime = "0"
                AddSubNode(nodTitle, "RunningTime", strRunningTime)
            Catch Exc As Exception 'Parsing failed
                ' The exception text is discarded; callers only see this generic message in
                ' LastError.
                SetCurrentProcess(0, "Fehler beim Laden der Infos", True, "unbekannter Fehler")
                Return Nothing
            End Try
        Else 'Download failed
            SetCurrentProcess(0, "Fehler beim Laden der Infos", True, "Keine Verbindung zu OFDb.de")
            Return Nothing
        End If

        'Output data
        xdoOut.AppendChild(nodTitle)
        ' A title retrieved again before its release adds its files to the listed ones, so one
        ' ReleaseTitle deletes them all.
        If mFilesPerMovie.ContainsKey(Identifier) Then
            CType(mFilesPerMovie(Identifier), ArrayList).AddRange(mTemporaryFiles)
        Else
            mFilesPerMovie.Add(Identifier, mTemporaryFiles)
        End If
        ' mCurrentProcessNumber now equals mTotalProcesses, so the percentage reads 100 alongside
        ' the completion flag.
        SetCurrentProcess(mCurrentProcessNumber, "Download beendet", True)
        Return xdoOut
    End Function

    ''' <summary>
    ''' Always returns Nothing, in line with SupportsDiscIDSearch returning False.
    ''' </summary>
    Public Function SearchDiscID(ByVal intId As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.SearchDiscID
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a Titles document even when the download yields nothing, only empty; Nothing comes
    ''' back only if an exception escapes the download call.
    ''' </summary>
    Public Function SearchTitle(ByVal Title As String, Optional ByVal Username As String = Nothing, Optional ByVal Password As String = Nothing) As XmlDocument Implements DataProvider.SearchTitle
        Dim xdoOut As New XmlDocument
        Dim nodTitle As XmlNode
        Dim nodTitles As XmlNode
        Dim regTitle As Regex
        Dim strContent As String
        Dim mat As Match

        Dim objWebClient As New WebClient
        SetCurrentProcess(0, "Suche nach " & Title, False)

        'Initialise headers
        nodTitles = xdoOut.CreateElement("Titles")
        xdoOut.AppendChild(nodTitles)

        Try
            strContent = DownloadWebDataString("http://www.ofdb.de/view.php?page=suchergebnis&Kat=DTitel&SText=" & HTTPEncode(Title))
        Catch exc As Exception
            SetCurrentProcess(0, "Fehler bei Suche nach  " & Title, True, "SearchTitle Exception: " & exc.Message)
            Return Nothing
        End Try
        If strContent <> String.Empty Then
            ' Each result link carries the numeric film id that RetrieveTitle later takes as
            ' Identifier; the lazy Title group keeps only the text before the first stop marker.
            regTitle = New Regex("\x3Ca\shref\x3D\x27view\x2Ephp\x3Fpage\x3Dfilm\x26fid\x3D(?<ID>\d+)\x27\x3E(?<Title>.*?)\x3Cfont?", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            'Process search results
            For Each mat In regTitle.Matches(strContent)
                nodTitle = xdoOut.CreateElement("Title")
                ' The title text is entity-decoded and trimmed before it becomes the name
                ' attribute.
                SetNodeAttribute(nodTitle, "name", DecodeStr(mat.Groups("Title").Value))
                SetNodeAttribute(nodTitle, "identifier", mat.Groups("ID").Value)
                nodTitles.AppendChild(nodTitle)
            Next
            SetCurrentProcess(1, "Suche nach " & Title, True)
        Else
            SetCurrentProcess(1, "Keine Verbindung zu OFDB.de", True)
        End If
        Return xdoOut
    End Function

    ''' <summary>
    ''' Always returns Nothing, in line with SupportsUINSearch returning False.
    ''' </summary>
    Public Function SearchUIN(ByVal intUin As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.SearchUIN
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads the image and re-encodes it as JPEG under a new GUID file name in
    ''' mTemporaryStorage. The file is registered in mTemporaryFiles so ReleaseTitle can delete it.
    ''' Returns True only once the file exists and an Image element with a Type attribute and
    ''' Location child has been added.
    ''' </summary>
    Private Function AddImageNode(ByVal ParentNode As XmlNode, ByVal ImagePath As String, ByVal CoverType As String) As Boolean
        Try
            Dim strFilename As String = IO.Path.Combine(mTemporaryStorage, Guid.NewGuid.ToString & ".jpg")
            Using stmImage As IO.Stream = DownloadWebDataStream("http://www.ofdb.de/" & ImagePath, 5, 1000)
                Using objImage As Image = Image.FromStream(stmImage)
                    objImage.Save(strFilename, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
            If IO.File.Exists(strFilename) Then
                mTemporaryFiles.Add(strFilename)
                Dim nodImage As XmlNode = AddSubNode(ParentNode, "Image", String.Empty)
                SetNodeAttribute(nodImage, "Type", CoverType)
                AddSubNode(nodImage, "Location", strFilename)
                Return True
            End If
            Return False
        Catch exc As Exception
            ' Failures such as exhausted retries in DownloadWebDataStream or unreadable image data
            ' end up in LastError and return False, which lets RetrieveTitle try another page's
            ' image.
            mLastError = "Download image failed: " & ImagePath
            Return False
        End Try
    End Function

    Private Function AddSubNode(ByVal ParentNode As XmlNode, ByVal SubNodeTitle As String, ByVal Value As String) As XmlNode
        ' The element is created from the parent's own document so it can be appended; InnerText
        ' escapes markup characters in Value.
        Dim objNode As XmlNode = ParentNode.OwnerDocument.CreateElement(SubNodeTitle)
        objNode.InnerText = Value
        ParentNode.AppendChild(objNode)
        Return objNode
    End Function

    Private Function DecodeStr(ByVal Input As String) As String
        ' Entities are decoded before trimming, e.g. " Kom&ouml;die " becomes "Komödie".
        Return HttpUtility.HtmlDecode(Input).Trim
    End Function

    Private Function ParseData(ByVal Expression As String, ByVal Content As String) As String
        Dim regPattern As Regex
        Dim matMatches As Match

        Try
            ' Every pattern uses IgnoreCase and Singleline, so '.' also crosses line breaks in the
            ' page. An invalid pattern lands in the catch and yields an empty string, the same as
            ' a miss.
            regPattern = New Regex(Expression, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            matMatches = regPattern.Match(Content)
            If matMatches.Success Then
                Return (DecodeStr(matMatches.Groups("Data").Value))
            Else
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Retries until a non-empty body arrives or the attempt count passes MaxRetries; with the
    ''' default 5, attempts 1 to 6 are made. It sleeps WaitTime only after an exception, so a
    ''' successful but empty response is retried at once. Returns an empty string when every attempt
    ''' fails.
    ''' </summary>
    Private Function DownloadWebDataString(ByVal Url As String, Optional ByVal MaxRetries As Integer = 5, Optional ByVal WaitTime As Integer = 1000) As String
        Dim intRetryNumber As Integer = 0
        Dim objRequest As WebRequest
        Dim strOutput As String = String.Empty
        Dim stmRead As System.IO.StreamReader

        Do
            Try
                intRetryNumber += 1

                objRequest = HttpWebRequest.Create(Url)
                objRequest.Timeout = 10000

                Using objResponse As WebResponse = objRequest.GetResponse
                    ' Encoding.Default decodes with the system's ANSI code page.
                    stmRead = New System.IO.StreamReader(objResponse.GetResponseStream, System.Text.Encoding.Default)
                    strOutput = stmRead.ReadToEnd
                    stmRead.Close()
                End Using
            Catch
                Threading.Thread.Sleep(WaitTime)
            End Try
        Loop Until strOutput <> String.Empty Or intRetryNumber > MaxRetries

        Return strOutput
    End Function

    ''' <summary>
    ''' Fetches the long description page and takes the text after the first line break that follows
    ''' the "Inhaltsangabe von" author link. Any failure returns "nicht verfügbar". It also resets
    ''' the progress step to 1.
    ''' </summary>
    Private Function GetLongDescription(ByVal DescriptionLink As String) As String
        Dim strContent As String
        Dim regDescription As Regex
        Dim matData As Match

        SetCurrentProcess(1, "Lade Inhaltsangabe ...", False)
        strContent = DownloadWebDataString("http://www.ofdb.de/" & DescriptionLink)
        If strContent <> String.Empty Then
            regDescription = New Regex("Inhaltsangabe\svon.*?a\>.*?\<br\>(?<Data>[^<]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            matData = regDescription.Match(strContent)
            If matData.Success Then
                Return DecodeStr(matData.Groups("Data").Value)
            Else
                Return "nicht verfügbar"
            End If
        Else
            Return "nicht verfügbar"
        End If
    End Function

    ''' <summary>
    ''' Adds one Person element per name link in Content, with Name, Identifier and Role attributes.
    ''' The ID group is stored raw, not decoded, and links whose text decodes to empty are skipped.
    ''' </summary>
    Private Sub ParseForPersons(ByVal ParentNode As XmlNode, ByVal Role As String, ByVal Content As String)
        Dim nodPerson As XmlNode
        Dim regPerson As Regex
        Dim strName As String
        Dim matPerson As Match

        regPerson = New Regex("href=""view.php\?page=liste&Name=(?<ID>[^""]+).*?>(?<Name>[^<]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each matPerson In regPerson.Matches(Content)
            strName = DecodeStr(matPerson.Groups("Name").Value)

            If strName <> String.Empty Then
                nodPerson = AddSubNode(ParentNode, "Person", String.Empty)

                SetNodeAttribute(nodPerson, "Name", strName)
                SetNodeAttribute(nodPerson, "Identifier", matPerson.Groups("ID").Value)
                SetNodeAttribute(nodPerson, "Role", Role)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A blank ErrorMsg leaves mLastError untouched, so an earlier error stays readable after later
    ''' successful steps.
    ''' </summary>
    Private Sub SetCurrentProcess(ByVal TaskID As Integer, ByVal TaskDescription As String, ByVal Completed As Boolean, Optional ByVal ErrorMsg As String = "")
        mCurrentProcessNumber = TaskID
        mCurrentProcessDescription = TaskDescription
        mProcessCompleted = Completed
        If ErrorMsg <> String.Empty Then mLastError = ErrorMsg
    End Sub

    ''' <summary>
    ''' Upper-casing makes the match case-insensitive, so "FSK o.A." matches "FSK O.A.". Both 12 and
    ''' 14 map to PG-13, and any unlisted text, other spacing included, gives "Unrated".
    ''' </summary>
    Private Function TranslateToMPAA(ByVal FSKRating As String) As String
        Select Case FSKRating.ToUpper
            Case "FSK 18"
                Return "NC-17"
            Case "FSK 16"
                Return "R"
            Case "FSK 14"
                Return "PG-13"
            Case "FSK 12"
                Return "PG-13"
            Case "FSK 6"
                Return "PG"
            Case "FSK 0"
                Return "G"
            Case "FSK O.A."
                Return "G"
            Case Else
                Return "Unrated"
        End Select
    End Function

    ''' <summary>
    ''' Escapes only characters with a code below '0' or above 127, as '%' plus unpadded hex; a
    ''' space (32) becomes "%20" and '&amp;' (38) becomes "%26". Everything from '0' to 127 passes
    ''' unchanged. Asc uses the current ANSI code page, so 'ü' gives "%FC" under Windows-1252.
    ''' </summary>
    Private Function HTTPEncode(ByVal Input As String) As String
        Dim chrInput As Char
        Dim intAsc As Integer
        Dim strOutput As String = String.Empty
        For Each chrInput In Input.ToCharArray
            intAsc = Asc(chrInput)
            If intAsc < Asc("0") Or intAsc > 127 Then
                strOutput = strOutput & "%" & intAsc.ToString("X")
            Else
                strOutput = strOutput & chrInput
            End If
        Next
        Return strOutput
    End Function

    ''' <summary>
    ''' The tests run top to bottom and the first hit wins. A text containing both "krimi" and
    ''' "thriller" gives Suspense/Thriller, and "kampfsport" is tested before "sport" so it yields
    ''' Martial Arts. An empty result makes RetrieveTitle drop the genre.
    ''' </summary>
    Private Function TranslateToUSGenres(ByVal Genre As String) As String
        ' --- If the translated genre is the same as US Genre then exit function. ---
        If mUSGenres.Contains(Genre) Then Return Genre

        ' --- Convert search genre to lowercase ---
        Genre = Genre.ToLower
        ' --- If genre contains this string then return ---
        If Genre.IndexOf("komödie") > -1 Then Return "Comedy"
        ' --- Add more cases for various searches of the genre ---
        If Genre.IndexOf("thriller") > -1 Then Return "Suspense/Thriller"
        If Genre.IndexOf("krimi") > -1 Then Return "Crime"
        If Genre.IndexOf("dokumentation") > -1 Then Return "Documentary"
        If Genre.IndexOf("familie") > -1 Then Return "Family"
        If Genre.IndexOf("trickfilm") > -1 Then Return "Animation"
        If Genre.IndexOf("kampfsport") > -1 Then Return "Martial Arts"
        If Genre.IndexOf("sport") > -1 Then Return "Sports"
        If Genre.IndexOf("kurzfilm") > -1 Then Return "Short"
        ' Both fragments anywhere in the text are enough, e.g. "sci-fi" or "science fiction" give
        ' Science-Fiction.
        If Genre.IndexOf("sci") > -1 AndAlso Genre.IndexOf("fi") > -1 Then Return "Science-Fiction"
        If Genre.IndexOf("romantik") > -1 Then Return "Romance"
        If Genre.IndexOf("liebe") > -1 Then Return "Romance"
        If Genre.IndexOf("musik") > -1 Then Return "Music"
        If Genre.IndexOf("erotik") > -1 Then Return "Adult"
        ' A plain substring test, so any genre text containing these two letters maps to
        ' Television.
        If Genre.IndexOf("tv") > -1 Then Return "Television"
        If Genre.IndexOf("abenteuer") > -1 Then Return "Adventure"
        If Genre.IndexOf("krieg") > -1 Then Return "War"
        ' --- If result did not match anything above then return empty ---
        Return String.Empty
    End Function

    ''' <summary>
    ''' Retries by recursion: each failed attempt sleeps intWaitTime and calls itself with
    ''' intRetryNumber plus one. The call where intRetryNumber equals intRetryTimes throws instead,
    ''' so the defaults give six attempts and five sleeps. The caller owns the returned stream;
    ''' AddImageNode disposes it with Using.
    ''' </summary>
    Private Function DownloadWebDataStream(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As System.IO.Stream

        'Try to set all stuff
        Try
            Dim objRequest As WebRequest = HttpWebRequest.Create(strUrl)
            objRequest.Timeout = 10000
            Dim objResponse As WebResponse = objRequest.GetResponse
            'If we have any response, then the try is successful. We can return this function.
            If Not objResponse Is Nothing Then
                'Return the stream and exit function. Function successful
                Return objResponse.GetResponseStream
            Else
                'Throw error to be caught by catch block below
                Dim exc As New Exception("Could not load data from URL: " & strUrl)
                ' Thrown only to reach the catch below and take the retry path.
                Throw exc
            End If
        Catch exc As Exception
            'If attempts to reload exeeded or exceeds retry times then throw the error up
            If intRetryNumber = intRetryTimes Then
                ' Replaces the caught exception, so callers see only the URL in the message.
                Dim exc2 As New Exception("Could not load data from URL: " & strUrl)
                Throw exc2
            Else
                'Wait for retrywaittime milliseconds (1 second default)
                System.Threading.Thread.Sleep(intWaitTime)
                'Retry again one more time and increment retry number by one
                Return DownloadWebDataStream(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If
        End Try

    End Function

    ''' <summary>
    ''' SetNamedItem replaces an attribute that already has the same name; when the node is Nothing,
    ''' the function returns False without changes.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef nodCurrent As XmlNode, ByVal strAttributeName As String, ByVal strValue As String) As Boolean
        Dim objAttribute As XmlAttribute
        'Check to see if a valid xmlNode is passed.
        If Not nodCurrent Is Nothing Then
            'Create a new attribute
            objAttribute = nodCurrent.OwnerDocument.CreateAttribute(strAttributeName)
            'Set its value
            objAttribute.Value = strValue
            'Add the new attribute to the object's attribute collection
            nodCurrent.Attributes.SetNamedItem(objAttribute)
            'Return success
            Return True
        Else
            'Return fail
            Return False
        End If
    End Function

End Class
