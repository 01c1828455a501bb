' Runs one add-title job: a loader thread fetches the title's XML from the data provider, then
' this code writes the title, its director, disc, genres and actors into the Access database over
' one OLE DB connection. Start polls objDataProvider.ProcessCompleted while the loader works and
' copies the provider's progress text into strProcessDescription for whoever watches the job. With
' the XML in hand it resolves or creates lookup rows, inserts the tblTitles row, reads back its ID
' and links the other rows to it. Each of the three normal returns releases the title on the
' provider and sets bolFinished, and bolFailed marks a failed job.
Imports System.Xml
Imports System.Threading
Imports System.Diagnostics
Imports System.Data.OleDb
Partial Public Class Collection

#Region "Nested Classes"

    Partial Private Class AddTitleThreadArguments

        ''' <summary>
        ''' Blocks until the loader reports completion and all database work is done. It reads
        ''' strIdentifier, intCollectionNumber, bolOnline, strFolder, aryGenres and objDataProvider
        ''' from this instance and reports through strProcessDescription, bolFailed and bolFinished.
        ''' </summary>
        Public Sub Start()

            ' Reused throughout: each query gets a fresh command from CreateCommand, which is
            ' stored here before it runs.
            Dim cmdAddTitle As OleDbCommand
            ' One Jet connection to belnebex.mdb in the database folder serves every command in
            ' this job.
            Dim cnnAddTitle As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() _
                                                               & "belnebex.mdb;")
            ' The connection is opened before any other work so that the lookups and the helpers
            ' GetNextCollectionNumber and UpdateTitleDiscs can all share it.
            cnnAddTitle.Open()

            strProcessDescription = LocalizationString(10467)

            'Instantiate the data provider
            Dim objDataLoader As New LoadDataThreadArguments()
            ' The loader gets this job's provider and identifier, so the XML it produces belongs
            ' to this title.
            objDataLoader.objDataProvider = objDataProvider
            objDataLoader.strIdentifier = strIdentifier

            ' Reset before the loader starts, because a value left True from an earlier job would
            ' end the wait loop below at once.
            objDataProvider.ProcessCompleted = False

            objDataProvider.TemporaryStorage = GetInstallPath() & "Temp" & IO.Path.DirectorySeparatorChar

            Dim thrLoadData As New System.Threading.Thread(AddressOf objDataLoader.Start)
            thrLoadData.Start()

            ' Polls every 100 ms and ends only when the provider sets ProcessCompleted; the loader
            ' thread itself is never joined.
            Do Until objDataProvider.ProcessCompleted = True

                strProcessDescription = LocalizationString(10468) & objDataProvider.CurrentProcessDescription
                Thread.Sleep(100)
            Loop

            ' One last refresh, so the provider's final description is shown after the loop exits.
            strProcessDescription = LocalizationString(10468) & objDataProvider.CurrentProcessDescription

            'Retrieve Title
            Dim xmlProvider As New XmlDocument
            ' The empty XmlDocument created above is replaced by the loader's result. Nothing here
            ' means loading produced no document, which takes the failure exit at the end.
            xmlProvider = objDataLoader.xmlDocument

            If Not xmlProvider Is Nothing Then

                Dim xmlData As XmlNode
                ' Matches only a document element named Title; any other root gives Nothing and
                ' fails the job without writing anything.
                xmlData = xmlProvider.SelectSingleNode("Title")

                If Not xmlData Is Nothing Then

                    Try

                        'intCollectionNumber

                        If intCollectionNumber = 0 Then
                            ' Zero means no collection number was supplied, so the next one is
                            ' fetched through the shared connection.
                            intCollectionNumber = CInt(GetNextCollectionNumber(cnnAddTitle))
                        End If

                        'strTitle
                        Dim strTitle As String = xmlData.SelectSingleNode("Title").InnerText
                        ' Title, OriginalTitle, TagLine and Description are required children. If
                        ' one is missing, InnerText on Nothing throws, and the outer Catch fails
                        ' the job before any insert in this method.
                        Dim strOriginalTitle As String = xmlData.SelectSingleNode("OriginalTitle").InnerText
                        Dim strTagLine As String = xmlData.SelectSingleNode("TagLine").InnerText

                        'strPlotoutline
                        Dim strPlotOutline As String = xmlData.SelectSingleNode("Description").InnerText

                        ' The production year defaults to 0. A missing node or non-numeric text
                        ' throws inside the inner Try, which swallows the error and keeps 0.
                        Dim intProductionYear As Integer = CInt("0")
                        Try
                            intProductionYear = CInt(xmlData.SelectSingleNode("ProductionYear").InnerText)
                        Catch ex As Exception
                        End Try

                        'intRuntime
                        Dim intRuntime As Integer = -1
                        ' Runtime and rating use the same pattern but default to -1, so a missing
                        ' or unparsable value is stored as -1 rather than 0.
                        Try
                            intRuntime = CInt(xmlData.SelectSingleNode("RunningTime").InnerText)
                        Catch ex As Exception
                        End Try

                        'Rating
                        Dim intRating As Integer = -1
                        Try
                            intRating = CInt(xmlData.SelectSingleNode("Rating").InnerText)
                        Catch ex As Exception
                        End Try

                        'Certification
                        Dim strCertification As String = "Unrated"
                        ' Without an MPAARating node the title is stored as "Unrated" with an
                        ' empty cause.
                        Dim strCertificationCause As String = ""

                        Dim xmlMpaaRating As XmlNode = xmlData.SelectSingleNode("MPAARating")

                        If Not xmlMpaaRating Is Nothing Then
                            ' Once MPAARating is present, its Value and Description children are
                            ' both required; a missing one throws and fails the job.
                            strCertification = xmlMpaaRating.SelectSingleNode("Value").InnerText
                            strCertificationCause = xmlMpaaRating.SelectSingleNode("Description").InnerText
                        End If

                        Dim strTrailerUrl As String = ""

                        ' The loop does not stop at a match, so when several trailers carry the
                        ' matching name the last one wins. If none matches, the URL stays empty.
                        Dim xmlTrailers As XmlNodeList = xmlData.SelectNodes("Trailers/Trailer")

                        For Each currentTrailer As XmlNode In xmlTrailers

                            ' Only a trailer whose Name equals this exact literal is used; the
                            ' comparison is case-sensitive.
                            If currentTrailer.SelectSingleNode("Name").InnerText = "Videodetective.com 56 kbps" Then
                                strTrailerUrl = currentTrailer.SelectSingleNode("StreamUrl").InnerText
                            End If
                        Next

                        'Retrieve the ID of the certification
                        cmdAddTitle = cnnAddTitle.CreateCommand()
                        ' The certification is matched by exact name. Every string spliced into
                        ' SQL in this method passes through SecureSQL first, apart from strCover,
                        ' which holds a generated key or an empty string.
                        cmdAddTitle.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(strCertification) & "'"

                        Dim drCertification As OleDbDataReader = cmdAddTitle.ExecuteReader()

                        Dim intCertification As Integer
                        ' A certification name with no row in tblCertifications is stored as 0; no
                        ' new certification row is created.
                        If drCertification.Read() Then
                            intCertification = CInt(drCertification.GetValue(0))
                        Else
                            intCertification = 0
                        End If

                        ' The connection is busy while a reader is open, so each reader is closed
                        ' before the next command runs on it.
                        drCertification.Close()

                        'intDirector
                        Dim intDirector As Integer = 0
                        Dim strDirector As String = ""

                        Dim xmlDirector As XmlNode
                        ' Only the first Person whose Role is Director is used; any further
                        ' directors are ignored.
                        xmlDirector = xmlData.SelectSingleNode("Persons/Person[@Role = 'Director']")

                        If Not xmlDirector Is Nothing Then

                            Dim strName As String = GetNodeAttribute(xmlDirector, "Name", "")
                            ' The director's name text is stored on the title even if the ID
                            ' lookup below ends at 0.
                            strDirector = strName

                            cmdAddTitle = cnnAddTitle.CreateCommand()
                            cmdAddTitle.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strName) _
                                & "'"

                            Dim drDirector As OleDbDataReader = cmdAddTitle.ExecuteReader()

                            ' Directors are matched by name alone. An existing row is reused as it
                            ' is, and the provider is not asked for the person.
                            If drDirector.Read() = False Then

                                ' Closed early because the insert and read-back that follow need
                                ' the same connection.
                                drDirector.Close()

                                Dim strPersonId As String = GetNodeAttribute(xmlDirector, "Identifier", "")

                                strProcessDescription = LocalizationString(10461) & " '" & strName & "'."

                                Dim xmlPerson As New XmlDocument

                                ' The person is fetched by the node's Identifier attribute.
                                ' ReleasePerson is called below whether or not a document came
                                ' back.
                                xmlPerson = objDataProvider.RetrievePerson(strPersonId)

                                Dim strImage As String = ""
                                Dim intImageWidth As Integer = 0
                                Dim intImageHeight As Integer = 0
                                Dim strBiography As String = ""

                                If Not xmlPerson Is Nothing Then

                                    Dim xmlHeadshot As XmlNode
                                    xmlHeadshot = xmlPerson.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")
                                    If Not xmlHeadshot Is Nothing Then

                                        'Read in meta-data
                                        Dim imgHeadshot As System.Drawing.Image
                                        ' A Headshot image must have a Location child naming a
                                        ' file on disk. The file is loaded, re-saved as JPEG in
                                        ' the Photos folder under a new GUID, and its pixel size
                                        ' is recorded.
                                        imgHeadshot = System.Drawing.Image.FromFile(xmlHeadshot.SelectSingleNode("Location").InnerText)
                                        'Add people images as well
                                        Dim strImageKey As String = System.Guid.NewGuid.ToString()
                                        ' Only the GUID key is stored in the database; the file
                                        ' path is rebuilt from the database folder, Photos, the
                                        ' key and ".jpg".
                                        strImage = strImageKey
                                        imgHeadshot.Save(GetDatabasePath() & "Photos" & IO.Path.DirectorySeparatorChar & strImage & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
                                        intImageWidth = imgHeadshot.Width
                                        intImageHeight = imgHeadshot.Height
                                        imgHeadshot.Dispose()
                                    End If

                                    If Not xmlPerson.SelectSingleNode("Person/Biography") Is Nothing Then
                                        strBiography = xmlPerson.SelectSingleNode("Person/Biography").InnerText
                                    End If
                                End If

                                strProcessDescription = LocalizationString(10463) & " '" & strName & "'."
                                ' Released only after the image and biography have been copied out
                                ' of the person document.
                                objDataProvider.ReleasePerson(strPersonId)

                                'Insert new person
                                cmdAddTitle = cnnAddTitle.CreateCommand()
                                ' Numbers are spliced in unquoted, and strings are quoted after
                                ' SecureSQL. The row records which provider and provider ID it
                                ' came from.
                                cmdAddTitle.CommandText = "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, " & _
                                                            "intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId)" & _
                                                            " VALUES ('" & SecureSQL(strName) & "', '" _
                                                            & SecureSQL(strImage) & "', " & intImageWidth & ", " & intImageHeight & ",'" & SecureSQL(strBiography) & "', '" & SecureSQL(CStr(objDataProvider.ProviderName)) _
                                                            & "', '" & SecureSQL(strPersonId) & "')"
                                cmdAddTitle.ExecuteNonQuery()

                                'Retrieve ID
                                cmdAddTitle = cnnAddTitle.CreateCommand()
                                ' No row had this name before the insert, so selecting by name
                                ' again is how the new row's ID is read back.
                                cmdAddTitle.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strName) _
                                    & "'"

                                drDirector = cmdAddTitle.ExecuteReader()

                                'Check if record found
                                If drDirector.Read() = True Then

                                    intDirector = CInt(drDirector.GetValue(0))

                                Else

                                    ' If the read-back fails, intDirector stays 0, and the title
                                    ' still gets the director's name text.
                                    intDirector = 0

                                End If

                            Else

                                ' On this branch the reader is still positioned on the existing
                                ' director's row.
                                intDirector = CInt(drDirector.GetValue(0))

                            End If

                            ' One Close covers both branches, because drDirector was reassigned to
                            ' the read-back reader in the insert branch.
                            drDirector.Close()

                        End If

                        'dtmReleaseDate
                        Dim strDVDReleaseDate As String = xmlData.SelectSingleNode("ReleaseDate").InnerText

                        ' ReleaseDate is a required child. Non-empty text is parsed with CDate and
                        ' written as a Jet date literal in #yyyy-MM-dd# form, and text CDate
                        ' cannot parse throws and fails the job.
                        If strDVDReleaseDate <> "" Then
                            strDVDReleaseDate = "#" & CDate(strDVDReleaseDate).ToString("yyyy-MM-dd") & "#"
                        Else
                            ' An empty release date becomes an unquoted SQL NULL.
                            strDVDReleaseDate = "NULL"
                        End If

                        'Cover
                        Dim strCover As String = ""
                        Dim intCoverWidth As Integer = 0
                        Dim intCoverHeight As Integer = 0

                        Dim xmlCover As XmlNode
                        ' The front cover is optional; without it the cover key is empty and both
                        ' dimensions are 0.
                        xmlCover = xmlData.SelectSingleNode("Images/Image[@Type = 'FrontCover']")

                        'Lookup front cover
                        If Not xmlCover Is Nothing Then

                            Dim imgFrontCover As System.Drawing.Image
                            ' The width and height are read before the image goes to
                            ' SaveTitleImages, and the image is disposed only after that call
                            ' returns.
                            imgFrontCover = System.Drawing.Image.FromFile(xmlCover.SelectSingleNode("Location").InnerText)
                            Dim strImageKey As String = System.Guid.NewGuid.ToString()
                            strCover = strImageKey
                            intCoverWidth = imgFrontCover.Width
                            intCoverHeight = imgFrontCover.Height
                            SaveTitleImages(strImageKey, imgFrontCover)
                            imgFrontCover.Dispose()

                        End If

                        cmdAddTitle = cnnAddTitle.CreateCommand()
                        ' Most text columns are cut to 255 characters with Left; the description
                        ' is not. Every new title gets bitWatched 0, and strIdentifier becomes its
                        ' provider ID.
                        cmdAddTitle.CommandText = "INSERT INTO tblTitles (intCollectionNumber, nvcLocalTitle, nvcOriginalTitle, " & _
                                                    "ntxDescription, nvcDirector, " & _
                                                    "intDirector, intProductionYear, " _
                                                    & "datDVDRelease, intRating, intRuntime, nvcCover, intCoverWidth, intCoverHeight, " _
                                                    & "nvcTrailerUrl, nvcTagLine, bitWatched, intCertification, nvcCertificationCause, nvcDataProvider, nvcDataProviderId)" _
                                                    & " VALUES (" & intCollectionNumber & ", '" & SecureSQL(Left(strTitle, 255)) _
                                                     & "','" & SecureSQL(Left(strOriginalTitle, 255)) _
                                                     & "','" & SecureSQL(strPlotOutline) & "','" & SecureSQL(Left(strDirector, 255)) _
                                                     & "'," & intDirector & "," & intProductionYear & ", " & _
                                                     strDVDReleaseDate & ", " & intRating & ", " & intRuntime & ", '" & strCover _
                                                     & "', " & intCoverWidth & ", " & intCoverHeight & ", '" & SecureSQL(Left(strTrailerUrl, 255)) & "', '" & SecureSQL(Left(strTagLine, 255)) _
                                                     & "', 0," & intCertification & ", '" & SecureSQL(Left(strCertificationCause, 255)) & "', '" & SecureSQL(CStr(objDataProvider.ProviderName)) _
                                                     & "', '" & SecureSQL(strIdentifier) & "')"
                        cmdAddTitle.ExecuteNonQuery()

                        cmdAddTitle = cnnAddTitle.CreateCommand()
                        ' The new title's ID is taken to be the largest intID in tblTitles. This
                        ' relies on the insert just made producing the highest ID on this
                        ' connection.
                        cmdAddTitle.CommandText = "SELECT intID FROM tblTitles ORDER BY intID DESC;"
                        Dim drTitleID As OleDbDataReader = cmdAddTitle.ExecuteReader()

                        Dim intTitleID As Integer
                        ' If nothing is read back, no disc, genres or actors are linked, and the
                        ' job is not marked failed.
                        If drTitleID.Read() Then

                            intTitleID = CInt(drTitleID.GetValue(0))
                            drTitleID.Close()

                            Dim arlDisc As New ArrayList
                            ' The single disc record gets type 3, or type 1 with strFolder as its
                            ' path when bolOnline is set; otherwise the path is empty.
                            Dim intDiscType As Integer = 3
                            Dim strPath As String = ""
                            If bolOnline = True Then
                                intDiscType = 1
                            End If
                            If bolOnline = True Then strPath = strFolder
                            Dim discTitle As DiscListItem = New DiscListItem(LocalizationString(10582), intDiscType, strPath, "")
                            arlDisc.Add(discTitle)
                            ' The disc list, ID and shared connection are handed to
                            ' UpdateTitleDiscs.
                            UpdateTitleDiscs(intTitleID, arlDisc, False, cnnAddTitle) ' don't update drive because disc isn't inserted
                            'Add genres
                            Dim xmlGenres As XmlNodeList

                            xmlGenres = xmlData.SelectNodes("Genres/Genre")

                            For Each xmlGenre As XmlNode In xmlGenres

                                Dim strGenre As String = xmlGenre.InnerText

                                ' A genre is linked only if aryGenres contains it and tblGenres
                                ' has a row with that name; no genre rows are created. The list is
                                ' rebuilt from aryGenres on every pass.
                                Dim arlGenres As ArrayList = New ArrayList(aryGenres)

                                ' ArrayList.Contains compares strings with Equals, so the match is
                                ' case-sensitive.
                                If arlGenres.Contains(strGenre) Then

                                    cmdAddTitle = cnnAddTitle.CreateCommand()
                                    cmdAddTitle.CommandText = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(strGenre) & "'"

                                    Dim drGenre As OleDbDataReader = cmdAddTitle.ExecuteReader()

                                    If drGenre.Read() Then
                                        'Add title and genre
                                        Dim intGenre As Integer = CInt(drGenre.GetValue(0))

                                        drGenre.Close()

                                        cmdAddTitle = cnnAddTitle.CreateCommand()
                                        cmdAddTitle.CommandText = "INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (" _
                                            & CStr(intTitleID) & ", " & CStr(intGenre) & ")"

                                        cmdAddTitle.ExecuteNonQuery()

                                    Else

                                        ' The reader is also closed when the genre has no row, so
                                        ' the connection is free for the next genre.
                                        drGenre.Close()

                                    End If

                                End If
                            Next

                            'Add actors
                            Dim xmlActors As XmlNodeList

                            ' Every actor Person is processed in document order, using the same
                            ' lookup-or-create steps as the director.
                            xmlActors = xmlData.SelectNodes("Persons/Person[@Role = 'Actor']")

                            For Each xmlActor As XmlNode In xmlActors

                                Dim strActor As String = GetNodeAttribute(xmlActor, "Name", "")
                                ' An actor node without a Character child gets an empty character.
                                Dim strCharacter As String = If(xmlActor.SelectSingleNode("Character") Is Nothing, "", xmlActor.SelectSingleNode("Character").InnerText)

                                cmdAddTitle = cnnAddTitle.CreateCommand()
                                ' Actors are matched by name alone, so two people with the same
                                ' name share one tblActors row.
                                cmdAddTitle.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(strActor) & "'"

                                Dim drActor As OleDbDataReader = cmdAddTitle.ExecuteReader()

                                Dim dblActorId As Integer

                                ' When no actor row exists, the person is fetched from the
                                ' provider, and their headshot and biography are stored with a new
                                ' row.
                                If drActor.Read() = False Then

                                    drActor.Close()

                                    Dim strPersonId As String = GetNodeAttribute(xmlActor, "Identifier", "")

                                    ' Progress text names the actor while their details are
                                    ' fetched, and again while the new row is saved.
                                    strProcessDescription = LocalizationString(10460) & " '" & strActor & "'."

                                    Dim xmlPerson As New XmlDocument

                                    xmlPerson = objDataProvider.RetrievePerson(strPersonId)

                                    Dim strImage As String = ""
                                    Dim intImageWidth As Integer = 0
                                    Dim intImageHeight As Integer = 0
                                    Dim strBiography As String = ""

                                    If Not xmlPerson Is Nothing Then
                                        Dim xmlHeadshot As XmlNode
                                        xmlHeadshot = xmlPerson.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")

                                        If Not xmlHeadshot Is Nothing Then

                                            'Read in meta-data
                                            Dim imgHeadshot As System.Drawing.Image

                                            ' As for directors, the Location file is re-saved as a
                                            ' GUID-named JPEG under Photos.
                                            imgHeadshot = System.Drawing.Image.FromFile(xmlHeadshot.SelectSingleNode("Location").InnerText)
                                            'Add people images as well
                                            Dim strImageKey As String = System.Guid.NewGuid.ToString()
                                            strImage = strImageKey
                                            imgHeadshot.Save(GetDatabasePath() & "Photos" & IO.Path.DirectorySeparatorChar & strImage & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
                                            intImageWidth = imgHeadshot.Width
                                            intImageHeight = imgHeadshot.Height

                                            imgHeadshot.Dispose()

                                        End If

                                        If Not xmlPerson.SelectSingleNode("Person/Biography") Is Nothing Then
                                            strBiography = xmlPerson.SelectSingleNode("Person/Biography").InnerText
                                        End If
                                    End If

                                    strProcessDescription = LocalizationString(10462) & " '" & strActor & "'."

                                    ' The person is released before the insert, whether or not a
                                    ' document was returned.
                                    objDataProvider.ReleasePerson(strPersonId)

                                    'Insert new person
                                    cmdAddTitle = cnnAddTitle.CreateCommand()
                                    cmdAddTitle.CommandText = "INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, " & _
                                                                "intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId)" & _
                                                                " VALUES ('" & SecureSQL(strActor) & "', '" _
                                                                & SecureSQL(strImage) & "', " & intImageWidth & ", " & intImageHeight & "," & _
                                                                  "'" & SecureSQL(strBiography) & "', '" & SecureSQL(CStr(objDataProvider.ProviderName)) _
                                                                & "', '" & SecureSQL(strPersonId) & "')"

                                    cmdAddTitle.ExecuteNonQuery()

                                    'Retrieve ID
                                    cmdAddTitle = cnnAddTitle.CreateCommand()
                                    ' The new actor's ID is read back by name, just as for
                                    ' directors.
                                    cmdAddTitle.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(strActor) _
                                        & "'"

                                    drActor = cmdAddTitle.ExecuteReader()

                                    'Check if record found
                                    If drActor.Read() = True Then

                                        dblActorId = CInt(drActor.GetValue(0))

                                    Else

                                        ' A failed read-back leaves the ID at 0, and the link
                                        ' below is then skipped.
                                        dblActorId = 0

                                    End If

                                    drActor.Close()

                                Else

                                    ' An existing actor's ID comes from the row already under the
                                    ' reader.
                                    dblActorId = CInt(drActor.GetValue(0))

                                    drActor.Close()

                                End If

                                'Create tblTitleActor record
                                If dblActorId <> 0 Then

                                    ' Runs only for a nonzero actor ID. An actor listed twice in
                                    ' the XML gets two tblTitleActor rows, each with its own
                                    ' character text.
                                    cmdAddTitle = cnnAddTitle.CreateCommand()
                                    cmdAddTitle.CommandText = "INSERT INTO tblTitleActor " _
                                            & "(intTitle, intActor, nvcCharacter) VALUES (" _
                                            & CStr(intTitleID) & "," & CStr(dblActorId) & ",'" & SecureSQL(strCharacter) & "')"

                                    cmdAddTitle.ExecuteNonQuery()

                                End If

                            Next

                        Else

                            ' The reader is still closed when no title ID was read.
                            drTitleID.Close()

                        End If

                    Catch ex As Exception

                        ' An exception here is logged and marks the job failed. Execution then
                        ' continues to release the title. Rows inserted before the exception stay
                        ' in the database.
                        WriteLog(ex.Message & " - " & ex.StackTrace)
                        ' Only bolFailed is set here. Execution then falls through to the common
                        ' exit below, which sets bolFinished.
                        bolFailed = True

                    End Try

                Else

                    ' A document without a Title root is treated like a missing document: close,
                    ' release, mark failed and finished, and return with nothing written.
                    cnnAddTitle.Close()

                    strProcessDescription = LocalizationString(10464)

                    objDataProvider.ReleaseTitle(strIdentifier)

                    strProcessDescription = LocalizationString(10465)

                    bolFinished = True
                    bolFailed = True

                    Exit Sub

                End If

            Else

                ' No document came back from the loader, so the job ends as failed without
                ' touching the database.
                cnnAddTitle.Close()

                strProcessDescription = LocalizationString(10464)
                objDataProvider.ReleaseTitle(strIdentifier)

                strProcessDescription = LocalizationString(10465)

                bolFinished = True
                bolFailed = True

                Exit Sub

            End If

            ' Reached after the Try block, whether it succeeded or an exception was caught. The
            ' title is released before the connection is closed.
            strProcessDescription = LocalizationString(10464)
            objDataProvider.ReleaseTitle(strIdentifier)

            cnnAddTitle.Close()

            ' This final description differs from the one used on the two early failure exits.
            strProcessDescription = LocalizationString(10466)

            ' bolFinished is set last, after the title is released and the connection closed.
            bolFinished = True

        End Sub

    End Class

#End Region

End Class
