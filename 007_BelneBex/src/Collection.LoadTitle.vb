Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Globalization
Imports DvdControl
Imports WMPLib

Partial Public Class Collection

#Region "Declarations"

#End Region

#Region "Loading Functions"

    ''' <summary>
    ''' The branch depends on strType and on strTitle. "Movie" with a non-numeric strTitle treats it
    ''' as a drive letter. "Movie" with a numeric strTitle treats it as a tblTitles id. "Trailer"
    ''' treats it as a web service id. Any other strType leaves every field unchanged.
    ''' </summary>
    Sub LoadTitle(ByVal strTitle As String, Optional ByVal strType As String = "Movie")
        If strType = "Movie" Then
            'Check if the title passed is a number for an ID or not
            If IsNumeric(strTitle) = False Then

                Dim DvdDriveInformation As ManagedDvdController
                Dim InitHardwareResult
                Dim DvdDiscId As Long
                Dim StringDiscId As String = ""

                ' A drive letter such as "D" becomes the root "D:\", which is used both for the
                ' volume label and as the base of the VIDEO_TS path.
                Dim strDrive As String = strTitle + ":\"

                strItemTitle = GetVolumeName(strDrive)
                ' Defaults are set before any lookup, so a disc that yields no id or no cache file
                ' still reports the volume label, the default icon at 100x140 and "Unrated"
                ' instead of leftovers from an earlier load.
                strItemOriginalTitle = ""
                strItemDescription = ""
                strItemDirector = ""
                intItemYear = 1900
                strItemDVDRelease = ""
                intItemRating = 0
                intItemRuntime = 0
                strItemCover = "Images/Movie.Icon.Default.png"
                intItemCoverWidth = 100
                intItemCoverHeight = 140
                intItemOnline = 0
                intItemCollectionNumber = 0
                strItemFolder = ""
                strItemTagLine = ""
                strItemTrailer = ""
                intItemTrailerType = -1
                strItemMPAARating = "Unrated"
                strItemMPAARatingCause = ""
                strItemDataProvider = ""
                strItemDataProviderId = ""

                strItemGenre = ""

                DvdDriveInformation = New ManagedDvdController
                ' The controller is pointed at the disc's VIDEO_TS folder, which is the input for
                ' the disc id.
                DvdDriveInformation.SetDvdDrive(strDrive + "VIDEO_TS")
                'Initialize interfaces
                InitHardwareResult = DvdDriveInformation.InitializeInterfaces()
                ' A zero result means the interfaces initialised. On any other result StringDiscId
                ' stays empty and the XML lookup below is skipped.
                If InitHardwareResult = 0 Then

                    DvdDiscId = DvdDriveInformation.GetDiscID()

                    ' The id is written as lowercase hex, and a separator goes in 8 digits from
                    ' the end. For example, 0x1234567890ABCDEF gives "1234567890abcdef" and then
                    ' "12345678|90abcdef". A value with fewer than 8 hex digits gets no separator.
                    StringDiscId = Convert.ToString(DvdDiscId, 16)

                    If Not StringDiscId.Length < 8 Then
                        StringDiscId = StringDiscId.Insert(StringDiscId.Length - 8, "|")
                    End If
                End If
                ' Interfaces are released whether or not initialisation succeeded.
                DvdDriveInformation.ReleaseInterfaces()

                ' Both an empty string (init failed) and "0" (a zero id) skip metadata lookup.
                ' LoadTitleXml runs first, and the cache file is checked only after it returns.
                If StringDiscId <> "" And StringDiscId <> "0" Then
                    LoadTitleXml(StringDiscId, strDrive)
                    Dim strCachePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MCE\BelneBex\DvdInfoCache"
                    ' The cache file name is the disc id with "|" changed to "-", for example
                    ' "12345678-90abcdef.xml" under the roaming application data folder.
                    Dim strDvdInfoFile As String = strCachePath & "\" & StringDiscId.Replace("|", "-") & ".xml"
                    If File.Exists(strDvdInfoFile) = True Then
                        Dim xmlDvdInfo As New XmlDocument
                        ' Clearing the resolver stops external DTDs and entities in the cached
                        ' file from being fetched.
                        xmlDvdInfo.XmlResolver = Nothing
                        xmlDvdInfo.Load(strDvdInfoFile)
                        Dim nodeDiscs As XmlNode
                        nodeDiscs = xmlDvdInfo.SelectSingleNode("METADATA/MDR-DVD")
                        If nodeDiscs IsNot Nothing Then

                            If nodeDiscs.SelectSingleNode("title/titleTitle") IsNot Nothing Then
                                strItemTitle = nodeDiscs.SelectSingleNode("title/titleTitle").InnerText
                            End If
                            If nodeDiscs.SelectSingleNode("title/synopsis") IsNot Nothing Then strItemDescription = nodeDiscs.SelectSingleNode("title/synopsis").InnerText
                            If nodeDiscs.SelectSingleNode("title/director") IsNot Nothing Then strItemDirector = nodeDiscs.SelectSingleNode("title/director").InnerText
                            ' CInt is not guarded here, so a non-numeric year or providerRating
                            ' throws out of LoadTitle.
                            If nodeDiscs.SelectSingleNode("movieReleaseYear") IsNot Nothing Then intItemYear = CInt(nodeDiscs.SelectSingleNode("movieReleaseYear").InnerText)
                            If nodeDiscs.SelectSingleNode("releaseDate") IsNot Nothing Then strItemDVDRelease = nodeDiscs.SelectSingleNode("releaseDate").InnerText
                            If nodeDiscs.SelectSingleNode("title/providerRating") IsNot Nothing Then intItemRating = CInt(nodeDiscs.SelectSingleNode("title/providerRating").InnerText)
                            If nodeDiscs.SelectSingleNode("largeCoverParams") IsNot Nothing Then
                                If nodeDiscs.SelectSingleNode("largeCoverParams").InnerText <> "" Then
                                    ' The cover URL is a fixed image base plus the
                                    ' largeCoverParams text. If the download below fails, the URL
                                    ' is kept but the size stays at the 100x140 default.
                                    strItemCover = "http://images.windowsmedia.com/dvdcover/" & nodeDiscs.SelectSingleNode("largeCoverParams").InnerText
                                    'get the size of the image
                                    'just try to get the image if it times out the image is just not used (no error)
                                    Dim strmImage As Stream = Nothing
                                    Try
                                        ' Any download exception is swallowed, so a timeout or
                                        ' network error just leaves strmImage as Nothing.
                                        strmImage = Common.DownloadWebDataStream(strItemCover, 5, 1000, 0)
                                    Catch ex As Exception
                                    End Try
                                    If strmImage IsNot Nothing Then
                                        Dim imgLoader As System.Drawing.Image
                                        ' The image is decoded only to read its pixel width and
                                        ' height, and it is disposed straight away.
                                        imgLoader = System.Drawing.Image.FromStream(strmImage)
                                        intItemCoverWidth = imgLoader.Width
                                        intItemCoverHeight = imgLoader.Height
                                        imgLoader.Dispose()
                                    End If
                                End If
                            End If
                            If nodeDiscs.SelectSingleNode("MPAARating") IsNot Nothing Then strItemMPAARating = nodeDiscs.SelectSingleNode("MPAARating").InnerText
                            If nodeDiscs.SelectSingleNode("dataProvider") IsNot Nothing Then strItemDataProvider = nodeDiscs.SelectSingleNode("dataProvider").InnerText

                            ' The provider id is the disc id string with its "|" separator, not
                            ' the "-" form used in the file name.
                            strItemDataProviderId = StringDiscId
                            If nodeDiscs.SelectSingleNode("genre") IsNot Nothing Then strItemGenre = nodeDiscs.SelectSingleNode("genre").InnerText
                        End If
                    End If
                End If
            Else


                'Get information about the title
                Dim conMain As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
                conMain.Open()
                Dim comMain As OleDbCommand = conMain.CreateCommand
                ' The Online column compares a title's total disc count with its count of discs at
                ' location 1 or 2. It gives 2 when the counts are equal, 1 when only some discs
                ' are there, and 0 when none are. For example, 3 discs with 2 at those locations
                ' gives 1. A title with no discs gives 0 = 0, so it yields 2. The certification
                ' join means a title whose intCertification has no matching row returns nothing.
                comMain.CommandText = "SELECT tblTitles.nvcLocalTitle, tblTitles.nvcOriginalTitle, tblTitles.ntxDescription, tblTitles.nvcDirector, tblTitles.intProductionYear, tblTitles.datDVDRelease, tblTitles.intRating, tblTitles.intRuntime, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.nvcTagLine, tblTitles.bitWatched, tblTitles.nvcTrailerUrl, tblCertifications.nvcName, tblTitles.nvcCertificationCause, tblTitles.nvcDataProvider, tblTitles.nvcDataProviderId, tblTitles.intTrailerType FROM tblTitles, tblCertifications WHERE tblTitles.intCertification = tblCertifications.intId AND tblTitles.intId = " & Integer.Parse(strTitle) & ";"
                Dim reaTitle As OleDbDataReader = comMain.ExecuteReader
                ' The result of Read is not checked, so an id with no row makes the first Get call
                ' below throw.
                reaTitle.Read()

                'Get the data from the row
                If reaTitle.IsDBNull(0) = False Then
                    strItemTitle = reaTitle.GetString(0)
                Else
                    strItemTitle = ""
                End If
                If reaTitle.IsDBNull(1) = False Then
                    strItemOriginalTitle = reaTitle.GetString(1)
                Else
                    strItemOriginalTitle = ""
                End If
                If reaTitle.IsDBNull(2) = False Then
                    strItemDescription = reaTitle.GetString(2)
                Else
                    strItemDescription = ""
                End If
                If reaTitle.IsDBNull(3) = False Then
                    strItemDirector = reaTitle.GetString(3)
                Else
                    strItemDirector = ""
                End If
                If reaTitle.IsDBNull(4) = False Then
                    intItemYear = reaTitle.GetInt32(4)
                Else
                    intItemYear = 1900
                End If
                If reaTitle.IsDBNull(5) = False Then
                    ' The release date is turned into text with the current culture's short date
                    ' pattern, the same format the trailer branch produces.
                    strItemDVDRelease = reaTitle.GetDateTime(5).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                Else
                    strItemDVDRelease = ""
                End If
                ' Rating and runtime are read with no DBNull check, so a NULL in either column
                ' throws.
                intItemRating = reaTitle.GetInt32(6)
                intItemRuntime = reaTitle.GetInt32(7)
                If reaTitle.IsDBNull(8) = False Then
                    strItemCover = reaTitle.GetString(8)
                Else
                    strItemCover = ""
                End If
                ' The cover column holds a base name. The file must exist as Covers\<name>.jpg
                ' under the database path. If it does not, or the column is NULL (which makes the
                ' name ""), the default icon and 100x140 are used and the stored width and height
                ' are ignored.
                If File.Exists(Common.GetDatabasePath() & "Covers\" & strItemCover & ".jpg") = True Then
                    strItemCover = Common.GetDatabasePath() & "Covers\" & strItemCover & ".jpg"
                    intItemCoverWidth = reaTitle.GetInt32(9)
                    intItemCoverHeight = reaTitle.GetInt32(10)
                Else
                    strItemCover = "Images/Movie.Icon.Default.png"
                    intItemCoverWidth = 100
                    intItemCoverHeight = 140
                End If
                If reaTitle.IsDBNull(11) = False Then
                    intItemOnline = CInt(reaTitle.GetValue(11))
                Else
                    intItemOnline = 0
                End If
                If reaTitle.IsDBNull(12) = False Then
                    intItemCollectionNumber = CInt(reaTitle.GetValue(12))
                Else
                    ' A NULL collection number is reported as -1 here, while the disc and trailer
                    ' branches use 0.
                    intItemCollectionNumber = -1
                End If
                If reaTitle.IsDBNull(13) = False Then
                    strItemTagLine = reaTitle.GetString(13)
                Else
                    strItemTagLine = ""
                End If
                If reaTitle.IsDBNull(14) = False Then
                    bolItemWatched = reaTitle.GetBoolean(14)
                Else
                    bolItemWatched = False
                End If
                If reaTitle.IsDBNull(15) = False Then
                    strItemTrailer = reaTitle.GetString(15)
                Else
                    strItemTrailer = ""
                End If
                ' Index 20 is intTrailerType, the last column in the SELECT. It is read out of
                ' order but matches the query.
                If reaTitle.IsDBNull(20) = False Then
                    intItemTrailerType = CInt(reaTitle.GetValue(20))
                Else
                    intItemTrailerType = 0
                End If
                If reaTitle.IsDBNull(16) = False Then
                    strItemMPAARating = reaTitle.GetString(16)
                Else
                    strItemMPAARating = ""
                End If
                If reaTitle.IsDBNull(17) = False Then
                    strItemMPAARatingCause = reaTitle.GetString(17)
                Else
                    strItemMPAARatingCause = ""
                End If
                If reaTitle.IsDBNull(18) = False Then
                    strItemDataProvider = reaTitle.GetString(18)
                Else
                    strItemDataProvider = ""
                End If
                If reaTitle.IsDBNull(19) = False Then
                    strItemDataProviderId = reaTitle.GetString(19)
                Else
                    strItemDataProviderId = ""
                End If
                ' The reader is closed before the genre query because the connection is reused for
                ' a second command.
                reaTitle.Close()

                'Get the genres for the title
                comMain = conMain.CreateCommand
                comMain.CommandText = "SELECT tblGenres.nvcName FROM tblGenres, tblTitleGenre WHERE tblTitleGenre.intGenre = tblGenres.intId AND tblTitleGenre.intTitle = " & Integer.Parse(strTitle) & ";"
                reaTitle = comMain.ExecuteReader
                strItemGenre = ""
                While reaTitle.Read()
                    If reaTitle.IsDBNull(0) = False Then
                        ' Each genre name is translated through the localisation list and followed
                        ' by ", ".
                        strItemGenre &= Common.LocalizationListString(reaTitle.GetString(0), "", "/genres/genre") + ", "
                    End If
                End While
                If strItemGenre <> "" Then
                    ' The final ", " is cut off, so "Drama, Comedy, " becomes "Drama, Comedy". A
                    ' title with no genres keeps "".
                    strItemGenre = Left(strItemGenre, Len(strItemGenre) - 2)
                End If

                conMain.Close()
            End If
        ElseIf (strType = "Trailer") Then
            ' The trailer service base URL comes from the machine configuration key "WebService".
            ' Both the query and the cover and logo paths are built on it.
            Dim strBaseUrl As String = CStr(Common.GetMachineConfiguration("WebService", "", Nothing))

            'Get information from the web services
            Dim xmlMain As New XmlDocument
            xmlMain.XmlResolver = Nothing
            ' Load errors are swallowed. A failed load leaves DocumentElement as Nothing, which
            ' ends in the "-1" title below.
            Try
                xmlMain.Load(strBaseUrl & "trailerInfo.aspx?id=" & strTitle)
            Catch ex As Exception
            End Try

            Dim nodTrailer As XmlNode = Nothing
            If xmlMain.DocumentElement IsNot Nothing Then
                nodTrailer = xmlMain.SelectSingleNode("Trailer")
            End If
            If nodTrailer IsNot Nothing Then
                ' Title, OriginalTitle, Description, ReleaseDate and TagLine are read without null
                ' checks, so the response must contain those elements.
                strItemTitle = nodTrailer.SelectSingleNode("Title").InnerText
                strItemOriginalTitle = nodTrailer.SelectSingleNode("OriginalTitle").InnerText
                strItemDescription = nodTrailer.SelectSingleNode("Description").InnerText

                Dim nodDirector As XmlNode = nodTrailer.SelectSingleNode("Persons/Person[@Role = 'Director']")
                If nodDirector IsNot Nothing Then
                    strItemDirector = GetNodeAttribute(nodDirector, "Name", "")
                Else
                    strItemDirector = ""
                End If

                Dim intProductionYear As Integer = 1900
                ' A missing or non-numeric ProductionYear falls back to 1900. Runtime and Rating
                ' below fall back to -1 in the same way.
                Try
                    intProductionYear = CInt(nodTrailer.SelectSingleNode("ProductionYear").InnerText)
                Catch ex As Exception
                    intProductionYear = 1900
                End Try
                intItemYear = intProductionYear

                Dim strReleaseDate As String = nodTrailer.SelectSingleNode("ReleaseDate").InnerText
                If strReleaseDate <> "" Then
                    'the release date is on the server in USA format => convert it to the format expected by BelneBex
                    Dim usCulture As New CultureInfo("en-US")
                    ' The server date is parsed as en-US and written in the local short date
                    ' pattern. For example, "12/25/2007" becomes "25.12.2007" in a culture whose
                    ' pattern is dd.MM.yyyy.
                    Dim releaseDate As DateTime = DateTime.Parse(strReleaseDate, usCulture.DateTimeFormat)
                    strItemDVDRelease = releaseDate.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                Else
                    strItemDVDRelease = ""
                End If

                Dim intRuntime As Integer = -1
                Try
                    intRuntime = CInt(nodTrailer.SelectSingleNode("RunningTime").InnerText)
                Catch ex As Exception
                    intRuntime = -1
                End Try
                intItemRuntime = intRuntime

                Dim intTitleRating As Integer = -1
                Try
                    intTitleRating = CInt(nodTrailer.SelectSingleNode("Rating").InnerText)
                Catch ex As Exception
                    intTitleRating = -1
                End Try
                intItemRating = intTitleRating

                Dim nodCover As XmlNode = nodTrailer.SelectSingleNode("Images/Image[@Type = 'FrontCover']")
                If nodCover IsNot Nothing Then
                    If nodCover.SelectSingleNode("Location").InnerText <> "" Then
                        ' The cover location is relative and is appended to the service base URL.
                        ' Width and height come from attributes, with "0" when they are absent.
                        strItemCover = strBaseUrl & nodCover.SelectSingleNode("Location").InnerText
                        intItemCoverWidth = CInt(GetNodeAttribute(nodCover, "Width", "0"))
                        intItemCoverHeight = CInt(GetNodeAttribute(nodCover, "Height", "0"))
                    Else
                        strItemCover = "Images/Movie.Icon.Default.png"
                        intItemCoverWidth = 100
                        intItemCoverHeight = 140
                    End If
                Else
                    strItemCover = "Images/Movie.Icon.Default.png"
                    intItemCoverWidth = 100
                    intItemCoverHeight = 140
                End If

                intItemOnline = 0

                intItemCollectionNumber = 0

                strItemFolder = ""

                strItemTagLine = nodTrailer.SelectSingleNode("TagLine").InnerText

                strItemTrailer = ""

                Dim nodTrailers As XmlNodeList = nodTrailer.SelectNodes("Trailers/Trailer")

                ' Each Trailers/Trailer element becomes one JavaScript array literal holding bit
                ' rate, escaped stream URL and the two extender flags. The literals are joined
                ' with "|", for example "new Array(700,'a\'b.wmv',true,false)|new Array(300,...)".
                For Each descendantNode As XmlNode In nodTrailers
                    Dim nodStreamUrl As XmlNode = descendantNode.SelectSingleNode("StreamUrl")

                    Dim strSetTopExtenderPlay As String = "false"
                    ' A flag is "true" only when the attribute matches "true" ignoring case.
                    ' Anything else, including a missing attribute, gives "false".
                    If GetNodeAttribute(nodStreamUrl, "SetTopExtenderPlay", "False").ToLower() = "true" Then
                        strSetTopExtenderPlay = "true"
                    End If
                    Dim strXbox360ExtenderPlay As String = "false"
                    If GetNodeAttribute(nodStreamUrl, "Xbox360ExtenderPlay", "False").ToLower() = "true" Then
                        strXbox360ExtenderPlay = "true"
                    End If

                    Dim strTrailer As String = "new Array(" & CInt(GetNodeAttribute(nodStreamUrl, "bitRate", 0)) & ",'" & EscapeJavaScript(nodStreamUrl.InnerText) & "'," & strSetTopExtenderPlay & "," & strXbox360ExtenderPlay & ")"

                    strItemTrailer &= strTrailer & "|"
                Next

                If strItemTrailer <> "" Then
                    ' The trailing "|" after the last literal is dropped. With no trailers the
                    ' string stays "".
                    strItemTrailer = Mid(strItemTrailer, 1, Len(strItemTrailer) - 1)
                End If

                ' Without an MPAARating element the rating is "Unrated" with an empty cause. When
                ' the element exists, its Value and Description children must both be present.
                Dim strMpaaRatingValue As String = "Unrated"
                Dim strMpaaRatingDescription As String = ""
                Dim nodMpaaRating As XmlNode = nodTrailer.SelectSingleNode("MPAARating")
                If nodMpaaRating IsNot Nothing Then
                    strMpaaRatingValue = nodMpaaRating.SelectSingleNode("Value").InnerText
                    strMpaaRatingDescription = nodMpaaRating.SelectSingleNode("Description").InnerText
                End If
                strItemMPAARating = strMpaaRatingValue
                strItemMPAARatingCause = strMpaaRatingDescription

                Dim nodDataProvider As XmlNode = nodTrailer.SelectSingleNode("DataProvider")
                If nodDataProvider IsNot Nothing Then
                    strItemDataProvider = GetNodeAttribute(nodDataProvider, "Name", "")
                    ' The provider logo is set only in this branch, as the base URL plus the Logo
                    ' attribute.
                    strItemDataProviderLogo = strBaseUrl & GetNodeAttribute(nodDataProvider, "Logo", "")
                Else
                    strItemDataProvider = ""
                    strItemDataProviderLogo = ""
                End If

                strItemGenre = ""
            Else
                ' The string "-1" is the title callers receive when the service returned nothing
                ' usable. The other fields keep their previous values.
                strItemTitle = CStr(-1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports a flag that is set elsewhere in the class and is only read here.
    ''' </summary>
    Function IsExternalPlayerExited() As Boolean
        Return bolExternalPlayerExited
    End Function

