' Implements the BelneBex.DataProvider interface for DVD data by querying a remote XML web service
' over HTTP and converting its responses into the host's Titles, Title and Person XML documents.
' SearchTitle turns a keyword search into name and identifier pairs, and RetrieveTitle fetches one
' item by such an identifier and maps its attributes, genres, people and cover image into a Title
' document. The cover is saved into the folder given through TemporaryStorage, and every file
' saved is recorded under the title's identifier so that a later ReleaseTitle with that identifier
' deletes it. While RetrieveTitle runs it updates the progress fields read through
' ProcessCompleted, ProcessCompletePercentage and CurrentProcessDescription, and it stores
' download errors for LastError.
Imports BelneBex
Imports System
Imports System.Collections
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Globalization

Public Class AmazonDE

    Implements BelneBex.DataProvider

    ''' <summary>
    ''' Only a failed title-page download in RetrieveTitle writes this, and nothing clears it
    ''' afterwards, so it may describe an earlier call.
    ''' </summary>
    Private strLastError As String = ""

    ''' <summary>
    ''' Progress counters read by ProcessCompletePercentage; RetrieveTitle sets the total to 3 and
    ''' moves the current number from 0 to 3. Assigning Nothing to an Integer gives 0.
    ''' </summary>
    Private intTotalProcesses As Integer = 1
    Private intCurrentProcessNumber As Integer = Nothing
    ''' <summary>
    ''' Starts True, and the shown methods only ever set it to True on exit, so marking a process as
    ''' running is left to callers through the ProcessCompleted setter.
    ''' </summary>
    Private bolProcessCompleted As Boolean = True
    Private strCurrentProcessDescription As String = Nothing

    ''' <summary>
    ''' Folder prefix for saved covers. It is joined to the file name with a plain &amp;, so it
    ''' needs a trailing path separator; if never set, &amp; treats Nothing as empty and images go
    ''' to the current directory under a bare GUID name.
    ''' </summary>
    Private strTemporaryStorage As String = Nothing

    ''' <summary>
    ''' Maps a title identifier to an ArrayList of file paths created for it; RetrieveTitle adds
    ''' entries and ReleaseTitle deletes the files and removes the entry.
    ''' </summary>
    Private hshReleaseFileTitles As New Hashtable

#Region "--- DataProvider Properties ---"

    Public ReadOnly Property Version() As Double Implements DataProvider.Version
        Get
            Return 1.0
        End Get
    End Property

    Public ReadOnly Property ProviderName() As String Implements DataProvider.ProviderName
        Get
            Return "Amazon DE"
        End Get
    End Property

    Public ReadOnly Property ProviderDescription() As String Implements DataProvider.ProviderDescription
        Get
            Return "Amazon DE Data Provider v1.00"
        End Get
    End Property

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
            Return True
        End Get
    End Property

#End Region

#Region "--- DataProvider Common Methods ---"

    ''' <summary>
    ''' Returns a Titles document with one Title element per returned item, with the item title as
    ''' name and its ASIN as identifier, which is the value RetrieveTitle expects. A load failure
    ''' shows a message box and returns Nothing without setting LastError; a response with no items
    ''' gives an empty Titles element.
    ''' </summary>
    Public Function SearchTitle(ByVal strTitle As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.SearchTitle

        Dim xmlResult As New XmlDocument

        Dim nodTitlesRoot As XmlNode = xmlResult.CreateElement("Titles")

        Dim xmlSource As New XmlDocument

        Try
            ' The title is encoded as UTF-8, so umlauts are sent as multi-byte sequences.
            xmlSource.Load("http://webservices.amazon.de/onca/xml?Service=AWSECommerceService&SubscriptionId=YOUR_SUBSCRIPTION_ID&Operation=ItemSearch&Keywords=" & HttpUtility.UrlEncode(strTitle, System.Text.Encoding.UTF8) & "&SearchIndex=DVD")
        Catch objException As Exception
            MsgBox(objException.Message)
            Return Nothing
        End Try

        ' XPath without a namespace manager matches only elements in no namespace, so the default
        ' namespace attribute is overwritten with an empty value and the document is reparsed from
        ' its text before the unprefixed paths below are evaluated on the copy.
        SetNodeAttribute(xmlSource.DocumentElement, "xmlns", "")

        Dim xmlDocumentML As New XmlDocument
        xmlDocumentML.LoadXml(xmlSource.OuterXml)

        ' Only items in this one response are listed; the request asks for no further pages.
        Dim filmNodes As XmlNodeList = xmlDocumentML.SelectNodes("ItemSearchResponse/Items/Item")

        For Each filmNode As XmlNode In filmNodes

            ' Each item needs both ASIN and ItemAttributes/Title: if either is missing, the node
            ' is Nothing and reading InnerText below raises an exception that leaves the method.
            Dim nodAsin As XmlNode = filmNode.SelectSingleNode("ASIN")
            Dim nodTitle As XmlNode = filmNode.SelectSingleNode("ItemAttributes/Title")

            Dim strAsin As String = nodAsin.InnerText
            Dim strTitlee As String = nodTitle.InnerText

            Dim nodTitle2 As XmlNode = xmlResult.CreateElement("Title")
            SetNodeAttribute(nodTitle2, "name", strTitlee)
            SetNodeAttribute(nodTitle2, "identifier", strAsin)
            nodTitlesRoot.AppendChild(nodTitle2)
        Next

        xmlResult.AppendChild(nodTitlesRoot)

        Return xmlResult

    End Function

    Public Function SearchDiscID(ByVal intId As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.SearchDiscID

        Return Nothing

    End Function

    Public Function SearchUIN(ByVal intUin As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.SearchUIN

    End Function

    Public Property ProcessCompleted() As Boolean Implements DataProvider.ProcessCompleted
        Get
            Return bolProcessCompleted
        End Get
        Set(ByVal Value As Boolean)
            bolProcessCompleted = Value
        End Set
    End Property

    ''' <summary>
    ''' The / operator divides as Double and the result is rounded to Integer on return, so step 1
    ''' of 3 gives 33.33 and reports 33, step 2 gives 66.67 and reports 67.
    ''' </summary>
    Public ReadOnly Property ProcessCompletePercentage() As Integer Implements DataProvider.ProcessCompletePercentage
        Get
            Return intCurrentProcessNumber / intTotalProcesses * 100
        End Get
    End Property

    Public ReadOnly Property CurrentProcessDescription() As String Implements DataProvider.CurrentProcessDescription
        Get
            Return strCurrentProcessDescription
        End Get
    End Property

    ''' <summary>
    ''' Downloads one item by identifier and builds a Title document whose child elements are always
    ''' written, filled with defaults when the item lacks a value. Returns Nothing when the page
    ''' download fails or holds no item; otherwise files created are registered under strIdentifier
    ''' for ReleaseTitle.
    ''' </summary>
    Public Function RetrieveTitle(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.RetrieveTitle

        Dim arrNewFiles As New ArrayList

        Dim nodTitle As XmlNode
        Dim nodTitleRoot As XmlNode

        Dim xmlResult As New XmlDocument

        nodTitleRoot = xmlResult.CreateElement("Title")

        ' Three steps: 1 after the page loads, 2 once the cover stream opens, 3 when the document
        ' is complete.
        intTotalProcesses = 3
        intCurrentProcessNumber = 0

        Dim xmlSource As New XmlDocument

        Try
            strCurrentProcessDescription = "Downloading title page."
            xmlSource.Load("http://webservices.amazon.de/onca/xml?Service=AWSECommerceService&SubscriptionId=YOUR_SUBSCRIPTION_ID&Operation=ItemLookup&ItemId=" & strIdentifier & "&ResponseGroup=Large")
        Catch objException As Exception
            ' Only this failure path records LastError; the empty-result path below does not.
            strCurrentProcessDescription = "Download failed."
            strLastError = objException.Message
            bolProcessCompleted = True
            Return Nothing
        End Try

        SetNodeAttribute(xmlSource.DocumentElement, "xmlns", "")

        Dim xmlDocumentML As New XmlDocument
        xmlDocumentML.LoadXml(xmlSource.OuterXml)

        intCurrentProcessNumber = 1

        nodTitle = xmlDocumentML.SelectSingleNode("ItemLookupResponse/Items/Item")

        If Not nodTitle Is Nothing Then

            Dim strTitle As String = ""
            If Not nodTitle.SelectSingleNode("ItemAttributes/Title") Is Nothing Then strTitle = nodTitle.SelectSingleNode("ItemAttributes/Title").InnerText

            Dim nodTitle2 As XmlNode = xmlResult.CreateElement("Title")
            nodTitle2.InnerText = strTitle
            nodTitleRoot.AppendChild(nodTitle2)

            ' SortTitle and OriginalTitle repeat the display title, and the TagLine written next
            ' is always empty.
            Dim nodSortTitle As XmlNode = xmlResult.CreateElement("SortTitle")
            nodSortTitle.InnerText = strTitle
            nodTitleRoot.AppendChild(nodSortTitle)

            Dim nodOriginalTitle As XmlNode = xmlResult.CreateElement("OriginalTitle")
            nodOriginalTitle.InnerText = strTitle
            nodTitleRoot.AppendChild(nodOriginalTitle)

            Dim strTagLine As String = ""

            Dim nodTagLine As XmlNode = xmlResult.CreateElement("TagLine")
            nodTagLine.InnerText = strTagLine
            nodTitleRoot.AppendChild(nodTagLine)

            Dim strDescription As String = ""
            ' Only the first EditorialReview's Content is used, copied as plain text.
            If Not nodTitle.SelectSingleNode("EditorialReviews/EditorialReview/Content") Is Nothing Then strDescription = nodTitle.SelectSingleNode("EditorialReviews/EditorialReview/Content").InnerText

            Dim nodDescription As XmlNode = xmlResult.CreateElement("Description")
            nodDescription.InnerText = strDescription
            nodTitleRoot.AppendChild(nodDescription)

            ' 1900 stays when the date is missing or unparsable. A four-character value such as
            ' 2004 is read as the year directly; anything else is parsed as an en-US date, so
            ' 2004-05-12 or 05/12/2004 both give 2004.
            Dim intProductionYear As Integer = 1900
            If Not nodTitle.SelectSingleNode("ItemAttributes/TheatricalReleaseDate") Is Nothing Then
                Try
                    Dim strProductionYear As String = nodTitle.SelectSingleNode("ItemAttributes/TheatricalReleaseDate").InnerText
                    If strProductionYear.Length = 4 Then
                        intProductionYear = Integer.Parse(strProductionYear)
                    Else
                        Dim InfoDtfi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
                        Dim dteReleased As Date = Date.Parse(strProductionYear, InfoDtfi.DateTimeFormat)
                        intProductionYear = dteReleased.Year
                    End If
                Catch objException As Exception

                End Try
            End If

            Dim nodProductionYear As XmlNode = xmlResult.CreateElement("ProductionYear")
            nodProductionYear.InnerText = intProductionYear.ToString
            nodTitleRoot.AppendChild(nodProductionYear)

            Dim strReleaseDate As String = ""
            ' The date is parsed with en-US rules and rewritten in the current culture's short
            ' date pattern, so 2004-05-12 becomes 12.05.2004 under a dd.MM.yyyy pattern; a parse
            ' failure leaves an empty string.
            If Not nodTitle.SelectSingleNode("ItemAttributes/ReleaseDate") Is Nothing Then

                Try
                    strReleaseDate = nodTitle.SelectSingleNode("ItemAttributes/ReleaseDate").InnerText
                    Dim InfoDtfi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
                    Dim dteReleased As Date = Date.Parse(strReleaseDate, InfoDtfi.DateTimeFormat)
                    strReleaseDate = dteReleased.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                Catch objException As Exception
                    strReleaseDate = ""
                End Try

            End If

            Dim nodReleaseDate As XmlNode = xmlResult.CreateElement("ReleaseDate")
            nodReleaseDate.InnerText = strReleaseDate
            nodTitleRoot.AppendChild(nodReleaseDate)

            Dim intRunningTime As Integer = 0
            If Not nodTitle.SelectSingleNode("ItemAttributes/RunningTime") Is Nothing Then
                Try
                    Dim InfoDtfi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
                    ' AllowDecimalPoint alone permits no sign or spaces; 120 and 120.0 both give
                    ' 120, while a nonzero fraction such as 120.5 fails and the running time stays
                    ' 0.
                    intRunningTime = Integer.Parse(nodTitle.SelectSingleNode("ItemAttributes/RunningTime").InnerText, NumberStyles.AllowDecimalPoint, InfoDtfi)
                Catch objException As Exception

                End Try
            End If

            Dim nodRunningTime As XmlNode = xmlResult.CreateElement("RunningTime")
            nodRunningTime.InnerText = intRunningTime.ToString
            nodTitleRoot.AppendChild(nodRunningTime)

            Dim intRating As Integer = 0
            If Not nodTitle.SelectSingleNode("CustomerReviews/AverageRating") Is Nothing Then
                Try
                    Dim InfoDtfi As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
                    ' The average is doubled onto a 0 to 10 scale and rounded to even, so 4.5
                    ' gives 9 and 3.25 gives 6.5 which rounds to 6. Parse failures keep 0.
                    intRating = Integer.Parse(Math.Round(Double.Parse(nodTitle.SelectSingleNode("CustomerReviews/AverageRating").InnerText, NumberStyles.AllowDecimalPoint, InfoDtfi) * 2))
                Catch objException As Exception

                End Try
            End If
            ' Clamps the doubled rating to the 0 to 10 range used by the Rating element.
            If intRating < 0 Then
                intRating = 0
            ElseIf intRating > 10 Then
                intRating = 10
            End If

            Dim nodRating As XmlNode = xmlResult.CreateElement("Rating")
            nodRating.InnerText = intRating.ToString
            nodTitleRoot.AppendChild(nodRating)

            Dim nodPersonalRating As XmlNode = xmlResult.CreateElement("PersonalRating")
            nodPersonalRating.InnerText = "0"
            nodTitleRoot.AppendChild(nodPersonalRating)

            Dim intRatingBase As Integer = 0
            If Not nodTitle.SelectSingleNode("CustomerReviews/TotalReviews") Is Nothing Then
                Try
                    ' The review count is doubled as well, so 12 reviews are written as 24; a
                    ' missing or non-numeric count gives 0.
                    intRatingBase = Integer.Parse(nodTitle.SelectSingleNode("CustomerReviews/TotalReviews").InnerText) * 2
                Catch objException As Exception

                End Try
            End If

            Dim nodRatingBase As XmlNode = xmlResult.CreateElement("RatingBase")
            nodRatingBase.InnerText = intRatingBase.ToString
            nodTitleRoot.AppendChild(nodRatingBase)

            Dim strRating As String = "Unrated"
            Dim strRatingDescription As String = ""
            If Not nodTitle.SelectSingleNode("ItemAttributes/AudienceRating") Is Nothing Then
                Try
                    strRating = nodTitle.SelectSingleNode("ItemAttributes/AudienceRating").InnerText
                    ' Keeps only the text before the first space, so a value like PG-13 followed
                    ' by a note becomes PG-13.
                    If InStr(strRating, " ") > 0 Then
                        strRating = Trim(strRating.Split(" "c)(0))
                    End If
                    ' Anything other than the five listed codes, including an empty value, is
                    ' written as Unrated.
                    If strRating <> "G" And strRating <> "PG" And strRating <> "PG-13" And strRating <> "R" And strRating <> "NC-17" Then strRating = "Unrated"
                Catch objException As Exception

                End Try
            End If

            Dim nodMPAARating As XmlNode = xmlResult.CreateElement("MPAARating")

            Dim nodValue As XmlNode = xmlResult.CreateElement("Value")
            nodValue.InnerText = strRating
            nodMPAARating.AppendChild(nodValue)

            ' No rating description is read, so this element is always empty.
            Dim nodDescriptionRating As XmlNode = xmlResult.CreateElement("Description")
            nodDescriptionRating.InnerText = strRatingDescription
            nodMPAARating.AppendChild(nodDescriptionRating)

            nodTitleRoot.AppendChild(nodMPAARating)

            Dim nodGenres As XmlNode = xmlResult.CreateElement("Genres")

            Dim hshGenres As New Hashtable

            ' A path starting with // searches the whole response document, not only this item's
            ' subtree.
            Dim filmNodes As XmlNodeList = nodTitle.SelectNodes("//BrowseNode")

            For Each filmNode As XmlNode In filmNodes

                ' A BrowseNode named Genres marks the element two levels above it as a genre, and
                ' that element's own Name is taken as the genre text.
                If Not filmNode.SelectSingleNode("Name") Is Nothing AndAlso filmNode.SelectSingleNode("Name").InnerText = "Genres" Then

                    If Not filmNode.ParentNode.ParentNode.SelectSingleNode("Name") Is Nothing Then

                        Dim strGenre As String = filmNode.ParentNode.ParentNode.SelectSingleNode("Name").InnerText
                        ' Keys equal values, so ContainsValue removes duplicates; output order
                        ' follows Hashtable enumeration, not document order.
                        If Not hshGenres.ContainsValue(strGenre) Then
                            hshGenres.Add(strGenre, strGenre)
                        End If

                    End If

                End If

            Next

            For Each strGenre As String In hshGenres.Values
                Dim nodGenre As XmlNode = xmlResult.CreateElement("Genre")
                nodGenre.InnerText = strGenre
                nodGenres.AppendChild(nodGenre)
            Next

            nodTitleRoot.AppendChild(nodGenres)

            Dim nodPersons As XmlNode = xmlResult.CreateElement("Persons")

            ' Only the first Director element is read; every Actor element is added afterwards.
            If Not nodTitle.SelectSingleNode("ItemAttributes/Director") Is Nothing Then

                Dim strDirector As String = nodTitle.SelectSingleNode("ItemAttributes/Director").InnerText
                Dim nodDirector As XmlNode = xmlResult.CreateElement("Person")
                SetNodeAttribute(nodDirector, "Name", strDirector)
                ' Persons get Identifier 0 because the response gives no person ids.
                SetNodeAttribute(nodDirector, "Identifier", "0")
                SetNodeAttribute(nodDirector, "Role", "Director")
                nodPersons.AppendChild(nodDirector)

            End If

            Dim filmNodes3 As XmlNodeList = nodTitle.SelectNodes("ItemAttributes/Actor")

            For Each filmNode3 As XmlNode In filmNodes3

                Dim nodActor As XmlNode = xmlResult.CreateElement("Person")
                SetNodeAttribute(nodActor, "Name", filmNode3.InnerText)
                SetNodeAttribute(nodActor, "Identifier", "0")
                SetNodeAttribute(nodActor, "Role", "Actor")
                nodPersons.AppendChild(nodActor)

            Next

            nodTitleRoot.AppendChild(nodPersons)

            ' Written empty; no trailer data is read.
            Dim nodiTrailers As XmlNode = xmlResult.CreateElement("Trailers")
            nodTitleRoot.AppendChild(nodiTrailers)

            Dim nodImages As XmlNode = xmlResult.CreateElement("Images")

            Dim strImage As String = Nothing

            ' Picks the largest image URL present, falling back from large to medium to small;
            ' with none, the Images element stays empty.
            If Not nodTitle.SelectSingleNode("LargeImage/URL") Is Nothing Then
                strImage = nodTitle.SelectSingleNode("LargeImage/URL").InnerText
            ElseIf Not nodTitle.SelectSingleNode("MediumImage/URL") Is Nothing Then
                strImage = nodTitle.SelectSingleNode("MediumImage/URL").InnerText
            ElseIf Not nodTitle.SelectSingleNode("SmallImage/URL") Is Nothing Then
                strImage = nodTitle.SelectSingleNode("SmallImage/URL").InnerText
            End If

            If Not strImage Is Nothing Then

                Try
                    strCurrentProcessDescription = "Downloading cover image."
                    ' The Using block disposes the response stream after decoding. If
                    ' DownloadWebDataStream throws after its retries, the Catch below handles it
                    ' and progress stays at step 1.
                    Using streamImage As Stream = DownloadWebDataStream(strImage)
                    intCurrentProcessNumber = 2
                    If Not streamImage Is Nothing Then

                        Dim objImage As System.Drawing.Image = System.Drawing.Image.FromStream(streamImage)

                        Dim strFileName As String = Guid.NewGuid.ToString
                        ' A fresh GUID name keeps repeated retrievals of the same title from
                        ' overwriting earlier covers.
                        Dim strImageLocation As String = strTemporaryStorage & strFileName & ".jpg"

                        ' The image is re-encoded as JPEG whatever format was downloaded, matching
                        ' the .jpg extension.
                        objImage.Save(strImageLocation, System.Drawing.Imaging.ImageFormat.Jpeg)
                        objImage.Dispose()

                        ' The path is recorded only after a successful save, so ReleaseTitle
                        ' deletes only files this method wrote.
                        arrNewFiles.Add(strImageLocation)

                        Dim nodImage As XmlNode = xmlResult.CreateElement("Image")
                        SetNodeAttribute(nodImage, "Type", "FrontCover")

                        Dim nodLocation As XmlNode = xmlResult.CreateElement("Location")
                        nodLocation.InnerText = strImageLocation
                        nodImage.AppendChild(nodLocation)

                        nodImages.AppendChild(nodImage)

                    Else
                        strCurrentProcessDescription = "Download image failed: " & strImage
                    End If
                    End Using
                Catch objException As Exception
                    ' An image failure does not abort the retrieval; the title is still returned,
                    ' just without an Image element.
                    strCurrentProcessDescription = "Download image failed: " & objException.Message
                End Try

            End If

            nodTitleRoot.AppendChild(nodImages)

        Else

            strCurrentProcessDescription = "Download failed."
            bolProcessCompleted = True

            Return Nothing

        End If

        intCurrentProcessNumber = 3

        xmlResult.AppendChild(nodTitleRoot)

        ' A title retrieved again before its release adds its files to the registered list, so
        ' one release deletes them all. Only the success path reaches here; earlier returns
        ' register no files.
        If hshReleaseFileTitles.ContainsKey(strIdentifier) Then
            CType(hshReleaseFileTitles.Item(strIdentifier), ArrayList).AddRange(arrNewFiles)
        Else
            hshReleaseFileTitles.Add(strIdentifier, arrNewFiles)
        End If

        strCurrentProcessDescription = "Download finished."
        bolProcessCompleted = True

        Return xmlResult

    End Function

    ''' <summary>
    ''' Deletes every file registered for the identifier that still exists, then drops the entry. An
    ''' unknown identifier makes Item return Nothing and Remove do nothing, so the call is harmless.
    ''' </summary>
    Public Sub ReleaseTitle(ByVal strIdentifier As String) Implements DataProvider.ReleaseTitle

        Dim arrNewFiles As ArrayList = CType(hshReleaseFileTitles.Item(strIdentifier), ArrayList)

        If Not arrNewFiles Is Nothing Then
            For Each strFile As String In arrNewFiles
                If IO.File.Exists(strFile) Then
                    IO.File.Delete(strFile)
                End If
            Next
        End If

        hshReleaseFileTitles.Remove(strIdentifier)

    End Sub

    ''' <summary>
    ''' Makes no request: the returned Person document only echoes the identifier as the name, and
    ''' no files are created.
    ''' </summary>
    Public Function RetrievePerson(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument Implements DataProvider.RetrievePerson

        Dim xmlResult As New XmlDocument

        Dim nodPerson As XmlNode = xmlResult.CreateElement("Person")

        Dim nodName As XmlNode = xmlResult.CreateElement("Name")
        nodName.InnerText = strIdentifier
        nodPerson.AppendChild(nodName)

        xmlResult.AppendChild(nodPerson)

        bolProcessCompleted = True

        Return xmlResult

    End Function

    ''' <summary>
    ''' Looks up the same table that RetrieveTitle fills, and RetrievePerson registers nothing, so
    ''' files are deleted only when the identifier matches a retrieved title's identifier.
    ''' </summary>
    Public Sub ReleasePerson(ByVal strIdentifier As String) Implements DataProvider.ReleasePerson

        Dim arrNewFiles As ArrayList = CType(hshReleaseFileTitles.Item(strIdentifier), ArrayList)

        If Not arrNewFiles Is Nothing Then
            For Each strFile As String In arrNewFiles
                If IO.File.Exists(strFile) Then
                    IO.File.Delete(strFile)
                End If
            Next
        End If

        hshReleaseFileTitles.Remove(strIdentifier)

    End Sub

    Public WriteOnly Property TemporaryStorage() As String Implements DataProvider.TemporaryStorage
        Set(ByVal Value As String)
            strTemporaryStorage = Value
        End Set
    End Property

#End Region

#Region "--- Provider Specific Properties ---"

    Public ReadOnly Property LastError() As String Implements DataProvider.LastError
        Get
            Return strLastError
        End Get
    End Property

#End Region

#Region "--- Internal Helpers ---"

    ''' <summary>
    ''' Opens an HTTP response stream, retrying by recursion on any exception. With the defaults,
    ''' retry numbers 0 to 5 give six attempts of up to 10 seconds each with a one-second wait
    ''' between them. The caller owns the returned stream and must dispose it.
    ''' </summary>
    Private Function DownloadWebDataStream(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As System.IO.Stream

        Try

            Dim objRequest As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(strUrl), System.Net.HttpWebRequest)
            objRequest.Timeout = 10000
            Dim objResponse As System.Net.WebResponse = objRequest.GetResponse

            If Not objResponse Is Nothing Then
                Dim objStream As System.IO.Stream = objResponse.GetResponseStream
                Return objStream
            Else
                Throw New Exception("Could not load data from URL: " & strUrl)
            End If

        Catch objException As Exception

            If intRetryNumber = intRetryTimes Then
                ' After the last attempt the original exception is replaced by a generic one
                ' holding only the URL.
                Throw New Exception("Could not load data from URL: " & strUrl)
            Else
                System.Threading.Thread.Sleep(intWaitTime)
                Return DownloadWebDataStream(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Creates the attribute from the node's own document and sets it with SetNamedItem, so an
    ''' existing attribute of the same name is replaced. Returns False and changes nothing for a
    ''' Nothing node.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef nodCurrent As XmlNode, ByVal strAttributeName As String, ByVal strValue As String) As Boolean

        If Not nodCurrent Is Nothing Then
            Dim nodAttribute As XmlAttribute = nodCurrent.OwnerDocument.CreateAttribute(strAttributeName)
            nodAttribute.Value = strValue
            nodCurrent.Attributes.SetNamedItem(nodAttribute)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the attribute's value, or DefaultValue when the node is Nothing or has no attribute
    ''' of that name.
    ''' </summary>
    Private Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String

        If Not Node Is Nothing Then
            Dim nodAttribute As XmlAttribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)
            If nodAttribute Is Nothing Then Return DefaultValue
            Return nodAttribute.Value
        End If

        Return DefaultValue

    End Function

#End Region

End Class
