' Refreshes one existing title row from an external data provider and rebuilds its links. Start
' gives the provider and identifier to a LoadDataThreadArguments worker on a second thread, polls
' the provider's ProcessCompleted flag while copying its progress text into strProcessDescription,
' and then reads the XML that the worker left behind. From that XML it finds or creates the
' certification, director and actor rows in the Jet database, saves images, overwrites the
' tblTitles row chosen by intTitleId, and replaces the title's genre and actor links. It reports
' the outcome through bolFinished and bolFailed, and each exit that sets bolFinished also calls
' ReleaseTitle on the provider.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class Collection
    Partial Private Class UpdateTitleThreadArguments


        Public Sub Start()
            Dim cmdCommand As OleDb.OleDbCommand

            ' One connection to belnebex.mdb under GetDatabasePath is opened here and shared by
            ' every query below. Each exit that sets bolFinished closes it.
            Dim cnnDatabase As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDatabase.Open()

            ' Sets the first localized status text, shown before the provider has reported
            ' anything.
            strProcessDescription = LocalizationString(10467, "", False)

            ' The worker carries the provider and identifier to the loader thread, and its
            ' xmlDocument field is read once the wait loop ends.
            Dim objArguments As New LoadDataThreadArguments
            objArguments.objDataProvider = objDataProvider
            objArguments.strIdentifier = strIdentifier

            ' Reset before the thread starts. Without it, a True left over from an earlier run
            ' would end the wait at once, and xmlDocument would be read before the loader had
            ' filled it.
            objDataProvider.ProcessCompleted = False

            ' Set before the loader thread starts, so the provider already has its scratch folder,
            ' the install folder's Temp subfolder ending in a separator, when loading begins.
            objDataProvider.TemporaryStorage = GetInstallPath() & "Temp" & IO.Path.DirectorySeparatorChar

            Dim thdThread As New System.Threading.Thread(AddressOf objArguments.Start)
            thdThread.Start()

            ' Polls every 100 ms with no time limit. Start stays here until the provider sets
            ' ProcessCompleted, and meanwhile it prefixes the provider's own progress text with a
            ' localized label.
            Do Until objDataProvider.ProcessCompleted = True
                strProcessDescription = LocalizationString(10468, "", False) & objDataProvider.CurrentProcessDescription
                System.Threading.Thread.Sleep(100)
            Loop
            ' One last refresh, so the provider's final description is shown even when the loop
            ' exits between polls.
            strProcessDescription = LocalizationString(10468, "", False) & objDataProvider.CurrentProcessDescription


            Dim xmlDocument As New Xml.XmlDocument
            ' A Nothing result sends control to the failure branch at the bottom, which releases
            ' the title and sets bolFailed.
            xmlDocument = objArguments.xmlDocument

            If Not xmlDocument Is Nothing Then
                'Now we have a valid identifier, let's get the local title and the director of this title.
                Dim xmlCurrentNode As Xml.XmlNode
                ' The document element must be named Title, and its own Title child holds the
                ' local title.
                xmlCurrentNode = xmlDocument.SelectSingleNode("Title")

                If Not xmlCurrentNode Is Nothing Then
                    'I want a valid title.
                    Dim strLocalTitle As String
                    Dim strOriginalTitle As String
                    Dim strTagline As String
                    Dim strPlot As String
                    Dim strDirector As String
                    Dim intDirector As Integer
                    Dim intProductionYear As Integer
                    Dim intRating As Integer
                    Dim intRuntime As Integer
                    Dim strMPAARating As String
                    Dim strMPAADescription As String
                    Dim intMPAARating As Integer
                    Dim strCoverImage As String
                    Dim strReleaseDate As String
                    Dim intImageWidth As Integer
                    Dim intImageHeight As Integer
                    Dim strTrailerUrl As String

                    strTrailerUrl = ""

                    ' These four reads, and the ReleaseDate read below, have no guard. A missing
                    ' child node raises an exception out of Start, which leaves bolFinished unset
                    ' and the connection open.
                    strLocalTitle = xmlCurrentNode.SelectSingleNode("Title").InnerText()

                    strOriginalTitle = xmlCurrentNode.SelectSingleNode("OriginalTitle").InnerText()

                    strTagline = xmlCurrentNode.SelectSingleNode("TagLine").InnerText()

                    strPlot = xmlCurrentNode.SelectSingleNode("Description").InnerText()

                    ' Each numeric field keeps its default when its node is missing or its text is
                    ' not a number, because the exception from a Nothing node or from CInt is
                    ' swallowed. For example, ProductionYear "n/a" leaves 0, while "1999" gives
                    ' 1999.
                    intProductionYear = 0
                    Try
                        intProductionYear = CInt(xmlCurrentNode.SelectSingleNode("ProductionYear").InnerText())
                    Catch exc As Exception
                    End Try

                    ' Runtime and rating default to -1 rather than 0, so an unknown value stays
                    ' distinct from a real zero in tblTitles.
                    intRuntime = -1
                    Try
                        intRuntime = CInt(xmlCurrentNode.SelectSingleNode("RunningTime").InnerText())
                    Catch exc As Exception
                    End Try

                    intRating = -1
                    Try
                        intRating = CInt(xmlCurrentNode.SelectSingleNode("Rating").InnerText())
                    Catch exc As Exception
                    End Try

                    ' With no MPAARating node, "Unrated" is still looked up by name in
                    ' tblCertifications like any other value, and the cause text stays empty.
                    strMPAARating = "Unrated"
                    strMPAADescription = ""

                    Dim xmnMPAARating As Xml.XmlNode
                    xmnMPAARating = xmlCurrentNode.SelectSingleNode("MPAARating")
                    If Not xmnMPAARating Is Nothing Then
                        strMPAARating = xmnMPAARating.SelectSingleNode("Value").InnerText()
                        strMPAADescription = xmnMPAARating.SelectSingleNode("Description").InnerText()
                    End If

                    Dim xmnlTrailers As Xml.XmlNodeList
                    Dim xmnTrailer As Xml.XmlNode

                    ' Every trailer is checked against one fixed name, so if several match, the
                    ' last one's StreamUrl wins. If none match, the URL stays empty.
                    xmnlTrailers = xmlCurrentNode.SelectNodes("Trailers/Trailer")

                    For Each xmnTrailer In xmnlTrailers
                        If xmnTrailer.SelectSingleNode("Name").InnerText = "Videodetective.com 56 kbps" Then
                            strTrailerUrl = xmnTrailer.SelectSingleNode("StreamUrl").InnerText
                        End If
                    Next

                    Dim drsTempResultSet As OleDb.OleDbDataReader

                    'And now the mpaa rating.
                    cmdCommand = cnnDatabase.CreateCommand
                    ' The certification id is found by exact name. When no row matches, 0 is
                    ' stored in intCertification.
                    cmdCommand.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(strMPAARating) & "'"
                    drsTempResultSet = cmdCommand.ExecuteReader
                    If drsTempResultSet.Read() Then
                        intMPAARating = drsTempResultSet.GetValue(0)
                    Else
                        intMPAARating = 0
                    End If
                    drsTempResultSet.Close()

                    'Now get the director.
                    intDirector = 0
                    strDirector = ""
                    Dim xmnDirector As Xml.XmlNode
                    ' Only the first person with the Director role is used. Without one, the title
                    ' gets an empty director name and intDirector 0.
                    xmnDirector = xmlCurrentNode.SelectSingleNode("Persons/Person[@Role = 'Director']")

                    If Not xmnDirector Is Nothing Then
                        strDirector = GetNodeAttribute(xmnDirector, "Name", "")

                        cmdCommand = cnnDatabase.CreateCommand
                        ' An existing director row is reused by name. The provider is asked for
                        ' full person data only when the name is new.
                        cmdCommand.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirector) & "'"
                        drsTempResultSet = cmdCommand.ExecuteReader
                        If Not drsTempResultSet.Read() Then
                            drsTempResultSet.Close()
                            Dim strDirectorIdentifier As String
                            strDirectorIdentifier = GetNodeAttribute(xmnDirector, "Identifier", "")

                            'Now get the full info of the director.
                            strProcessDescription = LocalizationString(10461, "", False) & " '" & strDirector & "'."

                            Dim xmlDirector As New Xml.XmlDocument
                            ' Each RetrievePerson is paired with the ReleasePerson below, whether
                            ' or not a document came back.
                            xmlDirector = objDataProvider.RetrievePerson(strDirectorIdentifier)

                            Dim strDirectorImage As String
                            Dim intDirectorWidth As Integer
                            Dim intDirectorHeight As Integer
                            Dim strDirectorBiography As String

                            strDirectorImage = ""
                            intDirectorWidth = 0
                            intDirectorHeight = 0
                            strDirectorBiography = ""

                            If Not xmlDirector Is Nothing Then
                                Dim xmnDirectorImage As Xml.XmlNode
                                xmnDirectorImage = xmlDirector.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")
                                If Not xmnDirectorImage Is Nothing Then
                                    Dim imgDirectorPhoto As System.Drawing.Image
                                    ' The headshot is loaded from the path in its Location node
                                    ' and saved as a JPEG in the Photos folder under a fresh GUID
                                    ' name, so it cannot overwrite an existing photo. nvcImage
                                    ' stores the GUID without its extension.
                                    imgDirectorPhoto = Drawing.Bitmap.FromFile(xmnDirectorImage.SelectSingleNode("Location").InnerText)

                                    Dim guidFileName As System.Guid
                                    Dim strFileName As String
                                    guidFileName = Guid.NewGuid
                                    strFileName = guidFileName.ToString
                                    strDirectorImage = strFileName

                                    ' The width and height are read after Save but before Dispose.
                                    ' After Dispose the image can no longer be used.
                                    imgDirectorPhoto.Save(GetDatabasePath() & "Photos" & IO.Path.DirectorySeparatorChar & strDirectorImage & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)

                                    intDirectorWidth = imgDirectorPhoto.Width
                                    intDirectorHeight = imgDirectorPhoto.Height

                                    imgDirectorPhoto.Dispose()
                                End If

                                If Not xmlDirector.SelectSingleNode("Person/Biography") Is Nothing Then
                                    strDirectorBiography = xmlDirector.SelectSingleNode("Person/Biography").InnerText
                                End If
                            End If

                            strProcessDescription = LocalizationString(10463, "", False) & " '" & strDirector & "'."
                            objDataProvider.ReleasePerson(strDirectorIdentifier)


                            cmdCommand = cnnDatabase.CreateCommand
                            ' The new director row also records the provider's name and the
                            ' provider's own id for this person.
                            cmdCommand.CommandText = "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId) VALUES ('" & SecureSQL(strDirector) & "', '" & SecureSQL(strDirectorImage) & "', " & intDirectorWidth & ", " & intDirectorHeight & ",'" & SecureSQL(strDirectorBiography) & "', '" & SecureSQL(objDataProvider.ProviderName) & "', '" & SecureSQL(strDirectorIdentifier) & "')"
                            cmdCommand.ExecuteNonQuery()


                            'Now create a link to the director.
                            cmdCommand = cnnDatabase.CreateCommand
                            ' Reads the row back by name to get the intID that the database
                            ' assigned. If nothing is found, 0 is kept and written to the title as
                            ' intDirector.
                            cmdCommand.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(strDirector) & "'"
                            drsTempResultSet = cmdCommand.ExecuteReader
                            If Not drsTempResultSet.Read() Then
                                intDirector = 0
                            Else
                                intDirector = drsTempResultSet.GetValue(0)
                            End If
                            drsTempResultSet.Close()
                        Else
                            intDirector = drsTempResultSet.GetValue(0)
                            drsTempResultSet.Close()
                        End If
                    End If

                    'We now have the director or 0.
                    strReleaseDate = xmlCurrentNode.SelectSingleNode("ReleaseDate").InnerText

                    If strReleaseDate <> "" Then
                        ' Builds a Jet date literal. For example, "3/15/2004" parsed by CDate
                        ' under a US culture becomes "#2004-03-15#", and an empty string becomes
                        ' the bare keyword NULL. Both are placed into the UPDATE without quotes.
                        ' Non-empty text that CDate cannot parse raises out of Start.
                        strReleaseDate = "#" & CDate(strReleaseDate).ToString("yyyy-MM-dd") & "#"
                    Else
                        strReleaseDate = "NULL"
                    End If

                    strCoverImage = ""
                    intImageWidth = 0
                    intImageHeight = 0

                    Dim xmnFrontCover As Xml.XmlNode

                    xmnFrontCover = xmlCurrentNode.SelectSingleNode("Images/Image[@Type = 'FrontCover']")

                    If Not xmnFrontCover Is Nothing Then
                        Dim imgCoverPhoto As System.Drawing.Image

                        ' The cover's dimensions are captured before SaveTitleImages and Dispose.
                        ' nvcCover stores the GUID name, or stays empty with 0 width and height
                        ' when there is no FrontCover image.
                        imgCoverPhoto = Drawing.Bitmap.FromFile(xmnFrontCover.SelectSingleNode("Location").InnerText)


                        Dim guidFileName As System.Guid
                        Dim strFileName As String
                        guidFileName = Guid.NewGuid
                        strFileName = guidFileName.ToString
                        strCoverImage = strFileName

                        intImageWidth = imgCoverPhoto.Width
                        intImageHeight = imgCoverPhoto.Height

                        SaveTitleImages(strFileName, imgCoverPhoto)

                        imgCoverPhoto.Dispose()
                    End If


                    'Update the title.
                    Dim strSQL As String

                    Try
                        cmdCommand = cnnDatabase.CreateCommand
                        ' Text columns are cut to 255 characters with Left, except ntxDescription,
                        ' which takes the whole plot. Numeric values and strReleaseDate go in
                        ' without quotes, and strCoverImage is only ever a GUID string or empty.
                        ' The WHERE clause ties the update to intTitleId, not to the provider
                        ' identifier.
                        strSQL = "UPDATE tblTitles SET nvcLocalTitle = '" & SecureSQL(Microsoft.VisualBasic.Left(strLocalTitle, 255)) & "', nvcOriginalTitle = '" & SecureSQL(Microsoft.VisualBasic.Left(strOriginalTitle, 255)) & "', ntxDescription = '" & SecureSQL(strPlot) & "', nvcDirector = '" & SecureSQL(Microsoft.VisualBasic.Left(strDirector, 255)) & "', intDirector = " & intDirector & ", intProductionYear = " & intProductionYear & ", datDVDRelease = " & strReleaseDate & ", intRating = " & intRating & ", intRuntime = " & intRuntime & ", nvcCover = '" & strCoverImage & "', intCoverWidth = " & intImageWidth & ", intCoverHeight = " & intImageHeight & ", nvcTrailerUrl = '" & SecureSQL(Microsoft.VisualBasic.Left(strTrailerUrl, 255)) & "', nvcTagLine = '" & SecureSQL(Microsoft.VisualBasic.Left(strTagline, 255)) & "', intCertification = " & intMPAARating & ", nvcCertificationCause = '" & SecureSQL(Microsoft.VisualBasic.Left(strMPAADescription, 255)) & "', nvcDataProvider = '" & SecureSQL(objDataProvider.ProviderName) & "', nvcDataProviderId = '" & SecureSQL(strIdentifier) & "' WHERE intId = " & intTitleId
                        cmdCommand.CommandText = strSQL
                        cmdCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        ' On a failed update, the connection is closed and the title is released,
                        ' and any error from the release is swallowed so that the flags still get
                        ' set. The exception message becomes the status text.
                        cnnDatabase.Close()
                        Try
                            objDataProvider.ReleaseTitle(strIdentifier)
                        Catch exc As Exception
                        End Try

                        bolFailed = True
                        strProcessDescription = "Fail: " & ex.Message
                        bolFinished = True

                        Exit Sub
                    End Try

                    cmdCommand = cnnDatabase.CreateCommand
                    ' All genre and actor links of this title are removed here, after the title
                    ' row is updated. Only the links rebuilt further down remain afterwards.
                    cmdCommand.CommandText = "DELETE FROM tblTitleGenre WHERE intTitle = " & intTitleId
                    cmdCommand.ExecuteNonQuery()

                    cmdCommand = cnnDatabase.CreateCommand
                    cmdCommand.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & intTitleId
                    cmdCommand.ExecuteNonQuery()

                    Dim intTitle As Integer
                    Dim xmnlGenres As Xml.XmlNodeList
                    Dim xmnGenre As Xml.XmlNode
                    Dim strGenre As String


                    'Possibly update genres.

                    'For each genre, check if a genre exists and if so update the link.

                    cmdCommand = cnnDatabase.CreateCommand
                    ' Confirms that the title row still exists, so intTitle equals intTitleId. If
                    ' the row is missing, the links just deleted stay empty and Start still ends
                    ' as a success.
                    cmdCommand.CommandText = "SELECT intID FROM tblTitles WHERE intID = " & intTitleId
                    drsTempResultSet = cmdCommand.ExecuteReader
                    If drsTempResultSet.Read() Then
                        intTitle = drsTempResultSet.GetValue(0)
                        drsTempResultSet.Close()

                        'Update the actor and genre list.
                        Dim xmnlActors As Xml.XmlNodeList
                        Dim xmnActor As Xml.XmlNode
                        Dim strActorCharacter As String
                        Dim strActorName As String

                        'First do the genre, which is somewhat like the actor.
                        xmnlGenres = xmlCurrentNode.SelectNodes("Genres/Genre")
                        ' A genre is linked only when its text appears in aryGenres, compared by
                        ' exact string equality, and also names a tblGenres row. Any other genre
                        ' is skipped silently. A genre listed twice in the XML is inserted twice.
                        For Each xmnGenre In xmnlGenres
                            'First check if it exists.
                            strGenre = xmnGenre.InnerText

                            ' The list is rebuilt from aryGenres for every genre node, only so
                            ' that Contains can be used on it.
                            Dim arlGenres As New ArrayList(aryGenres)

                            If arlGenres.Contains(strGenre) Then
                                cmdCommand = cnnDatabase.CreateCommand
                                cmdCommand.CommandText = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(strGenre) & "'"
                                drsTempResultSet = cmdCommand.ExecuteReader
                                If drsTempResultSet.Read() Then
                                    Dim intGenre As Integer
                                    intGenre = drsTempResultSet.GetValue(0)
                                    drsTempResultSet.Close()

                                    cmdCommand = cnnDatabase.CreateCommand
                                    cmdCommand.CommandText = "INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (" & intTitle & ", " & intGenre & ")"
                                    cmdCommand.ExecuteNonQuery()
                                Else
                                    drsTempResultSet.Close()
                                End If
                            End If
                        Next


                        ' Every person with the Actor role goes through the same find-or-create
                        ' steps as the director, and each resolved actor gets one link row.
                        xmnlActors = xmlCurrentNode.SelectNodes("Persons/Person[@Role = 'Actor']")
                        For Each xmnActor In xmnlActors
                            strActorName = GetNodeAttribute(xmnActor, "Name", "")

                            ' The Character node is optional. Without it, the link stores an empty
                            ' character name.
                            strActorCharacter = If(xmnActor.SelectSingleNode("Character") Is Nothing, "", xmnActor.SelectSingleNode("Character").InnerText)

                            cmdCommand = cnnDatabase.CreateCommand
                            cmdCommand.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(strActorName) & "'"
                            drsTempResultSet = cmdCommand.ExecuteReader
                            Dim intActor As Integer
                            If Not drsTempResultSet.Read() Then
                                drsTempResultSet.Close()
                                Dim strActorIdentifier As String
                                strActorIdentifier = GetNodeAttribute(xmnActor, "Identifier", "")

                                'Now get the full info of the actor.
                                strProcessDescription = LocalizationString(10460, "", False) & " '" & strActorName & "'."

                                Dim xmlActor As New Xml.XmlDocument
                                ' As with the director, the person data is released below even
                                ' when RetrievePerson returns Nothing.
                                xmlActor = objDataProvider.RetrievePerson(strActorIdentifier)

                                Dim strActorImage As String
                                Dim intActorWidth As Integer
                                Dim intActorHeight As Integer
                                Dim strActorBiography As String

                                strActorImage = ""
                                intActorWidth = 0
                                intActorHeight = 0
                                strActorBiography = ""

                                If Not xmlActor Is Nothing Then
                                    Dim xmnActorImage As Xml.XmlNode
                                    xmnActorImage = xmlActor.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")
                                    If Not xmnActorImage Is Nothing Then
                                        Dim imgActorPhoto As System.Drawing.Image
                                        ' This uses the same headshot handling as the director: a
                                        ' fresh GUID JPEG in the Photos folder, with the
                                        ' dimensions read before Dispose.
                                        imgActorPhoto = Drawing.Bitmap.FromFile(xmnActorImage.SelectSingleNode("Location").InnerText)


                                        Dim guidFileName As System.Guid
                                        Dim strFileName As String
                                        guidFileName = Guid.NewGuid
                                        strFileName = guidFileName.ToString
                                        strActorImage = strFileName

                                        imgActorPhoto.Save(GetDatabasePath() & "Photos" & IO.Path.DirectorySeparatorChar & strActorImage & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)

                                        intActorWidth = imgActorPhoto.Width
                                        intActorHeight = imgActorPhoto.Height

                                        imgActorPhoto.Dispose()
                                    End If

                                    If Not xmlActor.SelectSingleNode("Person/Biography") Is Nothing Then
                                        strActorBiography = xmlActor.SelectSingleNode("Person/Biography").InnerText
                                    End If
                                End If

                                strProcessDescription = LocalizationString(10462, "", False) & " '" & strActorName & "'."
                                objDataProvider.ReleasePerson(strActorIdentifier)


                                cmdCommand = cnnDatabase.CreateCommand
                                ' The new actor row records the provider's name and person id
                                ' alongside the name, image and biography.
                                cmdCommand.CommandText = "INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId) VALUES ('" & SecureSQL(strActorName) & "', '" & SecureSQL(strActorImage) & "', " & intActorWidth & ", " & intActorHeight & ",'" & SecureSQL(strActorBiography) & "', '" & SecureSQL(objDataProvider.ProviderName) & "', '" & SecureSQL(strActorIdentifier) & "')"
                                cmdCommand.ExecuteNonQuery()


                                'Now create a link to the actor.
                                cmdCommand = cnnDatabase.CreateCommand
                                ' Reads the new row back by name to get its intID. If nothing is
                                ' found, 0 is kept, and the check below then skips the link.
                                cmdCommand.CommandText = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(strActorName) & "'"
                                drsTempResultSet = cmdCommand.ExecuteReader
                                If Not drsTempResultSet.Read() Then
                                    intActor = 0
                                Else
                                    intActor = drsTempResultSet.GetValue(0)
                                End If
                                drsTempResultSet.Close()
                            Else
                                intActor = drsTempResultSet.GetValue(0)
                                drsTempResultSet.Close()
                            End If


                            ' The link is written only for a resolved actor id, so an actor whose
                            ' row could not be found or created leaves no link.
                            If intActor <> 0 Then
                                cmdCommand = cnnDatabase.CreateCommand
                                cmdCommand.CommandText = "INSERT INTO tblTitleActor (intTitle, intActor, nvcCharacter) VALUES (" & intTitle & "," & intActor & ",'" & SecureSQL(strActorCharacter) & "')"
                                cmdCommand.ExecuteNonQuery()
                            End If
                        Next
                    Else
                        drsTempResultSet.Close()
                    End If

                Else
                    'Fail, cannot find title.
                    cnnDatabase.Close()

                    ' This status text is replaced a few lines later by a second localized
                    ' message, and that second message is what remains once bolFinished is set.
                    strProcessDescription = LocalizationString(10464, "", False)
                    Try
                        objDataProvider.ReleaseTitle(strIdentifier)
                    Catch exc As Exception
                    End Try

                    strProcessDescription = LocalizationString(10505, "", False)
                    bolFinished = True
                    bolFailed = True
                    Exit Sub
                End If
            Else
                'Fail, cannot find title.
                cnnDatabase.Close()

                ' This branch handles the case where no document came back at all. It follows the
                ' same release, status and flag steps as the branch above for a missing Title
                ' node.
                strProcessDescription = LocalizationString(10464, "", False)
                Try
                    objDataProvider.ReleaseTitle(strIdentifier)
                Catch exc As Exception
                End Try

                strProcessDescription = LocalizationString(10505, "", False)
                bolFinished = True
                bolFailed = True
                Exit Sub
            End If

            ' On success, the title is released before the connection closes, and bolFailed is set
            ' to False explicitly, so a value left from an earlier failed run cannot remain.
            strProcessDescription = LocalizationString(10464, "", False)
            objDataProvider.ReleaseTitle(strIdentifier)
            cnnDatabase.Close()

            strProcessDescription = LocalizationString(10506, "", False)
            bolFinished = True
            bolFailed = False
        End Sub
    End Class
End Class