#End Region

#Region "Filters Functions"

    ''' <summary>
    ''' The name goes through Common.SecureSQL before it is quoted into the INSERT. The numeric
    ''' arguments are inserted as they are. The Finally block closes the connection on both success
    ''' and failure, and any exception reaches the caller, so True means every insert ran.
    ''' </summary>
    Function CreateFilter(ByVal strName As String, ByVal intOnline As Integer, ByVal intWatched As Integer, _
                          ByVal intLentOut As Integer, ByVal intMinProductionYear As Integer, ByVal intMaxProductionYear As Integer, _
                          ByVal intMinRuntime As Integer, ByVal intMaxRuntime As Integer, ByVal intMinRating As Integer, ByVal intMaxRating As Integer, _
                          ByVal intMinCertification As Integer, ByVal intMaxCertification As Integer, ByVal strGenres As String, ByVal strCategories As String) As Boolean
        'Add the filter and get the new filter id
        Dim conMain As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        conMain.Open()
        Try
        Dim comMain As OleDbCommand = conMain.CreateCommand
        comMain.CommandText = "INSERT INTO tblFilters (nvcName, intOnline, intWatched, intLentOut, intMinProductionYear, intMaxProductionYear, intMinRuntime, intMaxRuntime, intMinRating, intMaxRating, intMinCertification, intMaxCertification) VALUES ('" & Common.SecureSQL(strName) & "'," & intOnline & "," & intWatched & "," & intLentOut & "," & intMinProductionYear & ", " & intMaxProductionYear & ", " & intMinRuntime & ", " & intMaxRuntime & ", " & intMinRating & ", " & intMaxRating & ", " & intMinCertification & ", " & intMaxCertification & ")"
        comMain.ExecuteNonQuery()
        comMain = conMain.CreateCommand
        ' ExecuteScalar returns the first column of the first row, so the largest intId is taken
        ' as the id of the row just inserted.
        comMain.CommandText = "SELECT intId FROM tblFilters ORDER BY intId DESC;"
        Dim intNewFilterId As Integer

        intNewFilterId = CInt(comMain.ExecuteScalar())


        'Add genres and categories from a string
        Dim strGenresList() As String
        ' Genres and categories arrive as "|"-separated ids. For example, "3|7|" inserts links for
        ' 3 and 7 and skips the empty last piece. A non-numeric piece makes CInt throw, after the
        ' filter row and any earlier links have already been written.
        strGenresList = strGenres.Split(CChar("|"))
        For Each strGenre As String In strGenresList
            If strGenre <> "" Then
                comMain = conMain.CreateCommand
                comMain.CommandText = "INSERT INTO tblFilterGenre (intFilter, intGenre) VALUES (" & intNewFilterId & ", " & CInt(strGenre) & ")"
                comMain.ExecuteNonQuery()
            End If
        Next

        Dim strCategoriesList() As String
        strCategoriesList = strCategories.Split(CChar("|"))
        For Each strCategory As String In strCategoriesList
            If strCategory <> "" Then
                comMain = conMain.CreateCommand
                comMain.CommandText = "INSERT INTO tblFilterCategory (intFilter, intCategory) VALUES (" & intNewFilterId & ", " & CInt(strCategory) & ")"
                comMain.ExecuteNonQuery()
            End If
        Next

        Return True
        Finally
            conMain.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the filter row and then its genre and category links, each with its own command on
    ''' one connection. True is returned whenever no exception occurs, even if the id did not exist.
    ''' </summary>
    Function RemoveFilter(ByVal intItemId As Integer) As Boolean
        'just delete the filter with its genres and categories
        Dim conMain As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        conMain.Open()
        Dim comMain As OleDbCommand = conMain.CreateCommand
        comMain.CommandText = "DELETE FROM tblFilters WHERE intId = " & intItemId
        comMain.ExecuteNonQuery()
        comMain = conMain.CreateCommand
        comMain.CommandText = "DELETE FROM tblFilterGenre WHERE intFilter = " & intItemId
        comMain.ExecuteNonQuery()
        comMain = conMain.CreateCommand
        comMain.CommandText = "DELETE FROM tblFilterCategory WHERE intFilter = " & intItemId
        comMain.ExecuteNonQuery()
        conMain.Close()
        Return True
    End Function

    ''' <summary>
    ''' When bolRemoveFiles is set, every disc folder at location 1 for the title is deleted
    ''' recursively before the title itself. The first folder that cannot be deleted returns False
    ''' and skips Common.DeleteTitle, and folders already deleted are not restored.
    ''' </summary>
    Function RemoveTitle(ByVal intItemId As Integer, ByVal bolRemoveFiles As Boolean) As Boolean
        Dim conMain As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
        conMain.Open()

        If bolRemoveFiles = True Then
            Dim comMain As OleDbCommand = conMain.CreateCommand
            comMain.CommandText = "SELECT nvcLocation FROM tblDiscs WHERE intLocation = 1 AND intTitle = " & intItemId
            Dim reaMain As OleDbDataReader = comMain.ExecuteReader
            'delete the folder of each disc
            While reaMain.Read()
                Dim strFolder As String
                strFolder = CStr(reaMain.GetValue(0))
                Try
                    Directory.Delete(strFolder, True)
                Catch ex As Exception
                    conMain.Close()
                    Return False
                End Try
            End While
        End If

        conMain.Close()

        ' The title's database records are removed by Common.DeleteTitle after this connection is
        ' closed.
        Common.DeleteTitle(intItemId)

        Return True
    End Function

