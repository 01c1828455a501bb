Imports System.Xml

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    ' Hashtable to hold all loaded data providers

    ' Variables to hold the director name and identifier

    ' Variables to hold the data provider name and identifier

    ' ArrayLists to hold objects of the form item
#Region " Windows Form Designer generated code "

#End Region

#Region " Declares "

    ' Variable to determine if the cover was changed

    ' Variable to hold the type of trailer

#End Region

#Region " Add Title To DB "

    ''' <summary>
    ''' Writes the director first because the title row stores its ID, then reads the new title's ID
    ''' back so that genres, discs, series, categories and actors can be linked to it.
    ''' </summary>
    Private Sub AddTitle()
        ' Add this title to the database

        Common.WriteLog("Creating OleDBConnection")

        Dim intCollectionNumber As Integer
        Dim intDirectorId As Integer
        Dim intTitleId As Integer
        Dim sngHeight As Integer
        Dim sngWidth As Integer
        Dim intCertificationId As Integer
        Dim oleConn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        Dim objData As Object
        Dim objReturnData As System.Xml.XmlDocument
        Dim dtrActors As System.Data.OleDb.OleDbDataReader
        Dim strSQL As String
        Dim objQueryData As System.Data.OleDb.OleDbCommand
        Dim dtrTitles As System.Data.OleDb.OleDbDataReader
        Dim strDvdRelease As Object
        Dim strCertification As String

        Common.WriteLog("Opening database")
        oleConn.Open()

        Common.WriteLog("Database opened, finding data provider: " & strDataProviderName)

        ' Get the data provider
        If Me.hshDataProviders.Contains(Me.strDataProviderName) Then
            Common.WriteLog("Data provider found in hash.")

            Try
                objData = Me.hshDataProviders.Item(Me.strDataProviderName)
            Catch ex As Exception
                Common.WriteLog("Error loading data provider.")
            End Try
        Else
            Common.WriteLog("Data provider not found in hash.")
        End If

        ' Stays empty when there is no cover, so nvcCover is stored as an empty string with width
        ' and height 0.
        Dim strGuid As String = ""

        sngHeight = 0
        sngWidth = 0

        If Not (picCover.Image Is Nothing) Then
            sngWidth = picCover.Image.Width
            sngHeight = picCover.Image.Height

            ' Only save the image if it was changed
            ' to save disk space.
            If Me.bolCoverChanged Then
                ' Generate a new GUID
                strGuid = System.Guid.NewGuid.ToString

                Common.WriteLog("Saving title covers.")

                ' Save the title's cover images.
                Common.SaveTitleImages(strGuid, picCover.Image)
            Else
                ' Use the old GUID
                strGuid = Me.strCoverGuid
            End If
        End If

        If txtDVDRelease.Text <> "" Then
            Try
                ' Jet date literals are wrapped in #. For example, "2004-03-15" becomes
                ' #2004-03-15#. The fragment is inserted unquoted, so any text CDate rejects
                ' becomes NULL instead.
                strDvdRelease = "#" & CDate(txtDVDRelease.Text).ToString("yyyy-MM-dd") & "#"
            Catch ex As Exception
                strDvdRelease = "NULL"
            End Try
        Else
            strDvdRelease = "NULL"
        End If

        If Me.OpenCoverFile.FileName <> "" Then
            sngWidth = picCover.Image.Width
            sngHeight = picCover.Image.Height
        End If

        strDirectorName = txtDirector.Text
        intDirectorId = 0

        ' Check if this director is in the db
        objQueryData = oleConn.CreateCommand

        ' Directors are matched on exact name, not on the provider identifier.
        objQueryData.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & Common.SecureSQL(Me.strDirectorName) & "'"
        dtrActors = objQueryData.ExecuteReader

        ' An OleDbConnection allows only one open reader, so this reader must be closed before the
        ' director is inserted.
        If Not dtrActors.Read Then
            ' This director is not in the db

            ' Close the datareader
            dtrActors.Close()

            Me.sbpStatus.Text = Replace(Me.LocalizationString(10141, "Loading photo and biography for %1"), "%1", Me.txtDirector.Text)
            ' Lets the status bar repaint before the provider call blocks the UI thread.
            Application.DoEvents()

            ' Get person information
            objReturnData = New XmlDocument

            ' Retrieve the person information
            If Not objData Is Nothing Then objReturnData = objData.RetrievePerson(Me.strDirectorIdentifier)

            Dim strPhotoGuid As String
            Dim sngPhotoHeight As Integer
            Dim sngPhotoWidth As Integer
            Dim imgPhoto As Image
            Dim strBio As String

            strPhotoGuid = ""
            sngPhotoWidth = 0
            sngPhotoHeight = 0

            strBio = ""

            If Not objReturnData Is Nothing Then
                Dim xmlPhoto As XmlNode

                xmlPhoto = objReturnData.SelectSingleNode("Person/Images/Image[@Type = 'Headshot']")

                If Not xmlPhoto Is Nothing Then
                    imgPhoto = Nothing

                    ' Catch loading errors (invalid image i.e.)
                    Try
                        ' Location holds a file path. A missing or unreadable file leaves imgPhoto
                        ' as Nothing, and the director is saved without a photo.
                        imgPhoto = Image.FromFile(xmlPhoto.SelectSingleNode("Location").InnerText)
                    Catch ex As Exception
                    End Try

                    ' Only save the image if it was actually loaded
                    If Not (imgPhoto Is Nothing) Then
                        Dim strPhotoId As String

                        ' Generate a new GUID
                        strPhotoId = System.Guid.NewGuid.ToString

                        ' Only the GUID goes into nvcImage. The file itself is Photos\<guid>.jpg
                        ' under the database folder.
                        strPhotoGuid = strPhotoId

                        ' Save the photo
                        imgPhoto.Save(GetDatabasePath() & "Photos" & IO.Path.DirectorySeparatorChar & strPhotoId & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)

                        sngPhotoWidth = imgPhoto.Width
                        sngPhotoHeight = imgPhoto.Height

                        ' Clean up
                        imgPhoto.Dispose()
                    End If
                End If

                If Not objReturnData.SelectSingleNode("Person/Biography") Is Nothing Then
                    strBio = objReturnData.SelectSingleNode("Person/Biography").InnerText
                End If
            End If

            ' Called whether or not RetrievePerson returned data.
            If Not objData Is Nothing Then objData.ReleasePerson(Me.strDirectorIdentifier)

            objQueryData = oleConn.CreateCommand

            ' Add this director to the table
            objQueryData.CommandText = "INSERT INTO tblDirectors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography, nvcDataProvider, nvcDataProviderId) VALUES ('" & Common.SecureSQL(Me.strDirectorName) & "', '" & Common.SecureSQL(strPhotoGuid) & "', " & sngPhotoWidth & ", " & sngPhotoHeight & ",'" & Common.SecureSQL(strBio) & "', '" & Common.SecureSQL(Me.strDataProviderName) & "', '" & Common.SecureSQL(Me.strDirectorIdentifier) & "')"
            objQueryData.ExecuteNonQuery()

            objQueryData = oleConn.CreateCommand

            ' Now get its ID
            objQueryData.CommandText = "SELECT intID FROM tblDirectors WHERE nvcName = '" & Common.SecureSQL(Me.strDirectorName) & "'"
            dtrActors = objQueryData.ExecuteReader

            If Not dtrActors.Read Then
                intDirectorId = 0
            Else
                intDirectorId = dtrActors.GetValue(0)
            End If
        Else
            ' Director already in the database
            intDirectorId = dtrActors.GetValue(0)
        End If

        ' Close the datareader
        dtrActors.Close()

        strCertification = "Unrated"

        ' Index 0 counts as no choice, so the title is saved as "Unrated".
        If Me.cmbMPAARating.SelectedIndex > 0 Then
            strCertification = Me.cmbMPAARating.Items(Me.cmbMPAARating.SelectedIndex)
        End If

        ' Get the certification id
        objQueryData = oleConn.CreateCommand

        objQueryData.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & Common.SecureSQL(strCertification) & "'"
        dtrActors = objQueryData.ExecuteReader

        ' A certification name missing from tblCertifications is stored as 0.
        If dtrActors.Read Then
            intCertificationId = dtrActors.GetValue(0)
        Else
            ' Just give it the default value
            intCertificationId = 0
        End If

        ' Close the datareader
        dtrActors.Close()

        ' Check if no values are entered for production year, runtime or rating, if so, set them to a default value
        If Not IsNumeric(Me.txtProductionYear.Text) Then
            ' Defaults are written back into the text boxes, so the form shows them afterwards.
            ' A production year that is no number is stored as the unknown year 1900.
            Me.txtProductionYear.Text = "1900"
        End If

        If Me.txtRuntime.Text = "" Then
            Me.txtRuntime.Text = "0"
        End If

        If Me.txtRating.Text = "" Then
            Me.txtRating.Text = "0"
        End If

        ' This default value is used to indicate the item is not in a collection
        intCollectionNumber = -1

        ' IsNumeric accepts decimals, and CInt rounds them, so "12.6" gives 13. Values outside the
        ' Integer range throw an OverflowException.
        If Me.txtCollectionNumber.Text <> "" And IsNumeric(Me.txtCollectionNumber.Text) Then
            intCollectionNumber = CInt(Me.txtCollectionNumber.Text)
        End If

        ' Create the command for inserting the title
        objQueryData = oleConn.CreateCommand

        strSQL = ""
        strSQL = strSQL & "INSERT INTO tblTitles ("
        strSQL = strSQL & "intCollectionNumber, "
        strSQL = strSQL & "nvcLocalTitle, "
        strSQL = strSQL & "nvcOriginalTitle, "
        strSQL = strSQL & "ntxDescription, "
        strSQL = strSQL & "nvcDirector, "
        strSQL = strSQL & "intDirector, "
        strSQL = strSQL & "intProductionYear, "
        strSQL = strSQL & "datDVDRelease, "
        strSQL = strSQL & "intRating, "
        strSQL = strSQL & "intRuntime, "
        strSQL = strSQL & "nvcCover, "
        strSQL = strSQL & "intCoverWidth, "
        strSQL = strSQL & "intCoverHeight, "
        strSQL = strSQL & "nvcTrailerUrl, "
        strSQL = strSQL & "intTrailerType, "
        strSQL = strSQL & "nvcTagLine, "
        strSQL = strSQL & "bitWatched, "
        strSQL = strSQL & "intCertification, "
        strSQL = strSQL & "nvcCertificationCause, "
        strSQL = strSQL & "nvcDataProvider, "
        strSQL = strSQL & "nvcDataProviderId) "

        strSQL = strSQL & "VALUES ("
        strSQL = strSQL & CStr(intCollectionNumber) & ", "
        ' Short text fields are cut to 255 characters. The description is not cut.
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtLocalTitle.Text, 255)) & "',"
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtOriginalTitle.Text, 255)) & "',"
        strSQL = strSQL & "'" & Common.SecureSQL(txtDescription.Text) & "',"
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtDirector.Text, 255)) & "',"
        strSQL = strSQL & intDirectorId & ","
        strSQL = strSQL & CInt(txtProductionYear.Text) & ", "
        strSQL = strSQL & strDvdRelease & ", "
        ' Val reads leading digits and ignores the rest. For example, "7.6" gives 8 after CInt,
        ' "12min" gives 12, and "abc" gives 0.
        strSQL = strSQL & CInt(Val(txtRating.Text)) & ", "
        strSQL = strSQL & CInt(Val(txtRuntime.Text)) & ", "
        strSQL = strSQL & "'" & strGuid & "', "
        strSQL = strSQL & sngWidth & ", "
        strSQL = strSQL & sngHeight & ", "
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtLocalTrailer.Text, 255)) & "', "
        strSQL = strSQL & intLocalTrailerType & ", "
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtTagLine.Text, 255)) & "', "
        ' The Boolean becomes True or False in the SQL text, which Jet accepts as literals.
        strSQL = strSQL & chkWatched.Checked & ","
        strSQL = strSQL & intCertificationId & ", "
        strSQL = strSQL & "'" & Common.SecureSQL(Microsoft.VisualBasic.Left(txtMPAARatingCause.Text, 255)) & "', "
        strSQL = strSQL & "'" & Common.SecureSQL(strDataProviderName) & "', "
        strSQL = strSQL & "'" & Common.SecureSQL(strDataProviderId) & "'"
        strSQL = strSQL & ")"

        objQueryData.CommandText = strSQL
        objQueryData.ExecuteNonQuery()

        objQueryData = oleConn.CreateCommand

        ' Takes the highest intID as the new title. This holds only if no other row is added
        ' between the insert and this select.
        objQueryData.CommandText = "SELECT intID FROM tblTitles ORDER BY intID DESC;"
        dtrTitles = objQueryData.ExecuteReader

        ' If no title row is found, no genres, discs, series, categories or actors are linked.
        If dtrTitles.Read Then
            intTitleId = dtrTitles.GetValue(0)
            dtrTitles.Close()

            ' Add all the item information

            ' First the genres
            Common.UpdateTitleGenres(intTitleId, Me.aryItemGenres, oleConn)

            ' Add the discs
            Common.UpdateTitleDiscs(intTitleId, Me.aryItemDiscs, False, oleConn)

            ' The series
            Common.UpdateTitleSeries(intTitleId, Me.aryItemSeries, oleConn)

            ' The categories
            Common.UpdateTitleCategories(intTitleId, Me.aryItemCategories, oleConn)

            ' Then the actors
            Dim aryActors As New ArrayList
            ' For Each casts every list item to PersonListItem, and any other item type throws an
            ' InvalidCastException.
            Dim pliActor As PersonListItem

            ' Add the PersonListItems in the listbox to an array
            For Each pliActor In lstActors.Items
                aryActors.Add(pliActor)
            Next

            ' Update the information of all objects in the array
            Common.UpdateActorData(aryActors, Me.hshDataProviders, Me.sbpStatus, oleConn)

            ' Now save the actors of this title in the database
            Common.UpdateTitleActors(intTitleId, aryActors, oleConn)
        Else
            dtrTitles.Close()
        End If

        Me.sbpStatus.Text = Me.LocalizationString(10071, "Done")

        ' Cancel editing / adding, but be sure to keep the form in the
        ' same state.
        CancelEdit(True)

        ' Runs after CancelEdit so the movie list is rebuilt with the new title included.
        PopulateCmbMovies()

        ' Clear all information
        Me.lstResults.Items.Clear()
        Me.txtSearch.Text = ""
    End Sub
#End Region
End Class
