' Builds the focus-navigable result list for one search mode and returns it as script row
' definitions, while also writing matching HTML into the class field strFocusTableHtml. Title,
' actor and director modes read rows from a Jet database. The three trailer modes and the stream
' mode read from the class XML fields xmlTrailers and xmlStreams instead, and clear those fields
' once rendered. Each item gets a row definition and a table row that share one number: its list
' position plus intOrdinaryItems. That number links the script array to the "item" element id and
' to the DoNavigation call. The helpers at the end escape text for HTML and JavaScript, and copy a
' data reader into a DataSet.
Imports System.Xml

Partial Public Class Collection

#Region "Initialization"

    ''' <summary>
    ''' Returns the row definitions joined by "|", and leaves the HTML table in strFocusTableHtml,
    ''' so callers need both the return value and that field. intOrdinaryItems shifts every item
    ''' number, so 1 makes the first result item2.
    ''' </summary>
    Public Function GetFocusSearchTable(ByVal strSearchMode As String, ByVal strSearchString As String, Optional ByVal bolRestricted As Boolean = True, Optional ByVal intOrdinaryItems As Integer = 1) As String
        Dim intListIndex As Integer
        Dim intCategory As Integer

        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As OleDb.OleDbConnection

        Dim intMPAAMaxAllowedNumber As Integer
        Dim intResults As Integer
        Dim strRows As String = ""

        ' Set a value for the MPAA max allowed
        intMPAAMaxAllowedNumber = 10
        ' Unrestricted calls keep 10 as the ceiling compared against tblCertifications.intSort.
        ' Restricted calls take the ceiling from GetMPAAMaxAllowedNumber.
        If bolRestricted = True Then intMPAAMaxAllowedNumber = GetMPAAMaxAllowedNumber()
        intCategory = 0
        ' A category of 0 means no category filter, and the Titles query below skips the join in
        ' that case.
        If bolRestricted = True Then intCategory = GetCategoryRestricted("")
        ' Search for items to add
        intResults = GetSearchCollectionItems(strSearchMode, strSearchString, True)

        ' Open the db connection
        objConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        ' The connection is opened for every mode, including the XML ones that never query it. The
        ' Finally block closes it even when a branch throws.
        Try
        objConnection.Open()
        objCommand = objConnection.CreateCommand()

        ' A mode not listed here leaves strFocusTableHtml as it was from the previous call and
        ' returns an empty string.
        Select Case strSearchMode
            Case "Titles"
                Dim intListIndexPrevious As Integer
                Dim intListIndexNext As Integer
                Dim intListIndexPageUp As Integer
                Dim intListIndexPageDown As Integer
                Dim intId As Integer
                Dim strTitle As String
                Dim strRow As String
                Dim strCategoryJoin As String = ""
                ' Only titles linked to the restricted category in tblTitleCategory are kept.
                If intCategory <> 0 Then
                    strCategoryJoin = strCategoryJoin & " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & intCategory & ")"
                End If
                ' Matches on either title, limited by certification. Rows where either title
                ' starts with the search text sort first, then by local title. For "Star", "Star
                ' Wars" comes before "Lone Star".
                objCommand.CommandText = "SELECT TOP 50 tblTitles.intId, tblTitles.nvcLocalTitle FROM tblTitles, tblCertifications WHERE tblTitles.intCertification = tblCertifications.intId" & strCategoryJoin & " AND tblCertifications.intSort <= " & intMPAAMaxAllowedNumber & " AND (tblTitles.nvcLocalTitle LIKE '%" & SecureSQL(strSearchString) & "%' OR tblTitles.nvcOriginalTitle LIKE '%" & SecureSQL(strSearchString) & "%') ORDER BY IIF(LEFT(tblTitles.nvcLocalTitle, LEN('" & SecureSQL(strSearchString) & "')) = '" & SecureSQL(strSearchString) & "',1, IIF(LEFT(tblTitles.nvcOriginalTitle, LEN('" & SecureSQL(strSearchString) & "')) = '" & SecureSQL(strSearchString) & "',1,0)) DESC, tblTitles.nvcLocalTitle;"
                ' The field is reset here, so each call replaces rather than extends the previous
                ' table.
                strFocusTableHtml = ""
                strFocusTableHtml &= "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""3"" Class=""btnButtonTable_dormant"">"
                Dim objDataReaderTitles As OleDb.OleDbDataReader
                objDataReaderTitles = objCommand.ExecuteReader()
                ' The loop length comes from GetSearchCollectionItems, not from the reader. Each
                ' pass reads exactly one row, so that count is expected not to exceed the rows
                ' this query returns, which is at most 50.
                For intListIndex = 1 To intResults
                    objDataReaderTitles.Read()
                    ' Get the neighbours
                    intListIndexPrevious = 0
                    intListIndexNext = 0
                    intListIndexPageUp = 0
                    intListIndexPageDown = 0
                    ' Neighbours use the shifted item numbers. With intOrdinaryItems = 1 and 3
                    ' results, item 1 becomes item2 (previous -1, next 3), item 2 becomes item3
                    ' (previous 2, next 4), and item 3 becomes item4 (previous 3, next -1).
                    If intListIndex = 1 Then
                        intListIndexPrevious = -1
                    Else
                        intListIndexPrevious = intListIndex + intOrdinaryItems - 1
                    End If
                    If intListIndex = intResults Then
                        intListIndexNext = -1
                    Else
                        intListIndexNext = intListIndex + intOrdinaryItems + 1
                    End If
                    ' Page up always targets item 1, and page down is always -1.
                    intListIndexPageUp = 1
                    intListIndexPageDown = -1
                    ' Add rows
                    intId = objDataReaderTitles.GetValue(0)
                    ' A null title becomes an empty label rather than failing the string
                    ' conversion.
                    If Not objDataReaderTitles.IsDBNull(1) Then
                        strTitle = objDataReaderTitles.GetValue(1)
                    Else
                        strTitle = ""
                    End If
                    ' The first four array entries are the neighbour numbers, followed by the CSS
                    ' classes for each state, the action run on selection, and the label.
                    strRow = "new Array(" & intListIndexPrevious & "," & intListIndexNext & "," & intListIndexPageUp & "," & intListIndexPageDown & ",'listButton_focus','listButton_nofocus','listButton_dormant','btnButtonTable_dormant','btnButtonTable_nofocus','','openElement(" & intId & ")','" & EscapeJavaScript(strTitle) & "','',0,0,'')"
                    ' Each row ends with "|", and the final one is trimmed before returning.
                    strRows &= strRow & "|"

                    ' HtmlText must run before the two Replace calls. Done the other way round,
                    ' the "&" in the new "&nbsp;" and "&#8209;" would become "&amp;". Non-breaking
                    ' spaces and hyphens keep each button label on one line.
                    Me.strFocusTableHtml &= "<tr><td onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'listButton_pressed')"" onmouseup=""btnHiLite(this.children(0),'listButton_focus')"" onclick=""DoNavigation(" & intListIndex + intOrdinaryItems & ")""><span class=""listButton_dormant"" id=""item" & intListIndex + intOrdinaryItems & """></span><span class=""listButtonText"">" & Replace(Replace(HtmlText(strTitle), " ", "&nbsp;"), "-", "&#8209;") & "</span></td></tr>"
                Next
                objDataReaderTitles.Close()
                strFocusTableHtml &= "</table>"
            ' Same layout as Titles, but the actor query has no certification or category filter,
            ' so bolRestricted only affects the search count here.
            Case "Actors"
                Dim intListIndexPrevious As Integer
                Dim intListIndexNext As Integer
                Dim intListIndexPageUp As Integer
                Dim intListIndexPageDown As Integer
                Dim intId As Integer
                Dim strActor As String
                Dim strRow As String
                ' Names starting with the search text rank first, then the rest alphabetically.
                objCommand.CommandText = "SELECT TOP 50 intId, nvcName FROM tblActors WHERE nvcName LIKE '%" & SecureSQL(strSearchString) & "%' ORDER BY IIF(LEFT(tblActors.nvcName, LEN('" & SecureSQL(strSearchString) & "')) = '" & SecureSQL(strSearchString) & "',1, 0) DESC, nvcName;"
                strFocusTableHtml = ""
                strFocusTableHtml &= "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""3"" Class=""btnButtonTable_dormant"">"
                Dim objDataReaderActors As OleDb.OleDbDataReader
                objDataReaderActors = objCommand.ExecuteReader()
                For intListIndex = 1 To intResults
                    objDataReaderActors.Read()
                    ' Get the neighbours
                    intListIndexPrevious = 0
                    intListIndexNext = 0
                    intListIndexPageUp = 0
                    intListIndexPageDown = 0
                    If intListIndex = 1 Then
                        intListIndexPrevious = -1
                    Else
                        intListIndexPrevious = intListIndex + intOrdinaryItems - 1
                    End If
                    If intListIndex = intResults Then
                        intListIndexNext = -1
                    Else
                        intListIndexNext = intListIndex + intOrdinaryItems + 1
                    End If
                    intListIndexPageUp = 1
                    intListIndexPageDown = -1
                    ' Add rows
                    intId = objDataReaderActors.GetValue(0)
                    If Not objDataReaderActors.IsDBNull(1) Then
                        strActor = objDataReaderActors.GetValue(1)
                    Else
                        strActor = ""
                    End If
                    strRow = "new Array(" & intListIndexPrevious & "," & intListIndexNext & "," & intListIndexPageUp & "," & intListIndexPageDown & ",'listButton_focus','listButton_nofocus','listButton_dormant','btnButtonTable_dormant','btnButtonTable_nofocus','','openElement(" & intId & ")','" & EscapeJavaScript(strActor) & "','',0,0,'')"
                    strRows &= strRow & "|"

                    Me.strFocusTableHtml &= "<tr><td onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'listButton_pressed')"" onmouseup=""btnHiLite(this.children(0),'listButton_focus')"" onclick=""DoNavigation(" & intListIndex + intOrdinaryItems & ")""><span class=""listButton_dormant"" id=""item" & intListIndex + intOrdinaryItems & """></span><span class=""listButtonText"">" & Replace(Replace(HtmlText(strActor), " ", "&nbsp;"), "-", "&#8209;") & "</span></td></tr>"
                Next
                objDataReaderActors.Close()
                strFocusTableHtml &= "</table>"
            ' Same handling as Actors, reading from tblDirectors.
            Case "Directors"
                Dim intListIndexPrevious As Integer
                Dim intListIndexNext As Integer
                Dim intListIndexPageUp As Integer
                Dim intListIndexPageDown As Integer
                Dim intId As Integer
                Dim strDirector As String
                Dim strRow As String
                ' Directors whose names start with the search text sort ahead of names that only
                ' contain it.
                objCommand.CommandText = "SELECT TOP 50 intId, nvcName FROM tblDirectors WHERE nvcName LIKE '%" & SecureSQL(strSearchString) & "%' ORDER BY IIF(LEFT(tblDirectors.nvcName, LEN('" & SecureSQL(strSearchString) & "')) = '" & SecureSQL(strSearchString) & "',1, 0) DESC, nvcName;"
                strFocusTableHtml = ""
                strFocusTableHtml &= "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""3"" Class=""btnButtonTable_dormant"">"
                Dim objDataReaderDirectors As OleDb.OleDbDataReader
                objDataReaderDirectors = objCommand.ExecuteReader()
                For intListIndex = 1 To intResults
                    objDataReaderDirectors.Read()
                    ' Get the neighbours
                    intListIndexPrevious = 0
                    intListIndexNext = 0
                    intListIndexPageUp = 0
                    intListIndexPageDown = 0
                    If intListIndex = 1 Then
                        intListIndexPrevious = -1
                    Else
                        intListIndexPrevious = intListIndex + intOrdinaryItems - 1
                    End If
                    If intListIndex = intResults Then
                        intListIndexNext = -1
                    Else
                        intListIndexNext = intListIndex + intOrdinaryItems + 1
                    End If
                    intListIndexPageUp = 1
                    intListIndexPageDown = -1
                    ' Add rows
                    intId = objDataReaderDirectors.GetValue(0)
                    If Not objDataReaderDirectors.IsDBNull(1) Then
                        strDirector = objDataReaderDirectors.GetValue(1)
                    Else
                        strDirector = ""
                    End If
                    strRow = "new Array(" & intListIndexPrevious & "," & intListIndexNext & "," & intListIndexPageUp & "," & intListIndexPageDown & ",'listButton_focus','listButton_nofocus','listButton_dormant','btnButtonTable_dormant','btnButtonTable_nofocus','','openElement(" & intId & ")','" & EscapeJavaScript(strDirector) & "','',0,0,'')"
                    strRows &= strRow & "|"

                    Me.strFocusTableHtml &= "<tr><td onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'listButton_pressed')"" onmouseup=""btnHiLite(this.children(0),'listButton_focus')"" onclick=""DoNavigation(" & intListIndex + intOrdinaryItems & ")""><span class=""listButton_dormant"" id=""item" & intListIndex + intOrdinaryItems & """></span><span class=""listButtonText"">" & Replace(Replace(HtmlText(strDirector), " ", "&nbsp;"), "-", "&#8209;") & "</span></td></tr>"
                Next
                objDataReaderDirectors.Close()
                strFocusTableHtml &= "</table>"
            ' Lists stream entries from xmlStreams, and selecting one calls playTrailerStream
            ' rather than openElement.
            Case "TrailerStreams"
                ' Any exception in this mode is logged and swallowed. The method then returns the
                ' rows added before the failure.
                Try
                    Dim xnlStreams As XmlNodeList
                    Dim objNodeStream As XmlNode
                    Dim intNodePosition As Integer
                    Dim intListIndexPrevious As Integer
                    Dim intListIndexNext As Integer
                    Dim intListIndexPageUp As Integer
                    Dim intListIndexPageDown As Integer

                    Dim strStreamName As String
                    Dim strStreamUrl As String
                    Dim strRow As String
                    Dim strWebService As String = GetMachineConfiguration("WebService", "", Nothing)
                    strFocusTableHtml = ""
                    strFocusTableHtml &= "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""3"" Class=""btnButtonTable_dormant"">"
                    ' With no stream document loaded, the result is an empty table and no rows.
                    If xmlStreams IsNot Nothing Then
                        ' Only stream elements directly under a root streams element are listed.
                        xnlStreams = xmlStreams.SelectNodes("streams/stream")
                        intNodePosition = 0
                        For Each objNodeStream In xnlStreams
                            intNodePosition = intNodePosition + 1
                            ' Get the neighbours
                            intListIndexPrevious = 0
                            intListIndexNext = 0
                            intListIndexPageUp = 0
                            intListIndexPageDown = 0
                            If intNodePosition = 1 Then
                                intListIndexPrevious = -1
                            Else
                                intListIndexPrevious = intNodePosition + intOrdinaryItems - 1
                            End If
                            ' The next link becomes -1 only when the node position equals the
                            ' count from GetSearchCollectionItems, so that count is expected to
                            ' match the number of stream nodes.
                            If intNodePosition = intResults Then
                                intListIndexNext = -1
                            Else
                                intListIndexNext = intNodePosition + intOrdinaryItems + 1
                            End If
                            intListIndexPageUp = 1
                            intListIndexPageDown = -1


                            ' Add rows
                            strStreamName = objNodeStream.SelectSingleNode("Name").InnerText
                            Dim strDataProvider As String = GetNodeAttribute(objNodeStream.SelectSingleNode("DataProvider"), "Name", "")
                            Dim strDataProviderLogo As String = GetNodeAttribute(objNodeStream.SelectSingleNode("DataProvider"), "Logo", "")
                            ' If a stream has no Name or StreamUrl child, SelectSingleNode returns
                            ' Nothing and reading InnerText throws. The Catch below then logs it
                            ' and the list ends at that stream.
                            strStreamUrl = objNodeStream.SelectSingleNode("StreamUrl").InnerText
                            ' Both flags are fixed at True and written into the call as lowercase
                            ' JavaScript literals.
                            Dim bolIsMovie As Boolean = True
                            Dim bolPlayWithVideoLAN As Boolean = True
                            strRow = "new Array(" & intListIndexPrevious & "," & intListIndexNext & "," & intListIndexPageUp & "," & intListIndexPageDown & ",'listButton_focus','listButton_nofocus','listButton_dormant','btnButtonTable_dormant','btnButtonTable_nofocus','','playTrailerStream(\'" & JavaScriptText(JavaScriptText(strStreamUrl)) & "\'," & bolIsMovie.ToString.ToLower & "," & bolPlayWithVideoLAN.ToString.ToLower & ")','" & EscapeJavaScript(strStreamName) & "','',0,0,'')"
                            strRows &= strRow & "|"

                            Me.strFocusTableHtml &= "<tr><td onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'listButton_pressed')"" onmouseup=""btnHiLite(this.children(0),'listButton_focus')"" onclick=""DoNavigation(" & intNodePosition + intOrdinaryItems & ")""><span class=""listButton_dormant"" id=""item" & intNodePosition + intOrdinaryItems & """></span><span class=""listButtonText"">" & Replace(Replace(HtmlText(strStreamName), " ", "&nbsp;"), "-", "&#8209;") & "</span></td></tr>"

                        Next
                    End If
                    strFocusTableHtml &= "</table>"
                    ' Clearing the field means a later call lists no streams unless the document
                    ' is loaded again.
                    xmlStreams = Nothing
                Catch ex As Exception
                    WriteLog("Load trailer list exception: " & ex.Message)
                End Try
            ' The three trailer modes share one renderer, and differ only in what was loaded into
            ' xmlTrailers.
            Case "Trailers", "RecentTrailers", "PopularTrailers"
                ' Trailer query
                Dim xnlTrailers As XmlNodeList
                Dim objNodeTrailer As XmlNode
                Dim intNodePosition As Integer
                Dim intListIndexPrevious As Integer
                Dim intListIndexNext As Integer
                Dim intListIndexPageUp As Integer
                Dim intListIndexPageDown As Integer

                Dim strId As String
                Dim strName As String
                Dim strDetails As String = ""
                Dim strDirector As String
                Dim strReleaseDate As String
                Dim strMPAARating As String
                Dim strCover As String
                Dim strProviderName As String
                Dim intCoverWidth As Integer
                Dim intCoverHeight As Integer
                Dim strRow As String
                Dim strWebService As String = GetMachineConfiguration("WebService", "", Nothing)
                Dim strThumbnailWidth As Integer = 1
                Dim strThumbnailHeight As Integer = 1
                strFocusTableHtml = ""
                strFocusTableHtml &= "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""3"" Class=""btnButtonTable_dormant"">"
                ' A document with no root element is treated like a missing one and gives an empty
                ' table.
                If xmlTrailers IsNot Nothing AndAlso xmlTrailers.DocumentElement IsNot Nothing Then
                    xnlTrailers = xmlTrailers.SelectNodes("trailers/trailer")
                    intNodePosition = 0
                    For Each objNodeTrailer In xnlTrailers
                        intNodePosition = intNodePosition + 1
                        ' Get the neighbours
                        intListIndexPrevious = 0
                        intListIndexNext = 0

                        intListIndexPageUp = 0
                        intListIndexPageDown = 0
                        If intNodePosition = 1 Then
                            intListIndexPrevious = -1
                        Else
                            intListIndexPrevious = intNodePosition + intOrdinaryItems - 1
                        End If
                        If intNodePosition = intResults Then
                            intListIndexNext = -1
                        Else
                            intListIndexNext = intNodePosition + intOrdinaryItems + 1
                        End If
                        intListIndexPageUp = 1
                        intListIndexPageDown = -1

                        ' Add rows
                        strId = GetNodeAttribute(objNodeTrailer, "guid", "")
                        strName = GetNodeAttribute(objNodeTrailer, "name", "")
                        strDetails = ""
                        strDirector = GetNodeAttribute(objNodeTrailer, "director", "")
                        strReleaseDate = GetNodeAttribute(objNodeTrailer, "releasedate", "")
                        strMPAARating = GetNodeAttribute(objNodeTrailer, "mpaarating", "")
                        strCover = GetNodeAttribute(objNodeTrailer, "cover", "")
                        strProviderName = GetNodeAttribute(objNodeTrailer, "dataprovider", "")
                        ' An empty or non-numeric size attribute makes CInt throw. This branch has
                        ' no Catch, so the error leaves the method after Finally closes the
                        ' connection.
                        intCoverWidth = CInt(GetNodeAttribute(objNodeTrailer, "coverwidth", ""))
                        intCoverHeight = CInt(GetNodeAttribute(objNodeTrailer, "coverheight", ""))
                        strThumbnailWidth = 1
                        strThumbnailHeight = 1
                        ' The cover is fitted inside a 100 by 140 box keeping its aspect ratio. A
                        ' 400x300 cover gives 4 > 2.14, so 100x75. A 200x300 cover gives 2 < 2.14,
                        ' so CInt(93.33) = 93 wide by 140 high. Covers are fetched relative to the
                        ' WebService setting.
                        If Not strCover = "" Then
                            strCover = strWebService & strCover
                            If intCoverWidth / 100 > intCoverHeight / 140 Then
                                strThumbnailWidth = 100
                                strThumbnailHeight = CInt(intCoverHeight * (100 / intCoverWidth))
                            Else
                                strThumbnailWidth = CInt(intCoverWidth * (140 / intCoverHeight))
                                strThumbnailHeight = 140
                            End If
                        Else
                            ' Trailers without a cover use the local default icon at the full box
                            ' size.
                            strCover = "Images/Movie.Icon.Default.Online.png"
                            strThumbnailWidth = 100
                            strThumbnailHeight = 140
                        End If
                        ' Empty dates and the "01-01-1900" value are left out of the details.
                        If (Not strReleaseDate = "") And (Not strReleaseDate = "01-01-1900") Then
                            Try
                                Dim objProviderCulture As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
                                ' The attribute is read with US date rules and shown in the
                                ' current culture's short date pattern. A parse failure is
                                ' ignored, leaving the date out.
                                Dim dtmDate As Date = DateTime.Parse(strReleaseDate, objProviderCulture.DateTimeFormat)
                                strReleaseDate = dtmDate.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)

                                ' This assignment replaces any earlier details, which is correct
                                ' only because strDetails was just reset to an empty string.
                                strDetails = ", " & strReleaseDate
                            Catch ex As Exception

                            End Try
                        End If
                        If Not strDirector = "" Then
                            strDetails = strDetails & ", " & LocalizationString(10415, "", False) & ": " & strDirector
                        End If
                        If Not strMPAARating = "" Then
                            ' "Unrated" is shown alone, while other ratings get the localized
                            ' label first.
                            If strMPAARating = "Unrated" Then
                                strDetails = strDetails & ", " & "Unrated"
                            Else
                                strDetails = strDetails & ", " & LocalizationString(10235, "", False) & ": " & strMPAARating
                            End If
                        End If
                        ' Every detail part starts with ", ", and Mid from position 2 drops only
                        ' the first comma. ", X, Y" becomes " X, Y", so a leading space remains.
                        If Not strDetails = "" Then strDetails = Mid(strDetails, 2, Len(strDetails) - 1)

                        ' Trailer rows use the cast button classes, and the guid is encoded twice
                        ' for the same two-level quoting as stream URLs.
                        strRow = "new Array(" & intListIndexPrevious & "," & intListIndexNext & "," & intListIndexPageUp & "," & intListIndexPageDown & ",'castButton_focus','castButton_nofocus','castButton_dormant','btnButtonTable_dormant','btnButtonTable_nofocus','','openElement(\'" & JavaScriptText(JavaScriptText(strId)) & "\')','" & EscapeJavaScript(strName) & "','',0,0,'')"
                        strRows &= strRow & "|"

                        ' The thumbnail id uses the unshifted node position, while the item id and
                        ' DoNavigation use the shifted number. The image renders at half its width
                        ' and height attributes through the zoom style.
                        Me.strFocusTableHtml &= "<tr><td width=""627"" height=""85"" onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'castButton_pressed')"" onmouseup=""btnHiLite(this.children(0),'castButton_focus')"" onclick=""DoNavigation(" & intNodePosition + intOrdinaryItems & ")"" valign=""top""><span id=""item" & intNodePosition + intOrdinaryItems & """ class=""castButton_dormant""><table width=""627"" height=""85"" border=""0"" cellspacing=""0"" cellpadding=""0""><tr><td width=""55"" rowspan=""2"" valign=""top""><img id=""thumbImage" & intNodePosition & """ src=""" & HtmlText(strCover) & """ hiddenSrc=""" & HtmlText(strCover) & """ width=""" & strThumbnailWidth & """ height=""" & strThumbnailHeight & """ style=""zoom: 0.50;"" border=""1"" style=""border: 1px #000000 solid;""></td><td width=""5"" rowspan=""2""></td><td width=""567"" height=""41"" class=""castButtonTextName""><span style=""width: 537px; overflow: hidden; text-overflow: ellipsis;""><nobr>" & HtmlText(strName) & ", " & HtmlText(strProviderName) & "</nobr></span></td></tr><tr><td class=""castButtonTextRole""><span style=""width: 537px; overflow: hidden; text-overflow: ellipsis;""><nobr>" & HtmlText(strDetails) & "</nobr></span></td></tr></table></span></td></tr>"


                    Next
                End If
                strFocusTableHtml &= "</table>"
                ' As with streams, the trailer document is consumed by rendering it once.
                xmlTrailers = Nothing
        End Select

        Finally
            ' Close the db connection
            objConnection.Close()
        End Try

        ' Removes the trailing "|". With no rows, an empty string is returned.
        If Not strRows = "" Then Return Mid(strRows, 1, Len(strRows) - 1)
        Return ""
    End Function

    ''' <summary>
    ''' Copies every remaining row of an open reader into a single new DataTable inside a new
    ''' DataSet. It does not close the reader, and a reader with no rows yields a table with columns
    ''' only.
    ''' </summary>
    Function ConvertDataReaderToDataSet(ByVal reader As OleDb.OleDbDataReader) As DataSet

        Dim dataSet As DataSet = New DataSet()
        Dim schemaTable As DataTable = reader.GetSchemaTable()

        ' For Each field in the SchemaTable we need to create a column in
        ' our DataTable.
        Dim table As DataTable = New DataTable()
        Dim n As Integer
        ' Columns are created in schema order with each column's reported name and .NET type, so
        ' column ordinals line up with the reader's field ordinals used below.
        For n = 0 To schemaTable.Rows.Count - 1
            Dim row As DataRow = schemaTable.Rows(n)
            Dim columnName As String = row("ColumnName")
            Dim column As DataColumn = New DataColumn(columnName, row("DataType"))
            table.Columns.Add(column)
        Next

        dataSet.Tables.Add(table)

        ' Now we need to get the actual data from the DBMS.
        Dim columnIndex As Integer
        ' Values are copied by ordinal. DBNull values are stored as they are, which DataRow
        ' accepts for any column.
        While reader.Read()
            Dim dataRow As DataRow = table.NewRow
            For columnIndex = 0 To reader.FieldCount - 1
                dataRow(columnIndex) = reader.GetValue(columnIndex)
            Next
            table.Rows.Add(dataRow)
        End While

        Return dataSet
    End Function

    ''' <summary>
    ''' Nothing gives an empty string. Escaping both kinds of quote lets the result sit inside
    ''' single- or double-quoted attributes.
    ''' </summary>
    Private Function HtmlText(ByVal strText As String) As String
        If strText Is Nothing Then Return ""
        ' "&" must be replaced first, or the entities added by the later replacements would be
        ' escaped again. "R&B <x>" becomes "R&amp;B &lt;x&gt;".
        Return strText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
    End Function

    ''' <summary>
    ''' Makes text usable inside any JavaScript string literal by keeping only ASCII letters and
    ''' digits as they are. Nothing gives an empty string.
    ''' </summary>
    Private Function JavaScriptText(ByVal strText As String) As String
        If strText Is Nothing Then Return ""
        Dim objBuilder As New System.Text.StringBuilder()
        Dim chrText As Char
        For Each chrText In strText
            ' The ranges are ASCII only, so accented letters are escaped too. Characters outside
            ' the basic plane arrive as two UTF-16 units and become two escapes.
            If (chrText >= "a"c AndAlso chrText <= "z"c) OrElse (chrText >= "A"c AndAlso chrText <= "Z"c) OrElse (chrText >= "0"c AndAlso chrText <= "9"c) Then
                objBuilder.Append(chrText)
            Else
                objBuilder.Append("\u" & Convert.ToInt32(chrText).ToString("X4"))
            End If
        Next
        Return objBuilder.ToString()
    End Function


#End Region

End Class