#End Region

#Region "Array Helpers"

    ''' <summary>
    ''' Backslashes are doubled first so that the backslashes added by the later replacements are
    ''' not doubled again. CRLF is replaced before lone CR and LF so a Windows line break becomes a
    ''' single "\n". For example, "It's (new)" becomes "It\'s \(new\)".
    ''' </summary>
    Public Shared Function EscapeJavaScript(ByVal strInput As String) As String
        Dim strOutput As String
        strOutput = Replace(strInput, "\", "\\")
        strOutput = Replace(strOutput, "'", "\'")
        strOutput = Replace(strOutput, vbCrLf, "\n")
        strOutput = Replace(strOutput, vbCr, "\n")
        strOutput = Replace(strOutput, vbLf, "\n")
        strOutput = Replace(strOutput, ")", "\)")
        strOutput = Replace(strOutput, "(", "\(")
        Return strOutput
    End Function

#End Region

#Region "Properties calls metods"

    Public Function ItemTitle() As String
        Return strItemTitle
    End Function

    Public Function ItemOriginalTitle() As String
        Return strItemOriginalTitle
    End Function

    Public Function ItemDescription() As String
        Return strItemDescription
    End Function

    Public Function ItemDirector() As String
        Return strItemDirector
    End Function

    ''' <summary>
    ''' Returns 1900 when no year was known.
    ''' </summary>
    Public Function ItemYear() As Integer
        Return intItemYear
    End Function

    Public Function ItemDVDRelease() As String
        Return strItemDVDRelease
    End Function

    Public Function ItemRating() As Integer
        Return intItemRating
    End Function

    ''' <summary>
    ''' Can be -1 after a trailer load without a usable RunningTime, and 0 after a disc load.
    ''' </summary>
    Public Function ItemRuntime() As Integer
        Return intItemRuntime
    End Function

    ''' <summary>
    ''' Can be a local file path, a web URL or the relative default icon path, depending on which
    ''' source was loaded.
    ''' </summary>
    Public Function ItemCover() As String
        Return strItemCover
    End Function

    Public Function ItemCoverWidth() As Integer
        Return intItemCoverWidth
    End Function

    Public Function ItemCoverHeight() As Integer
        Return intItemCoverHeight
    End Function

    Public Function ItemGenre() As String
        Return strItemGenre
    End Function

    ''' <summary>
    ''' Returns a new random GUID in its default hyphenated text form. It does not depend on the
    ''' loaded title.
    ''' </summary>
    Public Function GetNewGuid() As String
        Return System.Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' True when the Online value is 1 or 2, meaning some or all of the title's discs were at
    ''' location 1 or 2.
    ''' </summary>
    Public Function ItemOnline() As Boolean
        Return intItemOnline <> 0
    End Function

    Public Function ItemWatched() As Boolean
        Return bolItemWatched
    End Function

    ''' <summary>
    ''' Returns -1 for a database title whose collection number is NULL, and 0 after a disc or
    ''' trailer load.
    ''' </summary>
    Public Function ItemCollectionNumber() As Integer
        Return intItemCollectionNumber
    End Function

    Public Function ItemFolder() As String
        Return strItemFolder
    End Function

    ''' <summary>
    ''' After a trailer load this is the "|"-joined list of JavaScript array literals. After a
    ''' database load it is the stored trailer URL.
    ''' </summary>
    Public Function ItemTrailer() As String
        Return strItemTrailer
    End Function

    Public Function ItemTrailerType() As Integer
        Return intItemTrailerType
    End Function

    ''' <summary>
    ''' Holds the certification name from the database, the MPAARating text from the cached disc
    ''' XML, or the service value, with "Unrated" as the default for disc and trailer loads.
    ''' </summary>
    Public Function ItemMPAARating() As String
        Return strItemMPAARating
    End Function

    Public Function ItemMPAARatingCause() As String
        Return strItemMPAARatingCause
    End Function
#End Region

End Class
