Imports System.IO

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    'This sub make upgrade to the database version if neeeded
    Private Sub UpgradeDatabase()

        ' UpgradeDatabase is a chain of blocks, each guarded by "intDatabaseVer <= N" and each
        ' ending by storing its next version in tblDatabase. intDatabaseVer is read once and never
        ' changed, so an old database passes through every later block in order within one call. A
        ' database at version 5 runs the blocks for 5, 6, 7 and so on up to 30. One at 31 or above
        ' skips them all, and only the connection is opened and closed.
        Dim cnnDbCon As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")

        cnnDbCon.Open()

        'Get the current Databas versoin
        Dim intDatabaseVer As Integer = 0
        ' When tblDatabase does not exist, the SELECT throws and the error is swallowed. The
        ' version then stays 0, and an empty table also leaves it at 0. Either way the database is
        ' sent into the first block, which creates that table.
        Try
            Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

            acmCommand.CommandText = "SELECT intVersion FROM tblDatabase"
            Dim arReader As OleDb.OleDbDataReader = acmCommand.ExecuteReader()
            If arReader.Read Then
                intDatabaseVer = arReader.GetValue(0)
            End If
            arReader.Close()
        Catch ex As Exception
        End Try

        ' Each schema change sits in its own Try, so one failing statement does not stop the
        ' others. A column or table that already exists is one such case. The block ends by
        ' creating tblDatabase and inserting version 1. Because 0 is not above 2, the next block
        ' runs right after.
        If intDatabaseVer = 0 Then
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcTagLine TEXT(255)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                ' tblCertifications starts empty here. Rows are added on demand by the <=3 block
                ' and by UpdateTitle's lookups, and all six standard ratings are guaranteed by the
                ' <=9 block.
                acmCommand.CommandText = "CREATE TABLE tblCertifications (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblTitles ADD COLUMN intCertification NUMBER"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcCertificationCause TEXT(255)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "CREATE TABLE tblDatabase (intVersion NUMBER)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "INSERT INTO tblDatabase (intVersion) VALUES (1)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If

        ' Versions 0, 1 and 2 all land in this block, which adds nvcTrailerUrl and tries to find a
        ' trailer address for each title that has a stored page URL.
        If intDatabaseVer <= 2 Then
            MsgBox(LocalizationString(10081, ""))
            Me.Focus()
            ' While a reader is open on cnnDbCon, that OleDb connection cannot run other commands.
            ' Blocks that write rows during a read therefore open this second connection for the
            ' writes, and the same pattern recurs below.
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcTrailerUrl TEXT(255)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand

            ' Each non-empty stored URL is visited once. A value that contains "?" is rebuilt from
            ' the number after it, so a value ending in "?123456" becomes a title address ending
            ' in "tt123456". The whole loop body is inside a Try, so a bad row, download or parse
            ' skips only that title.
            acmCommand2.CommandText = "SELECT intId, nvcUrl FROM tblTitles WHERE tblTitles.nvcUrl <> ''"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            While arReader2.Read
                Try
                    Dim strIMDB As String = arReader2.GetString(1)
                    If InStr(strIMDB, "?") > 0 Then
                        Dim intTmp As Integer = CInt(Mid(strIMDB, InStr(strIMDB, "?") + 1))
                        strIMDB = "http://www.imdb.com/title/tt" & intTmp
                    End If
                    Dim strTrailerUrl As String = ""
                    Dim strHtml As String = ""
                    Try
                        ' The trailers page is fetched with the same arguments, 5, 1000, 0, that
                        ' every download in this method uses. A failure leaves strHtml empty, and
                        ' the title keeps no trailer.
                        strHtml = Me.DownloadWebDataString(strIMDB + "/trailers", 5, 1000, 0)

                        sbpStatus.Text = LocalizationString(10063, "")
                        Application.DoEvents()
                    Catch ex As Exception
                    End Try
                    If strHtml <> "" Then
                        If InStr(strHtml, "http://videodetective.com/home.asp?PublishedID=") > 0 Then
                            ' The first published-ID link is cut out up to the next double quote.
                            ' The number between its "=" and the first "&", or the end of the
                            ' link, becomes the id. For a link ending in "=4711&x=1", intStart
                            ' points just after "=", intEnd points at "&", and Mid returns "4711".
                            ' That id then builds the address of a second page.
                            Dim intStart As Integer = InStr(strHtml, "http://videodetective.com/home.asp?PublishedID=")
                            Dim intEnd As Integer = InStr(intStart, strHtml, """")
                            Dim strUrl As String = Mid(strHtml, intStart, intEnd - intStart)
                            intStart = InStr(strUrl, "=") + 1
                            If InStr(strUrl, "&") <> 0 Then
                                intEnd = InStr(strUrl, "&")
                            Else
                                intEnd = Len(strUrl) + 1
                            End If
                            Dim intID As Integer = Mid(strUrl, intStart, intEnd - intStart)
                            Dim strUrl2 As String = "http://www.videodetective.net/videoad/adredir.asp?publishedid=" & intID
                            Dim strHtml2 As String = ""

                            Try
                                strHtml2 = Me.DownloadWebDataString(strUrl2, 5, 1000, 0)
                            Catch ex As Exception
                            End Try
                            If strHtml2 <> "" Then
                                If InStr(strHtml2, "<REF HREF=""http://") > 0 Then
                                    intStart = InStr(strHtml2, "<REF HREF=""http://") + 11
                                    intEnd = InStr(intStart, strHtml2, """")

                                    strTrailerUrl = Mid(strHtml2, intStart, intEnd - intStart)
                                End If
                            End If
                        End If
                    End If
                    ' Only a non-empty trailer URL is written, through cnnDbCon2, because
                    ' arReader2 still holds cnnDbCon.
                    If strTrailerUrl <> "" Then
                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand

                        acmCommand2b.CommandText = "UPDATE tblTitles SET nvcTrailerUrl = '" & Common.SecureSQL(strTrailerUrl) & "' WHERE intId = " & arReader2.GetInt32(0)
                        acmCommand2b.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                End Try
            End While
            arReader2.Close()
            cnnDbCon2.Close()

            ' Version 3 is stored only after every title has been tried. Titles whose downloads
            ' failed simply stay without a trailer and are not retried later.
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 3"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10082, ""))
            Me.Focus()
        End If

        ' This block derives a certification and its reason for every title from the title's
        ' stored page. The defaults are "Unrated" and an empty reason, and titles without a URL or
        ' a usable page keep them.
        If intDatabaseVer <= 3 Then
            MsgBox(LocalizationString(10083, ""))
            Me.Focus()
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            Dim intCertificationID As Integer
            acmCommand2.CommandText = "SELECT intId, nvcLocalTitle, nvcUrl, intCertification FROM tblTitles"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intTitleID As Integer = arReader2.GetInt32(0)
                Dim strIMDB As String = ""
                Dim strTitle As String = arReader2.GetString(1)
                Dim lngCertificationNumber As Integer = 0

                ' intCertification is read only to guard against NULL. The value written back
                ' comes from the page, not from this column.
                If Not arReader2.IsDBNull(3) Then
                    lngCertificationNumber = arReader2.GetValue(3)
                Else
                    lngCertificationNumber = 0
                End If

                If Not arReader2.IsDBNull(2) Then
                    strIMDB = arReader2.GetString(2)
                Else
                    strIMDB = ""
                End If

                Dim strCertification As String = "Unrated"
                Dim strCertificationCause As String = ""

                If strIMDB <> "" Then
                    sbpStatus.Text = Replace(LocalizationString(10084, ""), "%1", strTitle)
                    Application.DoEvents()
                    Dim strHtml As String = ""
                    Try
                        strHtml = Me.DownloadWebDataString(strIMDB, 5, 1000, 0)
                        sbpStatus.Text = Replace(LocalizationString(10085, ""), "%1", strTitle)
                        Application.DoEvents()
                    Catch ex As Exception
                    End Try
                    If strHtml <> "" Then
                        If InStr(strHtml, "/mpaa") > 0 Then
                            If InStr(InStr(strHtml, "/mpaa"), strHtml, "Rated ") > 0 Then
                                ' Once the "/mpaa" marker and a later "Rated " are found, the
                                ' reason starts 5 characters past the next "</b>" and ends at
                                ' "<br>"; the 5 is the tag's 4 characters plus one. The rating is
                                ' the word after "Rated". For the reason "Rated R for violence",
                                ' intStart is 1 + 6 = 7, the next space is at 8, and Mid(…, 7, 1)
                                ' gives "R".
                                Dim intStart As Integer = InStr(InStr(strHtml, "/mpaa"), strHtml, "</b>") + 5
                                Dim intEnd As Integer = InStr(intStart, strHtml, "<br>")
                                strCertificationCause = Mid(strHtml, intStart, intEnd - intStart)
                                If strCertificationCause <> "" Then
                                    intStart = InStr(strCertificationCause, "Rated") + 6
                                    intEnd = InStr(intStart, strCertificationCause, " ")
                                    strCertification = Mid(strCertificationCause, intStart, intEnd - intStart)
                                End If
                            End If
                        End If
                        ' When the reason did not yield one of the five accepted ratings, the
                        ' certificate link is tried instead. Its value starts 22 characters after
                        ' the link text begins, which is the text's 21 characters plus one, and
                        ' ends at the next "&". Anything still outside G, PG, PG-13, R and NC-17
                        ' becomes "Unrated".
                        If strCertification <> "G" And strCertification <> "PG" And strCertification <> "PG-13" And strCertification <> "R" And strCertification <> "NC-17" Then
                            If InStr(strHtml, "List?certificates=USA") > 0 Then
                                Dim intStart As Integer = InStr(strHtml, "List?certificates=USA") + 22
                                Dim intEnd As Integer = InStr(intStart, strHtml, "&")
                                strCertification = Mid(strHtml, intStart, intEnd - intStart)
                            End If
                        End If
                        If strCertification <> "G" And strCertification <> "PG" And strCertification <> "PG-13" And strCertification <> "R" And strCertification <> "NC-17" Then
                            strCertification = "Unrated"
                        End If
                    End If
                    sbpStatus.Text = ""
                    Application.DoEvents()
                End If

                Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand

                ' The rating name is looked up in tblCertifications. If it is absent, it is
                ' inserted and then read again to get its autonumber id. Later titles with the
                ' same rating reuse that row. Only then are the title's intCertification and
                ' reason written, all through cnnDbCon2.
                acmCommand2b.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strCertification & "'"

                Dim arReader2b As OleDb.OleDbDataReader = acmCommand2b.ExecuteReader
                If Not arReader2b.Read Then
                    arReader2b.Close()
                    acmCommand2b.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('" & strCertification & "')"
                    acmCommand2b.ExecuteNonQuery()
                    acmCommand2b.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strCertification & "'"
                    arReader2b = acmCommand2b.ExecuteReader
                    If arReader2b.Read Then
                        intCertificationID = arReader2b.GetInt32(0)
                    Else
                        intCertificationID = 0
                    End If
                Else
                    intCertificationID = arReader2b.GetInt32(0)
                End If
                arReader2b.Close()
                acmCommand2b.CommandText = "UPDATE tblTitles SET intCertification = " & intCertificationID & ", " & _
                            "nvcCertificationCause = '" & Common.SecureSQL(strCertificationCause) & "' WHERE intId = " & intTitleID
                acmCommand2b.ExecuteNonQuery()
            End While
            arReader2.Close()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 4"
            acmCommand2.ExecuteNonQuery()
            cnnDbCon2.Close()
            MsgBox(LocalizationString(10086, ""))
            Me.Focus()
        End If

        ' This block fills the new nvcCharacter column of tblTitleActor by scanning each title's
        ' cast listing. It also creates tblLoaners and the intLenter column.
        If intDatabaseVer <= 4 Then
            MsgBox(LocalizationString(10145, ""))
            Me.Focus()
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand.CommandText = "ALTER TABLE tblTitleActor ADD COLUMN nvcCharacter TEXT(255)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcLocalTitle, nvcUrl FROM tblTitles ORDER BY nvcLocalTitle"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intTitleID As Integer = arReader2.GetInt32(0)
                Dim strTitle As String = arReader2.GetString(1)
                Dim strIMDB As String = ""

                If Not arReader2.IsDBNull(2) Then
                    strIMDB = arReader2.GetString(2)
                Else
                    strIMDB = ""
                End If

                If strIMDB <> "" Then
                    sbpStatus.Text = Replace(LocalizationString(10146, ""), "%1", strTitle)
                    Application.DoEvents()
                    Dim strHtml As String = ""
                    Try
                        strHtml = Me.DownloadWebDataString(strIMDB, 5, 1000, 0)
                    Catch ex As Exception
                    End Try
                    If strHtml <> "" Then
                        Dim intNumbersGetted As Integer = 0 'Only get the first 100, so it don't download everything if something goes wrong with the page.
                        Dim blnStop As Boolean = False
                        Dim intCast As Integer
                        ' The cast section is found by the first of three headings in the
                        ' lower-cased page. If none of them appears, intCast stays 0 and the scan
                        ' loop does not run for this title.
                        If InStr(LCase(strHtml), "cast overview") > 0 Then
                            intCast = InStr(LCase(strHtml), "cast overview")
                        ElseIf InStr(LCase(strHtml), "credited cast") > 0 Then
                            intCast = InStr(LCase(strHtml), "credited cast")
                        ElseIf InStr(LCase(strHtml), "cast:") > 0 Then
                            intCast = InStr(LCase(strHtml), "cast:")
                        End If
                        Dim intStart, intEnd As Integer
                        Do Until blnStop Or intCast = 0 Or intNumbersGetted >= 100
                            ' Each pass takes the text of the next link after intCast as the actor
                            ' name, up to the following "<", and cleans it with StripeString. A
                            ' "(more)" link, or a link with no "...." and character cell after it,
                            ' sets blnStop and ends the scan for this title.
                            intStart = InStr(InStr(intCast, strHtml, "<a href=") + 1, strHtml, ">") + 1
                            If intStart > 0 Then
                                intEnd = InStr(intStart, strHtml, "<")
                            Else
                                intEnd = 0
                            End If
                            If intStart > 0 Then
                                Dim strActor As String = Mid(strHtml, intStart, intEnd - intStart)
                                strActor = StripeString(strActor)

                                intStart = InStr(intCast, strHtml, "<a href=") + 9
                                If intStart > 0 Then
                                    intEnd = InStr(intStart, strHtml, ">") - 2
                                Else
                                    intEnd = 0
                                End If
                                If intStart > 0 Then
                                    If strActor <> "(more)" Then
                                        intStart = InStr(intStart, strHtml, "....")
                                        If intStart > 0 Then
                                            ' 17 is the length of the cell tag, so intStart lands
                                            ' on the character text, which runs to "</td>".
                                            intStart = InStr(intStart, strHtml, "<td valign=""top"">") + 17
                                        End If
                                        If intStart > 0 Then
                                            intEnd = InStr(intStart, strHtml, "</td>")
                                        Else
                                            intEnd = 0
                                        End If
                                        If intStart > 0 Then
                                            Dim strCharacter As String = Mid(strHtml, intStart, intEnd - intStart)

                                            ' The actor is matched by exact name among the actors
                                            ' already linked to this title. Only a match is
                                            ' updated and counted toward the limit of 100, so
                                            ' unmatched names do not use up that limit.
                                            Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                                            acmCommand2b.CommandText = "SELECT tblTitleActor.intID FROM tblTitleActor, tblTitles, tblActors WHERE tblTitles.intId = tblTitleActor.intTitle" & _
                                            " AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId = " & intTitleID & _
                                            " AND tblActors.nvcName = '" & Common.SecureSQL(strActor) & "'"
                                            Dim arReader2b As OleDb.OleDbDataReader = acmCommand2b.ExecuteReader
                                            If arReader2b.Read Then
                                                Dim intTitleActorID As Integer = arReader2b.GetInt32(0)
                                                arReader2b.Close()
                                                acmCommand2b.CommandText = "UPDATE tblTitleActor SET nvcCharacter = '" & Common.SecureSQL(strCharacter) & "' WHERE intId = " & intTitleActorID
                                                acmCommand2b.ExecuteNonQuery()
                                                intNumbersGetted = intNumbersGetted + 1
                                            Else
                                                arReader2b.Close()
                                            End If
                                        Else
                                            blnStop = True
                                        End If
                                    Else
                                        blnStop = True
                                    End If
                                End If
                            End If
                            ' The next search starts at intEnd, the end of the text just read. If
                            ' intEnd ended as 0, intCast becomes 0 and the loop condition stops
                            ' the scan.
                            intCast = intEnd
                        Loop
                    End If
                End If

            End While
            arReader2.Close()
            ' tblLoaners and intLenter are created again in the <=7 block under the same Try
            ' guard. A database that passes through both blocks therefore runs the second attempt
            ' harmlessly.
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand.CommandText = "CREATE TABLE tblLoaners (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand.CommandText = "ALTER TABLE tblTitles ADD COLUMN intLenter NUMBER"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 5"
            acmCommand2.ExecuteNonQuery()
            cnnDbCon2.Close()

            MsgBox(LocalizationString(10147, ""))
            Me.Focus()
        End If

        ' Biographies: a ntxBiography memo column is added to both tblDirectors and tblActors.
        ' Then every director and actor with a stored page URL gets text scraped from that URL
        ' followed by "/bio".
        If intDatabaseVer <= 5 Then
            MsgBox(LocalizationString(10148, ""))
            Me.Focus()

            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblDirectors ADD COLUMN ntxBiography MEMO"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "ALTER TABLE tblActors ADD COLUMN ntxBiography MEMO"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcName, nvcUrl FROM tblDirectors ORDER BY nvcName"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intDirectorID As Integer = arReader2.GetInt32(0)
                Dim strName As String = arReader2.GetString(1)

                Dim strOnline As String = ""
                If Not arReader2.IsDBNull(2) Then
                    strOnline = arReader2.GetString(2)
                Else
                    strOnline = ""
                End If

                If strOnline <> "" Then
                    sbpStatus.Text = Replace(LocalizationString(10141, ""), "%1", strName)
                    Application.DoEvents()
                    Dim strHtml As String = ""
                    Try
                        strHtml = Me.DownloadWebDataString(strOnline + "/bio", 5, 1000, 0)
                    Catch ex As Exception
                    End Try
                    If strHtml <> "" Then
                        Dim intEnd As Integer = 0
                        Dim intStart As Integer = 0

                        Dim strBio As String = ""

                        ' Both markers are required: the "Mini biography" heading and a later
                        ' biography paragraph tag. The text starts 18 characters after that tag,
                        ' which is the tag's own length, and runs to the next "<hr". Opening
                        ' paragraph tags are removed, closing ones become line breaks, HTML
                        ' entities are decoded, and the result is trimmed.
                        If InStr(strHtml, "Mini biography") <> 0 AndAlso InStr(InStr(strHtml, "Mini biography"), strHtml, "<p class=""biopar"">") <> 0 Then
                            intStart = InStr(InStr(strHtml, "Mini biography"), strHtml, "<p class=""biopar"">") + 18
                            If intStart > 0 Then
                                intEnd = InStr(intStart, strHtml, "<hr")
                            Else
                                intEnd = 0
                            End If
                            If intStart > 0 Then
                                strBio = Mid(strHtml, intStart, intEnd - intStart)
                                strBio = Replace(strBio, "<p class=""biopar"">", "")
                                strBio = Replace(strBio, "</p>", vbCrLf)
                                strBio = System.Web.HttpUtility.HtmlDecode(strBio)

                                strBio = Trim(strBio)
                            End If
                        End If

                        ' This update runs whenever the page was downloaded, even if no biography
                        ' was found. In that case it stores an empty string rather than leaving
                        ' the column NULL.
                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        acmCommand2b.CommandText = "UPDATE tblDirectors SET ntxBiography = '" & Common.SecureSQL(strBio) & "' WHERE intId = " & intDirectorID
                        acmCommand2b.ExecuteNonQuery()
                    End If
                End If
            End While
            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcName, nvcUrl FROM tblActors ORDER BY nvcName"
            arReader2 = acmCommand2.ExecuteReader
            ' The same scrape is repeated for actors. A new second connection is opened for the
            ' actor writes, and arReader2 is reused only after the director reader has been
            ' closed.
            cnnDbCon2 = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intActorID As Integer = arReader2.GetInt32(0)
                Dim strName As String = arReader2.GetString(1)

                Dim strOnline As String = ""
                If Not arReader2.IsDBNull(2) Then
                    strOnline = arReader2.GetString(2)
                Else
                    strOnline = ""
                End If

                If strOnline <> "" Then
                    sbpStatus.Text = Replace(LocalizationString(10143, ""), "%1", strName)
                    Application.DoEvents()

                    Dim strHtml As String = ""
                    Try
                        strHtml = Me.DownloadWebDataString(strOnline + "/bio", 5, 1000, 0)
                    Catch ex As Exception
                    End Try
                    If strHtml <> "" Then
                        Dim intEnd As Integer = 0
                        Dim intStart As Integer = 0

                        Dim strBio As String = ""

                        If InStr(strHtml, "Mini biography") <> 0 AndAlso InStr(InStr(strHtml, "Mini biography"), strHtml, "<p class=""biopar"">") <> 0 Then
                            intStart = InStr(InStr(strHtml, "Mini biography"), strHtml, "<p class=""biopar"">") + 18
                            If intStart > 0 Then
                                intEnd = InStr(intStart, strHtml, "<hr")
                            Else
                                intEnd = 0
                            End If
                            If intStart > 0 Then
                                strBio = Mid(strHtml, intStart, intEnd - intStart)
                                strBio = Replace(strBio, "<p class=""biopar"">", "")
                                strBio = Replace(strBio, "</p>", vbCrLf)
                                strBio = System.Web.HttpUtility.HtmlDecode(strBio)

                                strBio = Trim(strBio)
                            End If
                        End If

                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        acmCommand2b.CommandText = "UPDATE tblActors SET ntxBiography = '" & Common.SecureSQL(strBio) & "' WHERE intId = " & intActorID
                        acmCommand2b.ExecuteNonQuery()
                    End If
                End If
            End While
            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 6"
            acmCommand2.ExecuteNonQuery()
            sbpStatus.Text = ""

            MsgBox(LocalizationString(10149, ""))
            Me.Focus()
        End If

        ' Version 7 moves covers from stored full file paths to GUID-named files inside the
        ' database folder. Each readable cover is saved into NewCovers as <guid>.jpg together with
        ' three thumbnails prefixed tmb, onl and out. nvcCover is then set to the bare GUID. A
        ' path that no longer exists, or an image that fails to load, clears nvcCover.
        If intDatabaseVer <= 6 Then
            MsgBox(LocalizationString(10445, ""))

            If Not System.IO.Directory.Exists(GetDatabasePath() & "NewCovers") Then
                System.IO.Directory.CreateDirectory(GetDatabasePath() & "NewCovers")
            End If

            ' picCover is used as a holder for each loaded cover while its copies are drawn, and
            ' it is cleared before and after the loop. This leaves no title's cover showing once
            ' the upgrade is done.
            picCover.Image = Nothing
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight FROM tblTitles ORDER BY intId"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim strImage As String = ""
                Dim strImageTmb As String = ""
                Dim strImageOnl As String = ""
                Dim strImageOut As String = ""

                Dim intTitleID As Integer = arReader2.GetInt32(0)
                Dim strTitle As String = arReader2.GetString(1)
                Dim strCover As String = ""
                If Not arReader2.IsDBNull(2) Then
                    strCover = arReader2.GetString(2)
                End If
                If strCover <> "" Then
                    If System.IO.File.Exists(strCover) Then
                        'Get the dimension of the small cover
                        Dim img As Image = Nothing
                        Try
                            img = Image.FromFile(strCover)
                        Catch ex As Exception
                        End Try
                        If Not img Is Nothing Then
                            Dim strGuid As String = Guid.NewGuid.ToString
                            Me.picCover.Image = img
                            strImage = strGuid + ".jpg"
                            strImageTmb = "tmb" + strGuid + ".jpg"
                            strImageOnl = "onl" + strGuid + ".jpg"
                            strImageOut = "out" + strGuid + ".jpg"
                            Me.picCover.Image.Save(GetDatabasePath() & "NewCovers" & Path.DirectorySeparatorChar & strImage, Imaging.ImageFormat.Jpeg)
                            Dim intWidth As Integer = Me.picCover.Image.Width
                            Dim intHeight As Integer = Me.picCover.Image.Height
                            Dim intWidthStart As Integer = 1
                            Dim intHeigthStart As Integer = 1
                            ' The thumbnail fits a 100×140 box and keeps the aspect ratio. A
                            ' 400×500 cover gives 4 > 3.57, so it becomes 100 wide and
                            ' 500×(100/400) = 125 high. A 300×600 cover gives 3 < 4.29, so it
                            ' becomes 300×(140/600) = 70 wide and 140 high.
                            If intWidth / 100 > intHeight / 140 Then
                                intWidthStart = 100
                                intHeigthStart = intHeight * (100 / intWidth)
                            Else
                                intWidthStart = intWidth * (140 / intHeight)
                                intHeigthStart = 140
                            End If
                            Dim bm2 As Bitmap = New Bitmap(Me.picCover.Image, intWidthStart, intHeigthStart)
                            Dim g2 As Graphics = Graphics.FromImage(bm2)
                            g2.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g2.DrawImage(Me.picCover.Image, 0, 0, intWidthStart, intHeigthStart)
                            bm2.Save(GetDatabasePath() & "NewCovers" & Path.DirectorySeparatorChar & strImageTmb, Imaging.ImageFormat.Jpeg)
                            bm2.Dispose()

                            Dim bm3 As Bitmap = New Bitmap(Me.picCover.Image, intWidthStart, intHeigthStart)
                            Dim g3 As Graphics = Graphics.FromImage(bm3)
                            g3.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g3.DrawImage(Me.picCover.Image, 0, 0, intWidthStart, intHeigthStart)
                            ' The onl and out variants draw a 56×56 overlay from the install
                            ' Images folder at the top-right corner. For a thumbnail 100 wide, the
                            ' overlay is drawn at x = 44, y = 0.
                            g3.DrawImage(Image.FromFile(Common.GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "Online.png"), intWidthStart - 56, 0, 56, 56)

                            bm3.Save(GetDatabasePath() & "NewCovers" & Path.DirectorySeparatorChar & strImageOnl, Imaging.ImageFormat.Jpeg)
                            bm3.Dispose()

                            Dim bm4 As Bitmap = New Bitmap(Me.picCover.Image, intWidthStart, intHeigthStart)
                            Dim g4 As Graphics = Graphics.FromImage(bm4)
                            g4.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g4.DrawImage(Me.picCover.Image, 0, 0, intWidthStart, intHeigthStart)
                            g4.DrawImage(Image.FromFile(Common.GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "Out.png"), intWidthStart - 56, 0, 56, 56)

                            bm4.Save(GetDatabasePath() & "NewCovers" & Path.DirectorySeparatorChar & strImageOut, Imaging.ImageFormat.Jpeg)
                            bm4.Dispose()


                            Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                            acmCommand2b.CommandText = "UPDATE tblTitles SET nvcCover = '" & Common.SecureSQL(strGuid) & "' WHERE intId = " & intTitleID
                            acmCommand2b.ExecuteNonQuery()
                            img.Dispose()
                        Else
                            Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                            acmCommand2b.CommandText = "UPDATE tblTitles SET nvcCover = '' WHERE intId = " & intTitleID
                            acmCommand2b.ExecuteNonQuery()
                        End If
                    Else
                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        acmCommand2b.CommandText = "UPDATE tblTitles SET nvcCover = '' WHERE intId = " & intTitleID
                        acmCommand2b.ExecuteNonQuery()
                    End If
                End If
            End While
            Me.picCover.Image = Nothing

            ' Only after every row has been processed is the old Covers folder emptied, deleted
            ' and replaced by NewCovers. From then on, the GUID names in nvcCover resolve to files
            ' in Covers. UpdateTitle relies on this layout when it deletes and writes cover files.
            For Each strFile As String In System.IO.Directory.GetFiles(GetDatabasePath() & "Covers")
                System.IO.File.Delete(strFile)

            Next
            System.IO.Directory.Delete(GetDatabasePath() & "Covers")
            System.IO.Directory.Move(GetDatabasePath() & "NewCovers", GetDatabasePath() & "Covers")

            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 7"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10446, ""))
        End If

        ' This block adds the import columns and the intAmountReached column, then stores version
        ' 8 and resets intAmountReached to 0 in one statement. Each ALTER is guarded, including
        ' the repeated tblLoaners and intLenter changes.
        If intDatabaseVer <= 7 Then
            Dim acmCommand2 As OleDb.OleDbCommand

            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcImportId TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcImportGuid TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcImportGuid TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "CREATE TABLE tblLoaners (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN intLenter NUMBER"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblDatabase ADD COLUMN intAmountReached NUMBER"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try


            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 8, intAmountReached = 0"
            acmCommand2.ExecuteNonQuery()
        End If

        ' intSort orders the certifications as G 1, PG 2, PG-13 3, Unrated 4, R 5 and NC-17 6. All
        ' six updates share one Try, so an error stops those that follow it. The <=9 block applies
        ' them again after making sure each row exists.
        If intDatabaseVer <= 8 Then
            Dim acmCommand2 As OleDb.OleDbCommand

            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblCertifications ADD COLUMN intSort NUMBER"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 1 WHERE nvcName = 'G'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 2 WHERE nvcName = 'PG'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 3 WHERE nvcName = 'PG-13'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 4 WHERE nvcName = 'Unrated'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 5 WHERE nvcName = 'R'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 6 WHERE nvcName = 'NC-17'"
                acmCommand2.ExecuteNonQuery()

            Catch ex As Exception
            End Try

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 9"
            acmCommand2.ExecuteNonQuery()
        End If

        ' Each of the six ratings is looked up and inserted only if absent, so running this again
        ' never duplicates a name. The reader is closed before the INSERT because both use
        ' cnnDbCon.
        If intDatabaseVer <= 9 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            Dim arReader2 As OleDb.OleDbDataReader

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'G'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('G')"
                acmCommand2.ExecuteNonQuery()
            End If

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'PG'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('PG')"
                acmCommand2.ExecuteNonQuery()
            End If

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'PG-13'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('PG-13')"
                acmCommand2.ExecuteNonQuery()
            End If

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'Unrated'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('Unrated')"
                acmCommand2.ExecuteNonQuery()
            End If

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'R'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('R')"
                acmCommand2.ExecuteNonQuery()
            End If

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = 'NC-17'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                arReader2.Close()
            Else
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('NC-17')"
                acmCommand2.ExecuteNonQuery()
            End If

            Try
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 1 WHERE nvcName = 'G'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 2 WHERE nvcName = 'PG'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 3 WHERE nvcName = 'PG-13'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 4 WHERE nvcName = 'Unrated'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 5 WHERE nvcName = 'R'"
                acmCommand2.ExecuteNonQuery()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblCertifications SET intSort = 6 WHERE nvcName = 'NC-17'"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 10"
            acmCommand2.ExecuteNonQuery()
        End If

        ' The single intGenre column of tblTitles is copied into tblTitleGenre, a link table that
        ' allows more than one genre per title. Each title gets exactly one link row here, and
        ' intGenre itself is dropped in the <=14 block.
        If intDatabaseVer <= 10 Then
            MsgBox(LocalizationString(10447, ""))

            'Create the table
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand

                acmCommand.CommandText = "CREATE TABLE tblTitleGenre (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, intTitle NUMBER, intGenre NUMBER)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, intGenre FROM tblTitles ORDER BY intId"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intTitleID As Integer = arReader2.GetInt32(0)
                Dim intGenre As Integer = arReader2.GetInt32(1)

                'Create the record
                Dim acmCommand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                ' This insert goes through cnnDbCon2 because the reader over tblTitles still holds
                ' the main connection.
                acmCommand2B.CommandText = "INSERT INTO tblTitleGenre (intTitle, intGenre) VALUES (" & intTitleID & ", " & intGenre & ")"
                acmCommand2B.ExecuteNonQuery()
            End While
            arReader2.Close()
            cnnDbCon2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 11"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10448, ""))
        End If


        If intDatabaseVer <= 11 Then
            MsgBox(LocalizationString(10449, ""))

            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                ' tblFilters stores a filter's name, its online, watched and lent-out flags, and
                ' minimum and maximum values for year, runtime, rating and certification.
                ' tblFilterGenre links filters to genres by id.
                acmCommand.CommandText = "CREATE TABLE tblFilters (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255), " & _
                "intOnline NUMBER, intWatched NUMBER, intLentOut NUMBER, " & _
                "intMinProductionYear NUMBER, intMaxProductionYear NUMBER, intMinRuntime NUMBER, intMaxRuntime NUMBER, " & _
                "intMinRating NUMBER, intMaxRating NUMBER, intMinCertification NUMBER, intMaxCertification NUMBER)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try

                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand.CommandText = "CREATE TABLE tblFilterGenre (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, intFilter NUMBER, intGenre NUMBER)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 12"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10450, ""))
        End If


        If intDatabaseVer <= 12 Then
            Try
                Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                ' tblStartMenu holds a title, a GUID text and a position. The <=17 block drops it
                ' and recreates it empty.
                acmCommand.CommandText = "CREATE TABLE tblStartMenu (intTitle NUMBER, nvcGuid TEXT(255), intPosition NUMBER)"
                acmCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 13"
            acmCommand2.ExecuteNonQuery()
        End If

        ' This block changes director and actor photo references into GUID-named .jpg files in the
        ' Photos folder. A first pass only counts references and files not found. The second pass,
        ' which moves the files, runs only if none were missing or the user agrees to go on.
        If intDatabaseVer <= 13 Then

            MsgBox(LocalizationString(10451, ""))

            Dim intNumToThumb As Integer = 0
            Dim intNumThumbNotFound As Integer = 0

            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()

            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcImage FROM tblDirectors"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            While arReader2.Read
                Dim intId As Integer = arReader2.GetValue(0)
                'Get Thumbnail
                Dim strThumb As String = ""
                If Not arReader2.IsDBNull(1) Then
                    strThumb = arReader2.GetValue(1)
                End If

                'See if the thumbnail needs to be moved
                If strThumb <> "" Then
                    intNumToThumb = intNumToThumb + 1
                    ' Three stored forms are recognised. The first is a full path, whose second
                    ' character is ":". The second is a name ending in ".jpg" inside Photos. The
                    ' third is a 36-character name, the length of a GUID string, inside Photos
                    ' with or without ".jpg". For the last form, both candidate files must be
                    ' absent to count as not found. Values in any other form are counted as
                    ' references but never as not found.
                    If Mid(strThumb, 2, 1) = ":" Then
                        If Not File.Exists(strThumb) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    ElseIf Microsoft.VisualBasic.Right(strThumb, 4) = ".jpg" Then
                        If Not File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    Else
                        If Len(strThumb) = "36" AndAlso (Not File.Exists(GetDatabasePath() & "Photos\" & strThumb & ".jpg") And Not File.Exists(GetDatabasePath() & "Photos\" & strThumb)) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    End If
                End If
            End While
            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcImage FROM tblActors"
            arReader2 = acmCommand2.ExecuteReader
            While arReader2.Read
                Dim intId As Integer = arReader2.GetValue(0)
                'Get Thumbnail
                Dim strThumb As String = ""
                If Not arReader2.IsDBNull(1) Then
                    strThumb = arReader2.GetValue(1)
                End If

                If strThumb <> "" Then
                    intNumToThumb = intNumToThumb + 1
                    If Mid(strThumb, 2, 1) = ":" Then
                        If Not File.Exists(strThumb) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    ElseIf Microsoft.VisualBasic.Right(strThumb, 4) = ".jpg" Then
                        If Not File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    Else
                        If Len(strThumb) = "36" AndAlso (Not File.Exists(GetDatabasePath() & "Photos\" & strThumb & ".jpg") And Not File.Exists(GetDatabasePath() & "Photos\" & strThumb)) Then
                            intNumThumbNotFound = intNumThumbNotFound + 1
                        End If
                    End If
                End If
            End While
            arReader2.Close()

            Dim blnExcute As Boolean = False
            If intNumThumbNotFound = 0 Then
                blnExcute = True
            Else
                ' The localized text is formatted with the not-found count as {0} and the total
                ' count as {1}, so 3 of 40 photos not found fills those placeholders with 3 and
                ' 40.
                Dim intResult As Integer = MsgBox(System.String.Format(LocalizationString(10456, ""), intNumThumbNotFound, intNumToThumb), MsgBoxStyle.YesNo)
                If intResult = MsgBoxResult.Yes Then
                    blnExcute = True
                End If
            End If

            If blnExcute Then

                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "SELECT intId, nvcImage FROM tblDirectors"
                arReader2 = acmCommand2.ExecuteReader
                While arReader2.Read
                    Dim intId As Integer = arReader2.GetValue(0)
                    'Get Thumbnail
                    Dim strThumb As String = ""
                    If Not arReader2.IsDBNull(1) Then
                        strThumb = arReader2.GetValue(1)
                    End If

                    If strThumb <> "" Then
                        Dim strFileName As String = ""
                        ' A full path, or a ".jpg" name, is moved to Photos\<new guid>.jpg, so
                        ' "C:\pics\a.jpg" ends up as Photos\<guid>.jpg and the row stores only the
                        ' GUID. A 36-character name keeps its name, and its file gains ".jpg" if
                        ' it had no extension. Move errors are swallowed here and caught by the
                        ' existence check below.
                        If Mid(strThumb, 2, 1) = ":" Then
                            If File.Exists(strThumb) Then
                                Dim strTmp As String = Guid.NewGuid.ToString

                                strFileName = strTmp

                                Try
                                    File.Move(strThumb, GetDatabasePath() & "Photos\" & strFileName & ".jpg")
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            If Microsoft.VisualBasic.Right(strThumb, 4) = ".jpg" Then
                                If File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                                    Dim strTmp As String = Guid.NewGuid.ToString
                                    strFileName = strTmp
                                    Try
                                        File.Move(GetDatabasePath() & "Photos\" & strThumb, GetDatabasePath() & "Photos\" & strFileName & ".jpg")
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                If Len(strThumb) = "36" Then
                                    strFileName = strThumb
                                    If File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                                        Try
                                            File.Move(GetDatabasePath() & "Photos\" & (strThumb), GetDatabasePath() & "Photos\" & (strThumb) & ".jpg")
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                        ' When the expected Photos\<name>.jpg is not there after the move, the row
                        ' gets an empty string. Every stored value therefore names an existing
                        ' file or is empty.
                        If strFileName <> "" Then
                            If Not File.Exists(GetDatabasePath() & "Photos\" & strFileName & ".jpg") Then
                                strFileName = ""
                            End If
                        End If
                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        ' The value is passed as a parameter. OleDb binds "?" placeholders by
                        ' position, so the parameter name has no effect on the binding.
                        acmCommand2b.CommandText = "UPDATE tblDirectors SET nvcImage = ? WHERE intId = " & intId
                        acmCommand2b.Parameters.Add(New OleDb.OleDbParameter("@nvcImage", strFileName))
                        acmCommand2b.ExecuteNonQuery()
                    End If

                End While
                arReader2.Close()

                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "SELECT intId, nvcImage FROM tblActors"
                arReader2 = acmCommand2.ExecuteReader
                While arReader2.Read
                    Dim intId As Integer = arReader2.GetValue(0)
                    'Get Thumbnail
                    Dim strThumb As String = ""
                    If Not arReader2.IsDBNull(1) Then
                        strThumb = arReader2.GetValue(1)
                    End If

                    If strThumb <> "" Then
                        Dim strFileName As String = ""
                        If Mid(strThumb, 2, 1) = ":" Then
                            If File.Exists(strThumb) Then
                                Dim strTmp As String = Guid.NewGuid.ToString

                                strFileName = strTmp

                                Try
                                    File.Move(strThumb, GetDatabasePath() & "Photos\" & strFileName & ".jpg")
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            If Microsoft.VisualBasic.Right(strThumb, 4) = ".jpg" Then
                                If File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                                    Dim strTmp As String = Guid.NewGuid.ToString
                                    strFileName = strTmp
                                    Try
                                        File.Move(GetDatabasePath() & "Photos\" & strThumb, GetDatabasePath() & "Photos\" & strFileName & ".jpg")
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                If Len(strThumb) = "36" Then
                                    strFileName = strThumb
                                    If File.Exists(GetDatabasePath() & "Photos\" & strThumb) Then
                                        Try
                                            File.Move(GetDatabasePath() & "Photos\" & (strThumb), GetDatabasePath() & "Photos\" & (strThumb) & ".jpg")
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                        If strFileName <> "" Then
                            If Not File.Exists(GetDatabasePath() & "Photos\" & strFileName & ".jpg") Then
                                strFileName = ""
                            End If
                        End If
                        Dim acmCommand2b As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        acmCommand2b.CommandText = "UPDATE tblActors SET nvcImage = ? WHERE intId = " & intId
                        acmCommand2b.Parameters.Add(New OleDb.OleDbParameter("@nvcImage", strFileName))
                        acmCommand2b.ExecuteNonQuery()
                    End If

                End While
                arReader2.Close()
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 14"
                acmCommand2.ExecuteNonQuery()
                MsgBox(LocalizationString(10452, ""))
            Else
                ' When the user declines, a message is shown and the End statement that follows
                ' stops the application at once. The version stays at 13, so the same check runs
                ' again on the next start.
                MsgBox(LocalizationString(10453, ""))
                End
            End If
            cnnDbCon2.Close()

        End If

        'IMport ID
        If intDatabaseVer <= 14 Then
            ' Data-provider name and id columns are added to titles, actors and directors, and old
            ' URL, image-URL and genre columns are dropped. Every statement is in its own Try, so
            ' a column that is already present or already gone is passed over.
            MsgBox(LocalizationString(10454, ""))

            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcDataProvider TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcDataProviderId TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
                cnnDbCon2.Open()

                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "SELECT intId, nvcUrl FROM tblTitles"
                Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
                While arReader2.Read
                    Dim intId As Integer = arReader2.GetValue(0)

                    Dim strUrl As String = ""
                    If Not arReader2.IsDBNull(1) Then
                        strUrl = arReader2.GetValue(1)
                    End If

                    ' Only URLs that contain the title path get provider data. The provider name
                    ' is the one set in the code, and the id is the text after the last "/", so a
                    ' URL ending in "/title/tt0123" gives "tt0123". Rows without a URL have an
                    ' empty string, where IndexOf returns -1, so they are skipped.
                    If strUrl.IndexOf("http://www.imdb.com/title/") <> -1 Then
                        Dim strProviderName As String = "IMDB.com"
                        Dim strProviderId As String = Microsoft.VisualBasic.Right(strUrl, Len(strUrl) - InStrRev(strUrl, "/"))
                        Dim acmCOmmand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                        acmCOmmand2B.CommandText = "UPDATE tblTitles SET nvcDataProvider = ?, nvcDataProviderId = ? WHERE intId = " & intId
                        acmCOmmand2B.Parameters.Add(New OleDb.OleDbParameter("@nvcDataProvider", strProviderName))
                        acmCOmmand2B.Parameters.Add(New OleDb.OleDbParameter("@nvcDataProviderId", strProviderId & " "))
                        acmCOmmand2B.ExecuteNonQuery()
                    End If
                End While
                arReader2.Close()


                cnnDbCon2.Close()
            Catch ex As Exception
            End Try

            ' nvcUrl is dropped only after its ids have been copied into nvcDataProviderId. The
            ' same goes for intGenre, dropped further down, whose values the <=10 block moved into
            ' tblTitleGenre.
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles DROP COLUMN nvcUrl"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblActors ADD COLUMN nvcDataProvider TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblActors ADD COLUMN nvcDataProviderId TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblActors DROP COLUMN nvcImageUrl"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblDirectors ADD COLUMN nvcDataProvider TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblDirectors ADD COLUMN nvcDataProviderId TEXT(255)"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblDirectors DROP COLUMN nvcImageUrl"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblActors DROP COLUMN nvcUrl"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblDirectors DROP COLUMN nvcUrl"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "ALTER TABLE tblTitles DROP COLUMN intGenre"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Dim acmCommand As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand.CommandText = "UPDATE tblDatabase SET intVersion = 15"
            acmCommand.ExecuteNonQuery()

            MsgBox(LocalizationString(10455, ""))

        End If

        ' Old -1 placeholders for runtime and rating become 0, the same default UpdateTitle writes
        ' for an empty box.
        If intDatabaseVer <= 15 Then
            MsgBox(LocalizationString(10546, ""))

            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblTitles SET intRuntime = 0 WHERE intRuntime = -1"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblTitles SET intRating = 0 WHERE intRating = -1"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 16"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10547, ""))
        End If

        If intDatabaseVer <= 16 Then
            MsgBox(LocalizationString(10548, ""))

            'Convert the danish genres to English
            Dim aryTmp As ArrayList = New ArrayList(aryGenres) 'This arraylist is use to check if a genre is already in place.

            ' aryTmp is a copy of aryGenres and serves as the reference list of genre names. The
            ' rows of tblGenres are read on cnnDbCon while renames and deletes go through
            ' cnnDbCon2.
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")

            cnnDbCon2.Open()
            'Clear the genres that are not in the list
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcName FROM tblGenres"

            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader

            While arReader2.Read
                Dim intGenreId As Integer = arReader2.GetValue(0)

                Dim strGenre As String = ""
                If Not arReader2.IsDBNull(1) Then
                    strGenre = arReader2.GetValue(1)
                End If

                Dim strTranslate As String = strGenre

                ' The Select Case maps each listed name to its English name, and names without a
                ' Case keep their value. For example, "Gyser" becomes "Horror", and "Musik" and
                ' "Musik-dok" both become "Music".
                Select Case strTranslate
                    Case "Action"
                        strGenre = "Action"
                    Case "Dokumentar"
                        strGenre = "Documentary"
                    Case "Drama"
                        strGenre = "Drama"
                    Case "Eventyr"
                        strGenre = "Adventure"
                    Case "Familie"
                        strGenre = "Family"
                    Case "Gyser"
                        strGenre = "Horror"
                    Case "Komedie"
                        strGenre = "Comedy"
                    Case "Kærlighed"
                        strGenre = "Romance"
                    Case "Musik"
                        strGenre = "Music"
                    Case "Musik-dok"
                        strGenre = "Music"
                    Case "Musical"
                        strGenre = "Musical"
                    Case "Sci-Fi"
                        strGenre = "Science-Fiction"
                    Case "Sport"
                        strGenre = "Sports"
                    Case "Stand-Up"
                        strGenre = "Special Interest"
                    Case "Tegnefilm"
                        strGenre = "Animation"
                    Case "Thriller"
                        strGenre = "Suspense/Thriller"
                    Case "TV-serie"
                        strGenre = "Television"
                    Case "Undervisning"
                        strGenre = "Documentary"
                End Select
                ' ArrayList.Contains compares strings exactly, including case. When the mapped
                ' name is in the list, the row is renamed in place and keeps its intId, so
                ' tblTitleGenre links stay valid. Otherwise, rows whose name equals the mapped
                ' name are deleted.
                If Not aryTmp.Contains(strGenre) Then 'Not in the english list so delete it
                    acmCommand2 = cnnDbCon2.CreateCommand
                    acmCommand2.CommandText = "DELETE FROM tblGenres WHERE nvcName = ?"
                    acmCommand2.Parameters.Add(New OleDb.OleDbParameter("@nvcName", strGenre))
                    acmCommand2.ExecuteNonQuery()
                Else
                    'Rename the genre
                    acmCommand2 = cnnDbCon2.CreateCommand
                    acmCommand2.CommandText = "UPDATE tblGenres SET nvcName = ? WHERE intId = " & intGenreId
                    acmCommand2.Parameters.Add(New OleDb.OleDbParameter("@nvcName", strGenre))
                    acmCommand2.ExecuteNonQuery()
                End If
            End While
            arReader2.Close()

            ' Each genre in the reference list that still has no row is inserted. Links in
            ' tblTitleGenre whose genre id no longer exists are then pointed at the "Other" genre,
            ' if that genre exists.
            For Each strGenre As String In aryTmp
                acmCommand2 = cnnDbCon.CreateCommand
                acmCommand2.CommandText = "SELECT intId, nvcName FROM tblGenres WHERE nvcName = ?"
                acmCommand2.Parameters.Add(New OleDb.OleDbParameter("@nvcName", strGenre))
                arReader2 = acmCommand2.ExecuteReader
                If Not arReader2.Read Then
                    acmCommand2 = cnnDbCon2.CreateCommand
                    acmCommand2.CommandText = "INSERT INTO tblGenres (nvcName) VALUES (?)"
                    acmCommand2.Parameters.Add(New OleDb.OleDbParameter("@nvcName", strGenre))
                    acmCommand2.ExecuteNonQuery()
                End If
                arReader2.Close()
            Next

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId FROM tblGenres WHERE nvcName = 'Other'"
            arReader2 = acmCommand2.ExecuteReader
            If arReader2.Read Then
                Dim intOtherId As Integer = arReader2.GetValue(0)
                'Move genres without matching gendre id's to "Other"
                acmCommand2 = cnnDbCon2.CreateCommand
                acmCommand2.CommandText = "UPDATE tblTitleGenre SET intGenre = " & intOtherId & " WHERE intGenre NOT IN (SELECT intId FROM tblGenres)"
                acmCommand2.ExecuteNonQuery()
            End If
            arReader2.Close()

            cnnDbCon2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            ' A production year of 0 becomes 1900, the same default UpdateTitle puts in a
            ' non-numeric year box.
            acmCommand2.CommandText = "UPDATE tblTitles SET intProductionYear = 1900 WHERE intProductionYear = 0"
            acmCommand2.ExecuteNonQuery()

            'Increase Database version
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 17"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10547, ""))
        End If


        If intDatabaseVer <= 17 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            ' tblStartMenu is dropped and recreated with the same three columns, which empties it.
            acmCommand2.CommandText = "DROP TABLE tblStartMenu"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblStartMenu (intTitle NUMBER, nvcGuid TEXT(255), intPosition NUMBER)"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 18"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 18 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblTitleSeries (intTitle NUMBER, intTitleSerie NUMBER)"
            ' This creates tblTitleSeries and stores version 20. The block guarded by <= 20 then
            ' runs right after, as 18 and 19 both fall into it.
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 20"
            acmCommand2.ExecuteNonQuery()
        End If

        ' Series box-set thumbnails are made here. For every title whose file
        ' Covers\<nvcCover>.jpg exists, a copy fitted to 100×140 with the SeriesBoxSet overlay in
        ' its top-right corner is saved as sbs<nvcCover>.jpg beside the other cover files. These
        ' are the sbs files UpdateTitle deletes when a cover changes.
        If intDatabaseVer <= 20 Then
            MsgBox(LocalizationString(10445, ""))

            picCover.Image = Nothing
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight FROM tblTitles ORDER BY intId"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim strImageTmbSerie As String = ""

                Dim intTitleID As Integer = arReader2.GetInt32(0)
                Dim strTitle As String = arReader2.GetString(1)
                Dim strCover As String = ""
                If Not arReader2.IsDBNull(2) Then
                    ' From version 7 on, nvcCover holds a GUID rather than a path. The file path
                    ' is therefore built from the database folder, the Covers subfolder and
                    ' ".jpg".
                    strCover = GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & arReader2.GetString(2) & ".jpg"
                End If
                If strCover <> "" Then
                    If System.IO.File.Exists(strCover) Then
                        'Get the dimension of the small cover
                        Dim img As Image = Nothing
                        Try
                            img = Image.FromFile(strCover)
                        Catch ex As Exception
                        End Try
                        If Not img Is Nothing Then
                            Dim strGuid As String = Guid.NewGuid.ToString
                            Me.picCover.Image = img
                            strImageTmbSerie = "sbs" & arReader2.GetString(2) & ".jpg"

                            Dim intWidth As Integer = Me.picCover.Image.Width
                            Dim intHeight As Integer = Me.picCover.Image.Height
                            Dim intWidthStart As Integer = 1
                            Dim intHeigthStart As Integer = 1
                            If intWidth / 100 > intHeight / 140 Then
                                intWidthStart = 100
                                intHeigthStart = intHeight * (100 / intWidth)
                            Else
                                intWidthStart = intWidth * (140 / intHeight)
                                intHeigthStart = 140
                            End If


                            Dim bm2 As Bitmap = New Bitmap(Me.picCover.Image, intWidthStart, intHeigthStart)
                            Dim g2 As Graphics = Graphics.FromImage(bm2)
                            g2.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g2.DrawImage(Me.picCover.Image, 0, 0, intWidthStart, intHeigthStart)
                            g2.DrawImage(Image.FromFile(Common.GetInstallPath() & "Images" & Path.DirectorySeparatorChar & "SeriesBoxSet.png"), intWidthStart - 56, 0, 56, 56)


                            bm2.Save(GetDatabasePath() & "Covers" & Path.DirectorySeparatorChar & strImageTmbSerie, Imaging.ImageFormat.Jpeg)
                            bm2.Dispose()
                            img.Dispose()
                        End If
                    End If
                End If
            End While
            Me.picCover.Image = Nothing
            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 21"
            acmCommand2.ExecuteNonQuery()

            MsgBox(LocalizationString(10446, ""))
        End If

        If intDatabaseVer <= 21 Then
            Dim acmCommand2 As OleDb.OleDbCommand

            acmCommand2 = cnnDbCon.CreateCommand
            ' tblCategories holds the category names and tblTitleCategory links titles to
            ' categories. Neither is wrapped in a Try, so they are created once, on the way
            ' through this block.
            acmCommand2.CommandText = "CREATE TABLE tblCategories (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblTitleCategory (intTitle NUMBER, intCategory NUMBER)"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 22"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 22 Then

            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")

            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblFilterCategory (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, intFilter NUMBER, intCategory NUMBER)"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId FROM tblFilters"

            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            cnnDbCon2.Open()
            While arReader2.Read
                Dim acmCommand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                ' Every existing filter gets one tblFilterCategory row with category 0. The second
                ' connection is opened after the reader has started and is closed before it.
                acmCommand2B.CommandText = "INSERT INTO tblFilterCategory (intFilter, intCategory) VALUES (" & arReader2.GetValue(0) & ",0)"
                acmCommand2B.ExecuteNonQuery()
            End While
            cnnDbCon2.Close()
            arReader2.Close()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 23"
            acmCommand2.ExecuteNonQuery()

        End If

        If intDatabaseVer <= 23 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblGenres ADD COLUMN nvcLocalizedName TEXT(255)"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 24"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 24 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblOptions (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcValue TEXT(255), nvcLocalizedName TEXT(255))"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('LastAdded')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('NotWatched')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('OnlineTitles')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('AllTitles')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('Genres')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('Filters')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('Categories')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('Options')"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "INSERT INTO tblOptions (nvcValue) VALUES ('Series')"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 25"
            acmCommand2.ExecuteNonQuery()
        End If

        ' Disc records replace each title's online flag, folder and offline number. Titles are
        ' numbered 1, 2, 3 and so on in intId order into intCollectionNumber, and each title gets
        ' one tblDiscs row.
        If intDatabaseVer <= 25 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblDiscs (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, intTitle NUMBER, nvcLabel TEXT(255), intLocation NUMBER, nvcLocation TEXT(255), nvcSlot TEXT(255))"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN intCollectionNumber Number"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, bitOnline, nvcFolder, intOfflineNumber FROM tblTitles ORDER BY intId"
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            Dim intCollectionNumber As Integer = 0
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            cnnDbCon2.Open()

            While arReader2.Read
                intCollectionNumber = intCollectionNumber + 1

                Dim acmCOmmand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                acmCOmmand2B.CommandText = "UPDATE tblTitles SET intCollectionNumber = " & intCollectionNumber & " WHERE intId = " & arReader2.GetValue(0)
                acmCOmmand2B.ExecuteNonQuery()

                Dim blnOnline As Boolean = arReader2.GetValue(1)

                Dim strLabel As String = ""

                Dim intStatus As Integer = 0
                Dim strFolder As String = ""
                Dim strTmp As String = ""
                ' Online titles get location 1 and their folder. Offline titles get location 3 and
                ' a label made of localized text 10221, a space and the offline number, so offline
                ' number 7 gives "<text> 7". A NULL folder or number leaves that field empty.
                If blnOnline Then
                    intStatus = 1
                    If Not arReader2.IsDBNull(2) Then
                        strFolder = arReader2.GetValue(2)
                    End If
                Else
                    intStatus = 3
                    If Not arReader2.IsDBNull(3) Then
                        strLabel = LocalizationString(10221, "") & " " & arReader2.GetValue(3)
                    End If
                End If

                acmCOmmand2B = cnnDbCon2.CreateCommand
                acmCOmmand2B.CommandText = "INSERT INTO tblDiscs (intTitle, nvcLabel, intLocation, nvcLocation, nvcSlot) VALUES (" & arReader2.GetValue(0) & _
                ",'" & Common.SecureSQL(strLabel) & "'," & intStatus & ", '" & Common.SecureSQL(strFolder) & "', '')"
                acmCOmmand2B.ExecuteNonQuery()

            End While
            cnnDbCon2.Close()

            arReader2.Close()

            ' The three old columns are dropped only after every title has its disc row, because
            ' the loop above reads them.
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblTitles DROP COLUMN nvcFolder"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblTitles DROP COLUMN bitOnline"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblTitles DROP COLUMN intOfflineNumber"
            acmCommand2.ExecuteNonQuery()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 26"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 26 Then
            Dim acmCommand2 As OleDb.OleDbCommand
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "CREATE TABLE tblTitlePoints (intTitle NUMBER, intPoints NUMBER, nvcSession TEXT(255))"
            acmCommand2.ExecuteNonQuery()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 27"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 27 Then
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            'Strip the leading line feed
            acmCommand2.CommandText = "SELECT intId, nvcLocalTitle, nvcOriginalTitle FROM tblTitles"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()
            While arReader2.Read
                Dim intTitleId As Integer = arReader2.GetValue(0)
                Dim strLocalTitle As String = ""
                If Not arReader2.IsDBNull(1) Then
                    strLocalTitle = arReader2.GetValue(1)
                End If
                Dim strOriginalTitle As String = ""
                If Not arReader2.IsDBNull(2) Then
                    strOriginalTitle = arReader2.GetValue(2)
                End If
                If strLocalTitle <> "" Then
                    ' Only one leading line feed, character code 10, is removed from each title. A
                    ' second line feed, or a carriage return, stays in place. Every row is written
                    ' back whether or not it changed.
                    If Asc(strLocalTitle.Substring(0, 1)) = 10 Then
                        strLocalTitle = strLocalTitle.Substring(1)
                    End If
                End If
                If strOriginalTitle <> "" Then
                    If Asc(strOriginalTitle.Substring(0, 1)) = 10 Then
                        strOriginalTitle = strOriginalTitle.Substring(1)
                    End If
                End If
                Dim acmCommand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                acmCommand2B.CommandText = "UPDATE tblTitles SET nvcLocalTitle = '" & Common.SecureSQL(strLocalTitle) & "', nvcOriginalTitle = '" & Common.SecureSQL(strOriginalTitle) & "' WHERE intId = " & intTitleId
                acmCommand2B.ExecuteNonQuery()
            End While
            arReader2.Close()
            cnnDbCon2.Close()
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 28"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 28 Then
            ' Common.CleanUnusedCovers is given the open main connection before the version moves
            ' to 29.
            Common.CleanUnusedCovers(cnnDbCon)
            'Increase the database version
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 29"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 29 Then
            'Add the new trailer type column
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "ALTER TABLE tblTitles ADD COLUMN intTrailerType NUMBER"
            acmCommand2.ExecuteNonQuery()

            'Detect the type of trailer
            Dim cnnDbCon2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDbCon2.Open()

            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "SELECT intId, nvcTrailerUrl FROM tblTitles"
            Dim arReader2 As OleDb.OleDbDataReader = acmCommand2.ExecuteReader
            While arReader2.Read
                Dim strUrl As String = ""
                If Not arReader2.IsDBNull(1) Then
                    strUrl = arReader2.GetValue(1)
                End If
                Dim intType As Integer = -1
                If strUrl <> "" Then
                    strUrl = strUrl.Replace("file:////", "")
                    strUrl = strUrl.Replace("file:///", "")
                    strUrl = strUrl.Replace("file://", "")
                    strUrl = strUrl.Replace("file:/", "")

                    If System.IO.File.Exists(strUrl) Then
                        intType = 1
                    Else
                        If System.IO.Directory.Exists(strUrl) Then
                            intType = 2
                        Else
                            strUrl = ""
                        End If
                    End If
                End If
                Dim acmCommand2B As OleDb.OleDbCommand = cnnDbCon2.CreateCommand
                ' Every row is written back, so the stored trailer URL loses its file prefixes as
                ' well. This is the intTrailerType column UpdateTitle later writes from
                ' intLocalTrailerType.
                acmCommand2B.CommandText = "UPDATE tblTitles SET nvcTrailerUrl = '" & Common.SecureSQL(strUrl) & "', intTrailerType = " & intType & " WHERE intId = " & arReader2.GetInt32(0)
                acmCommand2B.ExecuteNonQuery()
            End While
            arReader2.Close()
            cnnDbCon2.Close()

            'Change the database version number
            acmCommand2 = cnnDbCon.CreateCommand
            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 30"
            acmCommand2.ExecuteNonQuery()
        End If

        If intDatabaseVer <= 30 Then
            Dim acmCommand2 As OleDb.OleDbCommand = cnnDbCon.CreateCommand

            Try
                ' The bitExcludeHolder YESNO column is added under a Try guard, and version 31 is
                ' stored. Version 31 is the last version this method checks for.
                acmCommand2.CommandText = "ALTER TABLE tblTitleSeries ADD COLUMN bitExcludeHolder YESNO"
                acmCommand2.ExecuteNonQuery()
            Catch ex As Exception

            End Try

            acmCommand2 = cnnDbCon.CreateCommand

            acmCommand2.CommandText = "UPDATE tblDatabase SET intVersion = 31"
            acmCommand2.ExecuteNonQuery()
        End If

        ' Only the main connection is closed here. Each second connection was opened and closed
        ' inside its own block.
        cnnDbCon.Close()
    End Sub

End Class
