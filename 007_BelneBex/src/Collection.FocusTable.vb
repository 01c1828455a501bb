Imports System.Xml

Partial Public Class Collection

    ''' <summary>
    ''' Builds one list screen in three steps: it picks and runs a query for strViewMode, renders
    ''' rows into the strFocusTableHtml field using the templates named by strListType, and returns
    ''' one JavaScript "new Array(...)" string per item joined by "|". Discs found in drives can be
    ''' placed before the database rows. Each array begins with up, down, left and right focus
    ''' targets computed from the grid position. The method returns an empty string when nothing
    ''' matches or when any step throws.
    ''' </summary>
    Public Function GetFocusTable(ByVal strViewMode As String, ByVal strListType As String, ByVal strOrderBy As String, ByVal strOrderDirection As String, ByVal strFilterType As String, ByVal strFilterValue As String, ByVal intColumns As Integer, ByVal intOrdinaryItems As Integer, Optional ByVal bolOnlineOnly As Boolean = False, Optional ByVal bolWatchedOnly As Boolean = False, Optional ByVal bolRestricted As Boolean = True, Optional ByVal intDefaultButtonUp As Integer = -1, Optional ByVal intDefaultButtonDown As Integer = -1, Optional ByVal intDefaultButtonLeft As Integer = 1, Optional ByVal intDefaultButtonRight As Integer = -1) As String
        Try
            Dim strItems As String = ""
            ' When bolRestricted is False, the upper bound on tblCertifications.intSort stays at
            ' 10. Otherwise GetMPAAMaxAllowedNumber supplies the bound, which every title query
            ' compares against as "intSort <= intCertification".
            Dim intCertification As Integer = 10
            If bolRestricted = True Then
                intCertification = GetMPAAMaxAllowedNumber()
            End If
            ' Zero means no category restriction. A nonzero value from GetCategoryRestricted adds
            ' a tblTitleCategory IN clause, but only in the Titles, Genres, Categories, Series and
            ' Years branches.
            Dim intCategory As Integer = 0
            If bolRestricted = True Then
                intCategory = GetCategoryRestricted("")
            End If


            ' This connection carries the whole run: the Filter lookups, the main query, the Fill
            ' and the reader that streams rows during rendering. The Genres and Options branches
            ' close it and reopen it.
            Dim conBelneBex As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
            conBelneBex.Open()
            Dim cmdBelneBex As System.Data.OleDb.OleDbCommand
            Dim strCriterias As String
            Dim dscLocal As System.Data.DataSet
            ' intItemNumber is the 1-based position of the current grid cell and counts empty
            ' padding cells too. intTotalItems is the database row count plus any drive entries
            ' shown first.
            Dim intItemNumber As Integer
            Dim intTotalItems As Integer
            Dim intTotalRowsFinal As Integer
            Dim adpBelneBex As System.Data.OleDb.OleDbDataAdapter
            Dim oleDr As System.Data.OleDb.OleDbDataReader
            ' Set only when drive entries are prepended. It decides both whether alItems is added
            ' to the total and whether the first cells render as drives.
            Dim bolShowDvdDrives As Boolean = False


            cmdBelneBex = conBelneBex.CreateCommand()

            ' strCriterias is built from fragments that each start with " AND ". Because of this
            ' it can be appended straight after any existing WHERE condition, and an empty string
            ' adds no filter.
            strCriterias = ""

            ' A title counts as online when at least one of its tblDiscs rows has intLocation 1 or
            ' 2. The same subquery appears in the Online column and in the Filter branch.
            If bolOnlineOnly = True Then
                strCriterias = strCriterias & " AND (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0"
            End If
            ' This keeps only titles whose bitWatched is False.
            If bolWatchedOnly = True Then
                strCriterias = strCriterias & " AND tblTitles.bitWatched = False"
            End If

            Dim drives As String
            Dim drive As String
            ' alItems holds the drive strings that pass IsValidDVD, in the order they are split
            ' out. Entry k is drawn as item k+1, so the drives take the first cells of the grid.
            Dim alItems As New ArrayList
            ' Drives are listed only in the Titles view, either unfiltered or with LastAdded, and
            ' only when the ShowDiscsInDrivesAtTop setting reads 1.
            If strViewMode = "Titles" And (strFilterType = "" Or strFilterType = "LastAdded") Then
                If Common.GetUserConfiguration("ShowDiscsInDrivesAtTop", "", 1) = 1 Then
                    bolShowDvdDrives = True
                    drives = DVDDrives()
                    If drives <> "" Then
                        ' DVDDrives returns drive names joined with '|'. Each name is checked on
                        ' its own, and IsValidDVD must return 0 for it to be listed.
                        For Each drive In drives.Split("|"c)
                            If IsValidDVD(drive) = 0 Then
                                alItems.Add(drive)
                            End If
                        Next
                    End If
                End If
            End If

            ' Every branch selects the same thirteen columns in the same order: id, name, image,
            ' width, height, online, collection number, rating, tag line, year, certification,
            ' character and series flag. The render loop reads them by ordinal, so literals fill
            ' the gaps where a column has no meaning. Genres adds nvcLocalizedName as a fourteenth
            ' column.
            Select Case strViewMode
                Case "Titles"
                    ' The restricted category is applied to every Titles filter. The Filter case
                    ' discards it, because that case rebuilds strCriterias from scratch.
                    If intCategory <> 0 Then
                        strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                    End If
                    Select Case strFilterType
                        Case "Actor"
                            ' The Online column is 2 when all of a title's discs are at location 1
                            ' or 2, 1 when only some are, and 0 otherwise. For example, 3 discs
                            ' with 2 online gives 1. A title with no discs compares 0 = 0 and gets
                            ' 2. strFilterValue goes through CInt, so a non-numeric value throws
                            ' and the outer handler returns "".
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblTitles, tblActors, tblTitleActor, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblCertifications.intSort <= " & intCertification & " AND tblActors.intId = " & CInt(strFilterValue) & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Director"
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intDirector = " & CInt(strFilterValue) & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Category"
                            ' From here on, column 12 counts the tblTitleSeries rows where this
                            ' title is the holder (intTitle) and bitExcludeHolder is False. The
                            ' Actor, Director and Serie branches put a literal 0 there instead.
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & CInt(strFilterValue) & ")" & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Genre"
                            ' Titles that appear as intTitleSerie, meaning members of some series,
                            ' are left out. They are reached through their holder's Serie listing
                            ' instead.
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleGenre WHERE intGenre = " & CInt(strFilterValue) & ")" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Genres"
                            ' Lists every title that shares at least one genre with the title
                            ' whose id is in strFilterValue, including that title itself.
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleGenre WHERE intGenre IN (SELECT intGenre FROM tblTitleGenre WHERE intTitle = " & CInt(strFilterValue) & "))" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Year"
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intProductionYear = " & CInt(strFilterValue) & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        ' The inner TOP 50 picks the first fifty titles under the caller's order.
                        ' The outer query then sorts those again the same way. strCriterias and
                        ' the series-member exclusion are applied in both places.
                        Case "LastAdded"
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId IN (SELECT TOP 50 tblTitles.intID FROM tblTitles WHERE tblTitles.intId <> 0" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ")" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Serie"
                            ' Shows the members of the series held by title strFilterValue. The
                            ' holder itself is added too, unless one of its tblTitleSeries rows
                            ' has bitExcludeHolder True.
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND ((tblTitles.intId IN (SELECT intTitleSerie FROM tblTitleSeries WHERE intTitle = " & CInt(strFilterValue) & ")) OR ((tblTitles.intId = " & CInt(strFilterValue) & ") AND ((SELECT COUNT(intTitleSerie) FROM tblTitleSeries WHERE intTitle = " & CInt(strFilterValue) & " AND bitExcludeHolder = True) = 0)))" & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case "Filter"
                            ' A saved filter row replaces strCriterias completely, so the online,
                            ' watched and category fragments built earlier are dropped. If the row
                            ' is missing, the earlier criteria stay in force.
                            Dim intOnline, intWatched, intMinProductionYear, intMaxProductionYear, intMinRuntime, intMaxRuntime, intMinRating, intMaxRating, intMinCertification, intMaxCertification As Integer
                            cmdBelneBex.CommandText = "SELECT tblFilters.intOnline, tblFilters.intWatched, tblFilters.intMinProductionYear, tblFilters.intMaxProductionYear, intMinRuntime, intMaxRuntime, intMinRating, intMaxRating, intMinCertification, intMaxCertification FROM tblFilters WHERE intId = " & CInt(strFilterValue)
                            oleDr = cmdBelneBex.ExecuteReader
                            If oleDr.Read Then
                                strCriterias = ""
                                intOnline = oleDr.GetValue(0)
                                ' intOnline 0 keeps titles with online discs and 1 keeps titles
                                ' without any. Any other value adds no condition.
                                Select Case intOnline
                                    Case 0
                                        strCriterias = strCriterias & " AND (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0"
                                    Case 1
                                        strCriterias = strCriterias & " AND (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) = 0"
                                End Select
                                intWatched = oleDr.GetValue(1)
                                ' intWatched 0 keeps watched titles, 1 keeps unwatched titles, and
                                ' 2 keeps both, which drops titles whose flag is neither True nor
                                ' False. Other values add no condition.
                                Select Case intWatched
                                    Case 0
                                        strCriterias = strCriterias & " AND tblTitles.bitWatched = True"
                                    Case 1
                                        strCriterias = strCriterias & " AND tblTitles.bitWatched = False"
                                    Case 2
                                        strCriterias = strCriterias & " AND (tblTitles.bitWatched = True OR tblTitles.bitWatched = False)"
                                End Select
                                ' A null minimum year becomes 0 and a null maximum becomes 9999,
                                ' so an unset bound does not narrow the range.
                                If Not oleDr.IsDBNull(2) Then
                                    intMinProductionYear = CInt(oleDr.GetValue(2))
                                Else
                                    intMinProductionYear = 0
                                End If
                                strCriterias = strCriterias & " AND tblTitles.intProductionYear >= " & intMinProductionYear
                                If Not oleDr.IsDBNull(3) Then
                                    intMaxProductionYear = CInt(oleDr.GetValue(3))
                                Else
                                    intMaxProductionYear = 9999
                                End If
                                strCriterias = strCriterias & " AND tblTitles.intProductionYear <= " & intMaxProductionYear
                                ' The runtime, rating and certification bounds are converted with
                                ' CInt without a null check, so the filter row must hold numbers
                                ' in those columns. A null here throws and ends in the outer
                                ' handler.
                                intMinRuntime = CInt(oleDr.GetValue(4))
                                strCriterias = strCriterias & " AND tblTitles.intRuntime >= " & intMinRuntime
                                intMaxRuntime = CInt(oleDr.GetValue(5))
                                strCriterias = strCriterias & " AND tblTitles.intRuntime <= " & intMaxRuntime
                                intMinRating = CInt(oleDr.GetValue(6))
                                strCriterias = strCriterias & " AND tblTitles.intRating >= " & intMinRating
                                intMaxRating = CInt(oleDr.GetValue(7))
                                strCriterias = strCriterias & " AND tblTitles.intRating <= " & intMaxRating
                                intMinCertification = CInt(oleDr.GetValue(8))
                                strCriterias = strCriterias & " AND tblCertifications.intSort >= " & intMinCertification
                                intMaxCertification = CInt(oleDr.GetValue(9))
                                strCriterias = strCriterias & " AND tblCertifications.intSort <= " & intMaxCertification
                            End If
                            oleDr.Close()
                            ' A tblFilterGenre row with intGenre 0 stands for "any genre" and
                            ' leaves the genre list unapplied. Without it, titles must carry at
                            ' least one genre listed for the filter.
                            cmdBelneBex.CommandText = "SELECT intFilter FROM tblFilterGenre WHERE intGenre = 0 AND intFilter = " & CInt(strFilterValue)
                            oleDr = cmdBelneBex.ExecuteReader
                            If oleDr.Read = False Then
                                strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT tblTitleGenre.intTitle FROM tblFilterGenre, tblTitleGenre WHERE tblFilterGenre.intGenre = tblTitleGenre.intGenre AND tblFilterGenre.intFilter = " & CInt(strFilterValue) & ")"
                            End If
                            oleDr.Close()
                            ' The category check follows the same rule: intCategory 0 means no
                            ' category limit. Otherwise the title must belong to one of the
                            ' filter's categories.
                            cmdBelneBex.CommandText = "SELECT intFilter FROM tblFilterCategory WHERE intCategory = 0 AND intFilter = " & CInt(strFilterValue)
                            oleDr = cmdBelneBex.ExecuteReader
                            If oleDr.Read = False Then
                                strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT tblTitleCategory.intTitle FROM tblFilterCategory, tblTitleCategory WHERE tblFilterCategory.intCategory = tblTitleCategory.intCategory AND tblFilterCategory.intFilter = " & CInt(strFilterValue) & ")"
                            End If
                            oleDr.Close()
                            ' A fresh command is taken once all three lookup readers are closed.
                            ' The final title query then runs on the same connection with the
                            ' rebuilt criteria.
                            cmdBelneBex = conBelneBex.CreateCommand()
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId <> 0" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case Else
                            ' With no filter type, or an unrecognised one, the query lists every
                            ' permitted title except id 0 and series members. Each remaining row
                            ' carries its own series count.
                            cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, (SELECT COUNT(tblTitleSeries.intTitle) FROM tblTitleSeries WHERE intTitle = tblTitles.intId AND bitExcludeHolder = False) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId <> 0" & strCriterias & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                    End Select
                Case "DirectorAndActors"
                    Select Case strFilterType
                        Case "Title"
                            ' The title's director comes first, followed by its actors with their
                            ' character names. Both parts are limited to people linked to some
                            ' title that passes strCriterias. Only the actor part is sorted by the
                            ' caller's order.
                            cmdBelneBex.CommandText = "(SELECT tblDirectors.intId, tblDirectors.nvcName, tblDirectors.nvcImage, tblDirectors.intImageWidth, tblDirectors.intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblDirectors, tblTitles WHERE tblDirectors.intId = tblTitles.intDirector AND tblTitles.intId = " & CInt(strFilterValue) & " AND tblDirectors.nvcName <> '' AND tblDirectors.intId IN (SELECT intDirector FROM tblTitles WHERE tblTitles.intId <> 0" & strCriterias & ")) UNION ALL (SELECT tblActors.intID, tblActors.nvcName, tblActors.nvcImage, tblActors.intImageWidth, tblActors.intImageHeight, 0 As Offline, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, tblTitleActor.nvcCharacter, 0 As bitSeries FROM tblActors, tblTitleActor WHERE tblTitleActor.intActor = tblActors.intID AND tblTitleActor.intTitle = " & CInt(strFilterValue) & " AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strCriterias & ") ORDER BY " & strOrderBy & " " & strOrderDirection & ");"
                    End Select
                Case "Actors"
                    Select Case strFilterType
                        Case "Title"
                            ' Lists the cast of one title, taking the character name from
                            ' tblTitleActor, so the same actor can appear once per credited role.
                            cmdBelneBex.CommandText = "SELECT tblActors.intID, tblActors.nvcName, tblActors.nvcImage, tblActors.intImageWidth, tblActors.intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, tblTitleActor.nvcCharacter, 0 As bitSeries FROM tblActors, tblTitleActor WHERE tblTitleActor.intActor = tblActors.intID AND tblTitleActor.intTitle = " & CInt(strFilterValue) & " AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strCriterias & ")  ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                        Case Else
                            ' Without a title filter, only actors credited in two or more
                            ' tblTitleActor rows are listed, and at least one of those titles must
                            ' pass strCriterias.
                            cmdBelneBex.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblActors WHERE (SELECT Count(intTitle) FROM tblTitleActor WHERE intActor = tblActors.IntId) >= 2 AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strCriterias & ") ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                    End Select
                Case "Directors"
                    ' Directors with an empty name are skipped, and so are directors with no title
                    ' passing the criteria.
                    cmdBelneBex.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblDirectors WHERE tblDirectors.nvcName <> '' AND tblDirectors.intId IN (SELECT intDirector FROM tblTitles WHERE tblTitles.intId <> 0" & strCriterias & ") ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "TopActors"
                    ' The inner query takes the 100 actors with the most titles, breaking ties by
                    ' intActor. The outer query sorts those by the caller's column, so rank
                    ' decides who is included but not where they appear.
                    cmdBelneBex.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblActors WHERE tblActors.intId IN (SELECT TOP 100 intActor FROM tblTitles, tblTitleActor, tblActors WHERE tblTitleActor.intTitle = tblTitles.intId AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strCriterias & " GROUP BY intActor ORDER BY COUNT(intTitle) DESC, intActor) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "TopDirectors"
                    ' Works like TopActors but counts titles per director and skips directors with
                    ' empty names.
                    cmdBelneBex.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblDirectors WHERE tblDirectors.intId IN (SELECT TOP 100 intDirector FROM tblTitles, tblDirectors WHERE tblDirectors.intId = tblTitles.intDirector AND tblDirectors.nvcName <> ''" & strCriterias & " GROUP BY intDirector ORDER BY COUNT(tblTitles.intId) DESC, intDirector) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Genres"
                    'Update local name of genres
                    Dim conBelneBexInsert As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
                    ' A second connection performs the updates, because the main connection is
                    ' busy with the open reader over tblGenres.
                    conBelneBexInsert.Open()
                    Dim intGenreId As Integer
                    Dim strGenreName As String
                    cmdBelneBex.CommandText = "SELECT intId, nvcName FROM tblGenres"
                    oleDr = cmdBelneBex.ExecuteReader
                    Do While oleDr.Read
                        intGenreId = oleDr.GetValue(0)
                        strGenreName = oleDr.GetValue(1)
                        cmdBelneBex = conBelneBexInsert.CreateCommand()
                        ' The OLE DB provider binds "?" parameters by position, so the single
                        ' added value fills the placeholder whatever its name. Each genre's stored
                        ' name is translated with LocalizationListString under "/genres/genre".
                        cmdBelneBex.CommandText = "UPDATE tblGenres SET nvcLocalizedName = ? WHERE intId = " & intGenreId
                        cmdBelneBex.Parameters.AddWithValue("@nvcLocalizedName", Common.LocalizationListString(strGenreName, "", "/genres/genre"))
                        cmdBelneBex.ExecuteNonQuery()
                    Loop
                    oleDr.Close()
                    conBelneBexInsert.Close()

                    ' cmdBelneBex now belongs to the closed insert connection, so the main
                    ' connection is reopened and a new command is created before the listing
                    ' query.
                    conBelneBex.Close()
                    conBelneBex = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
                    conBelneBex.Open()
                    cmdBelneBex = conBelneBex.CreateCommand

                    If intCategory <> 0 Then
                        strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                    End If

                    ' DISTINCT removes duplicates, so each genre appears once if at least one
                    ' permitted title uses it. The freshly written nvcLocalizedName is selected as
                    ' a fourteenth column.
                    cmdBelneBex.CommandText = "SELECT DISTINCT tblGenres.intId, tblGenres.nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries, tblGenres.nvcLocalizedName FROM tblGenres, tblTitles, tblTitleGenre, tblCertifications WHERE tblTitleGenre.intTitle = tblTitles.intId AND tblTitleGenre.intGenre = tblGenres.intId AND tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Categories"
                    If intCategory <> 0 Then
                        strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                    End If
                    ' Categories are listed once each, and only those holding at least one title
                    ' that passes the certification and criteria filters.
                    cmdBelneBex.CommandText = "SELECT DISTINCT tblCategories.intId, tblCategories.nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblCategories, tblTitles, tblTitleCategory, tblCertifications WHERE tblTitleCategory.intTitle = tblTitles.intId AND tblTitleCategory.intCategory = tblCategories.intId AND tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Series"
                    If intCategory <> 0 Then
                        strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                    End If
                    ' Lists series holders, meaning titles that appear as intTitle in
                    ' tblTitleSeries. Online is fixed at 0, and column 12 is the literal 1, which
                    ' the render step turns into 2.
                    cmdBelneBex.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, 0 As Online, 0 As intCollectionNumber, tblTitles.intRating, tblTitles.nvcTagLine, tblTitles.intProductionYear, tblCertifications.nvcName As nvcCertificationName, '' As nvcCharacter, 1 As bitSeries FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId <> 0" & strCriterias & " AND tblTitles.intId IN (SELECT DISTINCT tblTitleSeries.intTitle FROM tblTitleSeries) ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Years"
                    If intCategory <> 0 Then
                        strCriterias = strCriterias & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                    End If
                    ' Each distinct production year fills both the id and the name columns, so the
                    ' item's id is the year itself.
                    cmdBelneBex.CommandText = "SELECT DISTINCT intProductionYear As intID, intProductionYear As nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblCertifications.intSort <= " & intCertification & " AND tblTitles.intId <> 0" & strCriterias & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Filters"
                    ' Saved filters are listed with no certification, category or criteria limits.
                    cmdBelneBex.CommandText = "SELECT intId, nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblFilters ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Discs"
                    ' Lists the discs of one title, with each disc's intLocation placed in the
                    ' Online column.
                    cmdBelneBex.CommandText = "SELECT intId, nvcLabel, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, intLocation As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, '' As nvcCharacter, 0 As bitSeries FROM tblDiscs WHERE intTitle = " & CInt(strFilterValue) & " ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
                Case "Options"
                    'Update local name of options
                    Dim conBelneBexInsert As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
                    conBelneBexInsert.Open()
                    Dim intOptionId As Integer
                    Dim strOptionName As String
                    ' Translates each option value under "/options/option" and stores the result
                    ' in nvcLocalizedName. It uses the same two-connection pattern as the Genres
                    ' branch.
                    cmdBelneBex.CommandText = "SELECT intId, nvcValue FROM tblOptions"
                    oleDr = cmdBelneBex.ExecuteReader
                    Do While oleDr.Read
                        intOptionId = oleDr.GetValue(0)
                        strOptionName = oleDr.GetValue(1)
                        cmdBelneBex = conBelneBexInsert.CreateCommand()
                        cmdBelneBex.CommandText = "UPDATE tblOptions SET nvcLocalizedName = ? WHERE intId = " & intOptionId
                        cmdBelneBex.Parameters.AddWithValue("@nvcLocalizedName", Common.LocalizationListString(strOptionName, "", "/options/option"))
                        cmdBelneBex.ExecuteNonQuery()
                    Loop
                    oleDr.Close()
                    conBelneBexInsert.Close()

                    conBelneBex.Close()
                    conBelneBex = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
                    conBelneBex.Open()
                    cmdBelneBex = conBelneBex.CreateCommand
                    ' The translated name becomes the label, and the raw nvcValue goes into the
                    ' character column. The row whose value is 'Options' is left out.
                    cmdBelneBex.CommandText = "SELECT tblOptions.intId, tblOptions.nvcLocalizedName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As Online, 0 As intCollectionNumber, -1 As intRating, '' As nvcTagLine, 0 As intProductionYear, '' As nvcCertificationName, tblOptions.nvcValue As nvcCharacter, 0 As bitSeries FROM tblOptions WHERE nvcValue <> 'Options' ORDER BY " & strOrderBy & " " & strOrderDirection & ";"
            End Select
            ' If strViewMode matches no case, or DirectorAndActors comes without a Title filter,
            ' the command has no text. The Fill below then throws into the outer handler, which
            ' returns "".
            Try
                adpBelneBex = New System.Data.OleDb.OleDbDataAdapter(cmdBelneBex)
            Catch exError As Exception
                Common.WriteLog("Error loading data adapter for SQL: " & cmdBelneBex.CommandText)
            End Try

            dscLocal = New DataSet
            ' Fill is used only to count the rows. The same command is then run again as a reader,
            ' which streams the rows in the same order while the grid is rendered.
            intTotalItems = adpBelneBex.Fill(dscLocal, "MyTable")
            If bolShowDvdDrives Then
                intTotalItems = intTotalItems + alItems.Count
            End If
            Try
                ' The reader stays open until the end of the method. The render loop calls Read
                ' once per database cell and never past intTotalItems.
                oleDr = cmdBelneBex.ExecuteReader
            Catch exError As Exception
                Common.WriteLog("Error loading reader for SQL: " & cmdBelneBex.CommandText)
            End Try
            ' The row count is the ceiling of items divided by columns. For 10 items in 4 columns,
            ' Int(2.5) is 2 and 10/2 is not 4, so there are 3 rows. For 8 items, 8/2 equals 4, so
            ' 2 rows. For 3 items, Int(0.75) is 0, and 3/0 in Double is Infinity rather than an
            ' error, so there is 1 row.
            If intTotalItems > 0 Then
                Dim intPageNumber As Double = intTotalItems / intColumns
                intTotalRowsFinal = Int(intPageNumber)
                If intTotalItems / intTotalRowsFinal <> intColumns Then
                    intTotalRowsFinal = intTotalRowsFinal + 1
                End If
            Else
                ' With nothing to show, the method returns before strFocusTableHtml is reset, so
                ' that field keeps whatever it held before.
                conBelneBex.Close()
                Return ""
            End If

            Dim xmlDoc As New XmlDocument
            ' With no resolver, the template file is parsed without fetching any external resource
            ' it references.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(Common.GetInstallPath() & "ListViews/Views.xml")

            'Generate focus table.
            Dim xmlView As XmlNode = xmlDoc.SelectSingleNode("views/view[@name = '" & strListType & "']")
            ' The view node is chosen by strListType. If no view has that name, the next line
            ' throws and the outer handler returns "".
            Dim xmlsubNode As XmlNode

            ' Each template is used as plain InnerText. ItemTemplate and openItemLink are
            ' String.Format patterns with numbered placeholders. Only
            ' FirstAndSecondSeperatorTemplate is checked for Nothing, so the others must be
            ' present.
            xmlsubNode = xmlView.SelectSingleNode("tableTop")
            Dim xmlRowStart As XmlNode = xmlView.SelectSingleNode("tableRowStart")
            Dim xmlItemTemplate As XmlNode = xmlView.SelectSingleNode("ItemTemplate")
            Dim xmlEmptyItemTemplate As XmlNode = xmlView.SelectSingleNode("EmptyItemTemplate")
            Dim xmlSeperatorTemplate As XmlNode = xmlView.SelectSingleNode("SeperatorTemplate")
            Dim xmlFirstAndSecondSeperatorTemplate As XmlNode = xmlView.SelectSingleNode("FirstAndSecondSeperatorTemplate")
            Dim xmlRowEnd As XmlNode = xmlView.SelectSingleNode("tableRowEnd")
            Dim xmlBottom As XmlNode = xmlView.SelectSingleNode("tableBottom")
            Dim xmlItemFocusClass As XmlNode = xmlView.SelectSingleNode("itemFocusClass")
            Dim xmlItemNoFocusClass As XmlNode = xmlView.SelectSingleNode("itemNoFocusClass")
            Dim xmlItemDormantClass As XmlNode = xmlView.SelectSingleNode("itemDormantClass")
            Dim xmlTableNoFocusClass As XmlNode = xmlView.SelectSingleNode("tableNoFocusClass")
            Dim xmlTableDormantClass As XmlNode = xmlView.SelectSingleNode("tableDormantClass")
            Dim xmlOpenItem As XmlNode = xmlView.SelectSingleNode("openItemLink")

            ' The table HTML is a class field rather than the return value, so it is cleared here
            ' before this run writes into it.
            strFocusTableHtml = ""


            'Generate items.

            strFocusTableHtml = strFocusTableHtml & xmlsubNode.InnerText

            intItemNumber = 0

            Try
                ' The grid is filled row by row. Cells past intTotalItems still count and are
                ' drawn with the empty template, which keeps every row intColumns wide.
                For intX As Integer = 1 To intTotalRowsFinal
                    strFocusTableHtml = strFocusTableHtml & xmlRowStart.InnerText
                    For intY As Integer = 1 To intColumns
                        intItemNumber = intItemNumber + 1

                        ' An item's focus index is intItemNumber + intOrdinaryItems, since the
                        ' first indices belong to the ordinary menu items. Edge cells keep the
                        ' caller's default targets for the directions that lead off the grid.
                        Dim intLinkUp As Integer = intDefaultButtonUp
                        Dim intLinkDown As Integer = intDefaultButtonDown
                        Dim intLinkLeft As Integer = intDefaultButtonLeft
                        Dim intLinkRight As Integer = intDefaultButtonRight

                        If intX <> 1 Then
                            ' Below the first row, "up" points to the cell directly above. For
                            ' example, with 3 ordinary items and 4 columns, item 6 gets 6 + 3 - 4
                            ' = 5, which is item 2's index.
                            intLinkUp = intItemNumber + intOrdinaryItems - intColumns
                        End If
                        ' The last row keeps the default "down". Elsewhere, when no item exists
                        ' directly below, "down" goes to the last item instead. With 10 items, 4
                        ' columns and 3 ordinary items, item 7 gets 10 + 3 = 13, because 7 + 4
                        ' exceeds 10.
                        If intX <> intTotalRowsFinal Then
                            If (intItemNumber + intColumns) > intTotalItems Then
                                intLinkDown = intTotalItems + intOrdinaryItems
                            Else
                                intLinkDown = intItemNumber + intOrdinaryItems + intColumns 'intItemNumber + NumberOfOrinaryMenuItems + ColumnsOnListView
                            End If
                        End If
                        ' Cells outside the first column link left to the previous item. Cells in
                        ' the first column keep intDefaultButtonLeft.
                        If ((intItemNumber = 1) Or (intY = 1)) = False Then
                            intLinkLeft = intItemNumber + intOrdinaryItems - 1
                        End If
                        ' "Right" goes to the next item, except on the last item or in the last
                        ' column, where the caller's default stays.
                        If ((intItemNumber = intTotalItems) Or (intY = intColumns)) = False Then
                            intLinkRight = intItemNumber + intOrdinaryItems + 1
                        End If

                        ' The first alItems.Count cells come from drives rather than the reader,
                        ' so the reader starts at the first database row only after them.
                        If (bolShowDvdDrives And intItemNumber <= alItems.Count) = True Then
                            Dim strDisplayFunction As String = ""
                            Dim strDiscDrive As String = alItems.Item(intItemNumber - 1)
                            Dim strPopupKey As String

                            ' The popup key is the drive string with trailing backslashes and
                            ' colons removed. For example, "D:\" becomes "D".
                            strPopupKey = strDiscDrive.TrimEnd("\"c, ":"c)

                            Dim strItemName As String
                            strItemName = GetVolumeName(strDiscDrive) & " (" & strDiscDrive & ")"

                            Dim strCoverPath As String

                            ' These defaults describe the drive item when the disc's cached
                            ' metadata is missing or incomplete: a 100 by 140 box, no rating, year
                            ' 1900, online status 1 and no series.
                            strCoverPath = "Images/Movie.Icon.Default.png"

                            Dim intCoverWidth As Integer = 100
                            Dim intCoverHeight As Integer = 140
                            Dim intRating As Integer = -1
                            Dim intProductionYear As Integer = 1900
                            Dim intOnlineStatus As Integer = 1
                            Dim intSeries As Integer = 0
                            Dim strCertification As String = ""
                            Dim strDisplayCriterias As String = ""
                            Dim strDiscId As String = ""

                            Dim objCdrom As New DvdControl.ManagedDvdController
                            ' The controller is pointed at the drive's VIDEO_TS folder. A disc id
                            ' is read only when InitializeInterfaces returns 0, and
                            ' ReleaseInterfaces is called in either case.
                            objCdrom.SetDvdDrive(strDiscDrive & "VIDEO_TS")
                            Dim intResult As Object = objCdrom.InitializeInterfaces()

                            If intResult = 0 Then
                                Dim Id64 As Long
                                Id64 = objCdrom.GetDiscID()
                                ' The 64-bit id is written in hexadecimal, with a pipe before the
                                ' last eight digits. For example, 0x1234ABCD5678EF00 becomes
                                ' "1234abcd|5678ef00". Ids shorter than eight digits stay unsplit.
                                strDiscId = System.Convert.ToString(Id64, 16)
                                If strDiscId.Length >= 8 Then
                                    strDiscId = strDiscId.Insert(strDiscId.Length - 8, "|")
                                End If
                            End If
                            objCdrom.ReleaseInterfaces()
                            ' An empty id means the interfaces failed. "0" means the id read as
                            ' zero. Neither leads to a metadata lookup.
                            If strDiscId <> "" And strDiscId <> "0" Then
                                Try
                                    Try
                                        Common.WriteLog("Loading title XML for " & strDiscId)
                                        ' A failure in LoadTitleXml is logged and ignored. The
                                        ' cache file is checked afterwards either way.
                                        LoadTitleXml(strDiscId, strDiscDrive)
                                    Catch ex As Exception
                                        Common.WriteLog("Error loading Title XML: " & ex.Message)
                                    End Try
                                    Dim strCacheFolder, strXMLPath As String
                                    strCacheFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MCE\BelneBex\DvdInfoCache"
                                    ' The cache file name replaces the pipe with a dash, so
                                    ' "1234abcd|5678ef00" is read from "1234abcd-5678ef00.xml".
                                    strXMLPath = strCacheFolder & "\" & strDiscId.Replace("|", "-") & ".xml"
                                    If System.IO.File.Exists(strXMLPath) Then
                                        Dim xmlD As New XmlDocument
                                        xmlD.XmlResolver = Nothing
                                        xmlD.Load(strXMLPath)
                                        Dim xmlDiscNode As XmlNode
                                        xmlDiscNode = xmlD.SelectSingleNode("METADATA/MDR-DVD")
                                        ' Each metadata field is optional and overrides its
                                        ' default only when present.
                                        If xmlDiscNode IsNot Nothing Then
                                            If xmlDiscNode.SelectSingleNode("title/titleTitle") IsNot Nothing Then
                                                strItemName = xmlDiscNode.SelectSingleNode("title/titleTitle").InnerText
                                            End If
                                            If xmlDiscNode.SelectSingleNode("movieReleaseYear") IsNot Nothing Then
                                                ' InnerText is converted to Integer implicitly. A
                                                ' non-numeric year or rating throws into the catch
                                                ' below, so the fields after it keep their defaults
                                                ' while the title already read stays.
                                                intProductionYear = xmlDiscNode.SelectSingleNode("movieReleaseYear").InnerText
                                            End If
                                            If xmlDiscNode.SelectSingleNode("title/providerRating") IsNot Nothing Then
                                                intRating = xmlDiscNode.SelectSingleNode("title/providerRating").InnerText
                                            End If
                                            If xmlDiscNode.SelectSingleNode("largeCoverParams") IsNot Nothing Then
                                                If xmlDiscNode.SelectSingleNode("largeCoverParams").InnerText <> "" Then
                                                    ' A non-empty largeCoverParams becomes a web address
                                                    ' for the cover. The image is downloaded only to
                                                    ' measure its width and height. If the download
                                                    ' fails, the 100 by 140 defaults remain.
                                                    strCoverPath = "http://images.windowsmedia.com/dvdcover/" & xmlDiscNode.SelectSingleNode("largeCoverParams").InnerText
                                                    Dim objStream As System.IO.Stream = Nothing
                                                    Try
                                                        objStream = Common.DownloadWebDataStream(strCoverPath, 5, 1000, 0)
                                                    Catch ex As Exception

                                                    End Try
                                                    If objStream IsNot Nothing Then
                                                        Dim imgCover As System.Drawing.Image
                                                        imgCover = System.Drawing.Image.FromStream(objStream)
                                                        intCoverWidth = imgCover.Width
                                                        intCoverHeight = imgCover.Height
                                                        imgCover.Dispose()
                                                    End If
                                                End If
                                            End If
                                            If xmlDiscNode.SelectSingleNode("MPAARating") IsNot Nothing Then
                                                strCertification = xmlDiscNode.SelectSingleNode("MPAARating").InnerText
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    Common.WriteLog("Exception: " & ex.Message & " - " & ex.StackTrace)
                                End Try
                            Else
                                Common.WriteLog("Disc id could not be read.")
                            End If

                            ' Spaces become &nbsp;, hyphens become the non-breaking hyphen entity
                            ' and double quotes become &#34;. This keeps a name on one line and
                            ' inside its HTML attribute. For example, "A-B C" becomes
                            ' "A&#8209;B&nbsp;C".
                            Dim strCleanItemName As String = Replace(Replace(Replace(strItemName, " ", "&nbsp;"), "-", "&#8209;"), Chr(34), "&#34;")
                            Dim strItemLink As String
                            ' Placeholder {0} is the focus index, {1} the item number, {2} the
                            ' cleaned name, {3} the cover and {4}/{5} its size. {7} is the popup
                            ' key in escaped single quotes, where database rows pass their numeric
                            ' id.
                            strItemLink = String.Format(xmlOpenItem.InnerText, intItemNumber + intOrdinaryItems, intItemNumber, strCleanItemName, strCoverPath, intCoverWidth, intCoverHeight, strViewMode, "\'" & EscapeJavaScript(strPopupKey) & "\'")

                            Dim strItemHTML As String
                            ' Drive arrays hold 20 values. The CSS classes are swapped for their
                            ' InDrive variants, and the popup key and series flag close the list.
                            ' Database arrays hold 21 values, with the collection number in place
                            ' of the key and an extra collection number before the series flag.
                            strItemHTML = "new Array(" & intLinkUp & "," & intLinkDown & "," & intLinkLeft & "," & intLinkRight & ",'" & Replace(Replace(xmlItemFocusClass.InnerText, "btnMedia_focus", "btnMediaInDrive_focus"), "listButton_focus", "listButtonInDrive_focus") & "','" & Replace(Replace(xmlItemNoFocusClass.InnerText, "btnMedia_nofocus", "btnMediaInDrive_nofocus"), "listButton_nofocus", "listButtonInDrive_nofocus") & "','" & Replace(Replace(xmlItemDormantClass.InnerText, "btnMedia_dormant", "btnMediaInDrive_dormant"), "listButton_dormant", "listButtonInDrive_dormant") & "','" & xmlTableDormantClass.InnerText & "','" & xmlTableNoFocusClass.InnerText & "','','" & strItemLink & "','" & EscapeJavaScript(strItemName) & "','" & EscapeJavaScript(strItemTagLine) & "'," & intRating & "," & intProductionYear & ",'" & strCertification & "','" & strDisplayCriterias & "'," & intOnlineStatus & ",'" & EscapeJavaScript(strPopupKey) & "'," & intSeries & ")"
                            ' Every entry is followed by "|". The trailing separator is removed
                            ' only at the return.
                            strItems = strItems & strItemHTML + "|"

                            Dim lngCellWidth As Object = 228
                            If intColumns = 4 Then
                                lngCellWidth = 258
                            Else
                                lngCellWidth = 228
                            End If

                            ' A separator template goes before every cell except the first in its
                            ' row.
                            If intY <> 1 Then strFocusTableHtml = strFocusTableHtml & xmlSeperatorTemplate.InnerText
                            ' The drive cell uses the item template with its button and text
                            ' classes renamed to the InDrive variants. {8} is the row number and
                            ' {9} is an empty display function.
                            strFocusTableHtml = strFocusTableHtml & String.Format(Replace(Replace(Replace(Replace(Replace(xmlItemTemplate.InnerText, "btnMedia_dormant", "btnMediaInDrive_dormant"), "btnMedia_pressed", "btnMediaInDrive_pressed"), "btnMedia_focus", "btnMediaInDrive_focus"), "listButton_dormant", "listButtonInDrive_dormant"), "listButtonText", "listButtonInDriveText"), intItemNumber + intOrdinaryItems, intItemNumber, strCleanItemName, strCoverPath, intCoverWidth, intCoverHeight, strViewMode, strPopupKey, intX, strDisplayFunction)

                        ElseIf intItemNumber <= intTotalItems Then
                            ' Both Fill and this reader run the same query, so the reader's rows
                            ' match the item numbers that follow the drive entries.
                            oleDr.Read()

                            Dim lngMovieId As Integer = oleDr.GetValue(0)
                            Dim strItemName As String
                            Dim strCleanItemName As String
                            Dim strCleanTitle As String
                            If Not oleDr.IsDBNull(1) Then
                                strItemName = oleDr.GetValue(1)
                                ' Genre names are translated again at display time, so the label
                                ' does not depend on the nvcLocalizedName column just written.
                                If strViewMode = "Genres" Then
                                    strItemName = Common.LocalizationListString(strItemName, "", "/genres/genre")
                                End If
                                strCleanItemName = Replace(Replace(Replace(strItemName, " ", "&nbsp;"), "-", "&#8209;"), Chr(34), "&#34;")
                                ' The title is escaped twice because it ends up inside
                                ' strItemLink, which is itself embedded in a quoted string of the
                                ' array and so is unescaped twice.
                                strCleanTitle = EscapeJavaScript(EscapeJavaScript(strItemName))
                            Else
                                strItemName = ""
                                strCleanItemName = ""
                                strCleanTitle = ""
                            End If

                            Dim strCoverPath As String
                            If Not oleDr.IsDBNull(2) Then
                                strCoverPath = oleDr.GetString(2)
                            Else
                                strCoverPath = ""
                            End If

                            ' Width, height, rating and year are read with GetInt32. Every query
                            ' must supply non-null integers in columns 3, 4, 7 and 9, which is why
                            ' the literal 0 or -1 fills them where no value exists.
                            Dim lngCoverWidth As Integer = oleDr.GetInt32(3)
                            Dim lngCoverHeight As Integer = oleDr.GetInt32(4)
                            Dim lngOnlineStatus As Integer = 0

                            ' Online status is read only for Titles and Series. Every other mode
                            ' reports 0, whatever column 5 holds.
                            If strViewMode = "Titles" Or strViewMode = "Series" Then
                                lngOnlineStatus = oleDr.GetValue(5)
                            End If

                            Dim lngSeries As Integer = 0
                            If strViewMode = "Titles" Or strViewMode = "Series" Then
                                Try
                                    ' A positive series count is raised by one. A holder with 3
                                    ' member rows gives 4, and the literal 1 in Series mode gives
                                    ' 2.
                                    lngSeries = oleDr.GetValue(12)
                                    If lngSeries > 0 Then
                                        lngSeries = lngSeries + 1
                                    End If
                                Catch ex As Exception

                                End Try
                            End If

                            Dim intCollectionNumber As Integer = 0
                            ' The collection number feeds the display-criteria slot only for
                            ' Titles and Series, and only when it is not -1. The raw value is
                            ' still sent as its own array entry.
                            intCollectionNumber = oleDr.GetValue(6)

                            Dim strCollectionNumber As String = ""

                            If strViewMode = "Titles" Or strViewMode = "Series" Then
                                If intCollectionNumber <> -1 Then
                                    strCollectionNumber = intCollectionNumber
                                End If
                            End If

                            ' Column 2 holds only a base name, so the cover file gets a prefix:
                            ' sbs for series (with ShowSerieIcon), onl for online titles (with
                            ' ShowOnlineIcon), otherwise tmb. For example, an online title whose
                            ' cover base is "123" reads Covers/onl123.jpg.
                            If strViewMode = "Titles" Or strViewMode = "Series" Then
                                If lngSeries > 0 And Common.GetUserConfiguration("ShowSerieIcon", "", 1) = 1 Then
                                    strCoverPath = Common.GetDatabasePath() & "Covers/sbs" & strCoverPath & ".jpg"
                                ElseIf (lngOnlineStatus = 1 Or lngOnlineStatus = 2) And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then  'Online
                                    strCoverPath = Common.GetDatabasePath() & "Covers/onl" & strCoverPath & ".jpg"
                                Else
                                    strCoverPath = Common.GetDatabasePath() & "Covers/tmb" & strCoverPath & ".jpg"
                                End If
                            ElseIf strViewMode = "Actors" Or strViewMode = "Directors" Or strViewMode = "TopActors" Or strViewMode = "TopDirectors" Or strViewMode = "DirectorAndActors" Then
                                strCoverPath = Common.GetDatabasePath() & "Photos/" & strCoverPath & ".jpg"
                            End If

                            Dim lngRating As Integer = oleDr.GetInt32(7)
                            Dim strTagLine As String = ""
                            If Not oleDr.IsDBNull(8) Then
                                strTagLine = oleDr.GetString(8)
                            Else
                                strTagLine = ""
                            End If

                            Dim lngProductionYear As Integer = oleDr.GetInt32(9)
                            Dim strCertification As String = ""
                            If Not oleDr.IsDBNull(10) Then
                                strCertification = EscapeJavaScript(oleDr.GetString(10))
                            Else
                                strCertification = ""
                            End If

                            Dim strCharacter As String
                            If Not oleDr.IsDBNull(11) Then
                                strCharacter = oleDr.GetString(11)
                            Else
                                strCharacter = ""
                            End If

                            Dim lngCoverWidths As Integer = 1
                            Dim lngCoverHeights As Integer = 1

                            ' An existing cover is scaled to fit a 100 by 140 box while keeping
                            ' its shape. A 200 by 200 cover compares 2 with 1.43 and becomes 100
                            ' by 100. A 100 by 300 cover becomes 140 high and 100 × 140/300 ≈ 47
                            ' wide.
                            If System.IO.File.Exists(strCoverPath) Then
                                If (lngCoverWidth / 100) > (lngCoverHeight / 140) Then
                                    lngCoverWidths = 100
                                    lngCoverHeights = lngCoverHeight * (100 / lngCoverWidth)
                                Else
                                    lngCoverWidths = lngCoverWidth * (140 / lngCoverHeight)
                                    lngCoverHeights = 140
                                End If
                            Else
                                ' A missing file is replaced by a stock image drawn at the full
                                ' 100 by 140. Modes with no image column, such as Genres or Years,
                                ' fall through to the transparent clear.gif.
                                If strViewMode = "Titles" Or strViewMode = "Series" Then
                                    If lngSeries > 0 And Common.GetUserConfiguration("ShowSerieIcon", "", 1) = 1 Then
                                        strCoverPath = "Images/Movie.Icon.Default.Series.png"
                                    ElseIf (lngOnlineStatus = 1 Or lngOnlineStatus = 2) And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then  'Online
                                        strCoverPath = "Images/Movie.Icon.Default.Online.png"
                                    Else
                                        strCoverPath = "Images/Movie.Icon.Default.png"
                                    End If
                                ElseIf strViewMode = "Actors" Or strViewMode = "Directors" Or strViewMode = "TopActors" Or strViewMode = "TopDirectors" Or strViewMode = "DirectorAndActors" Then
                                    strCoverPath = "Images/Actor.Icon.Default.png"
                                ElseIf strViewMode = "Directors" Then
                                    strCoverPath = "Images/Actor.Icon.Default.png"
                                Else
                                    strCoverPath = "Images/clear.gif"
                                End If
                                lngCoverWidths = 100
                                lngCoverHeights = 140
                            End If

                            Dim strItemLink As String
                            ' Database links add {7} as the row id, {8} as the grid row, {9} as
                            ' the character name and {10} as the twice-escaped title.
                            strItemLink = String.Format(xmlOpenItem.InnerText, intItemNumber + intOrdinaryItems, intItemNumber, strCleanItemName, strCoverPath, lngCoverWidths, lngCoverHeights, strViewMode, lngMovieId, intX, strCharacter, strCleanTitle)

                            Dim strItemHTML As String
                            strItemHTML = "new Array(" & intLinkUp & "," & intLinkDown & "," & intLinkLeft & "," & intLinkRight & ",'" & xmlItemFocusClass.InnerText & "','" & xmlItemNoFocusClass.InnerText & "','" & xmlItemDormantClass.InnerText & "','" & xmlTableDormantClass.InnerText & "','" & xmlTableNoFocusClass.InnerText & "','','" & strItemLink & "','" & EscapeJavaScript(strItemName) & "','" & EscapeJavaScript(strTagLine) & "'," & lngRating & "," & lngProductionYear & ",'" & strCertification & "','" & strCollectionNumber & "'," & lngOnlineStatus & "," & lngMovieId & "," & intCollectionNumber & "," & lngSeries & ")"
                            strItems = strItems & strItemHTML + "|"

                            Dim lngCellWidth As Object = 228
                            If intColumns = 4 Then
                                lngCellWidth = 258
                            Else
                                lngCellWidth = 228
                            End If

                            ' The item template gets the same first ten values as the link, so the
                            ' markup and the link stay in step.
                            If intY <> 1 Then strFocusTableHtml = strFocusTableHtml & xmlSeperatorTemplate.InnerText
                            strFocusTableHtml = strFocusTableHtml & String.Format(xmlItemTemplate.InnerText, intItemNumber + intOrdinaryItems, intItemNumber, strCleanItemName, strCoverPath, lngCoverWidths, lngCoverHeights, strViewMode, lngMovieId, intX, strCharacter)
                        Else
                            ' Padding cells in the last row use the empty template with the usual
                            ' separator. They produce no array entry, so the returned list holds
                            ' only real items.
                            If intY <> 1 Then strFocusTableHtml = strFocusTableHtml & xmlSeperatorTemplate.InnerText
                            strFocusTableHtml = strFocusTableHtml & xmlEmptyItemTemplate.InnerText
                        End If
                    Next

                    strFocusTableHtml = strFocusTableHtml & xmlRowEnd.InnerText
                    ' After the first row, intItemNumber equals intColumns, so this holds only for
                    ' a one-column list. In that case the optional separator is added once,
                    ' between rows one and two.
                    If intItemNumber = 1 Then
                        If xmlFirstAndSecondSeperatorTemplate IsNot Nothing Then strFocusTableHtml = strFocusTableHtml & xmlFirstAndSecondSeperatorTemplate.InnerText
                    End If
                Next
            Catch exError As Exception
                ' A rendering failure logs the error, closes the connection and returns "".
                ' strFocusTableHtml keeps whatever part of the table was already built.
                Common.WriteLog("GetFocusTable Exception: " & exError.Message & " - " & exError.StackTrace)
                conBelneBex.Close()
                Return "" 'An error occurred.
            End Try
            ' The table footer is added only when every row has rendered.
            strFocusTableHtml = strFocusTableHtml & xmlBottom.InnerText

            oleDr.Close()
            conBelneBex.Close()
            ' The trailing "|" is cut off, so "A|B|" is returned as "A|B". At least one item
            ' exists at this point, so strItems is never empty here.
            Return Mid(strItems, 1, Len(strItems) - 1)
        Catch exError As Exception
            ' Failures during querying, counting or template lookup end here and return an empty
            ' string.
            Common.WriteLog("GetFocusTable Exception: " & exError.Message & " - " & exError.StackTrace)
            Return "" 'An error occurred.
        End Try
    End Function

End Class
