Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Public Class Collection

    ''' <summary>
    ''' Renders any control to a string by writing its markup into an HtmlTextWriter that wraps a
    ''' StringWriter, then reading the inner writer's text. GetListArray uses it to turn both the
    ''' data list and the repeater into HTML.
    ''' </summary>
    Public Function GetHtmlForControl(ByVal Control As Control) As String
        Dim objHtmlTextWriter As New HtmlTextWriter(New StringWriter())
        Control.RenderControl(objHtmlTextWriter)
        Return objHtmlTextWriter.InnerWriter.ToString()
    End Function

    ''' <summary>
    ''' Generates the SQL used to render lists
    ''' </summary>
    ''' <param name="intDisplayLimit">total items you want to be returned. Leave blank to return all records.</param>
    ''' <param name="intPage">the page you want returned if this is a multinavigator view</param>
    ''' <param name="intColumns">the amount of columns</param>
    ''' <param name="strType">titles/crew/actors etc.</param>
    ''' <param name="strFilterType">set if you want to return titles from a specific actor/director etc.</param>
    ''' <param name="strFilterValue">id to filter list on</param>
    ''' <param name="strOrderBy">order by column</param>
    ''' <param name="strOrderDirection">asc or desc</param>
    ''' <param name="intMaxRestriction">highest certification sort order allowed</param>
    Public Function GetListSql(Optional ByVal strDatabaseType As String = "SQLServer",
                                Optional ByVal intDisplayLimit As Integer = 0,
                                Optional ByVal intPage As Integer = 1,
                                Optional ByVal intColumns As Integer = 4,
                                Optional ByVal intReturnPages As Integer = 1,
                                Optional ByVal strType As String = "Titles",
                                Optional ByVal strFilterType As String = "",
                                Optional ByVal strFilterValue As String = "",
                                Optional ByVal strOrderBy As String = "Name",
                                Optional ByVal strOrderDirection As String = "ASC",
                                Optional ByVal intMaxRestriction As Integer = 10) As String

        Dim intReturnRows, intTotalRows As Integer
        Dim strTempOrderDirection, strFilter, strCriteria As String

        ' The order column goes straight into the ORDER BY clauses, so only a bare identifier with
        ' at most one dotted qualifier is accepted. Nothing or anything else falls back to Name:
        ' "tblTitles.intRating" passes unchanged, while "Name; x" becomes "Name".
        If strOrderBy Is Nothing OrElse Not Regex.IsMatch(strOrderBy, "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$") Then
            strOrderBy = "Name"
        End If

        ' The direction is normalised to exactly ASC or DESC. Any case of "desc" becomes DESC, and
        ' any other text, including Nothing, becomes ASC.
        If String.Equals(strOrderDirection, "DESC", StringComparison.OrdinalIgnoreCase) Then
            strOrderDirection = "DESC"
        Else
            strOrderDirection = "ASC"
        End If

        ' strLocalOrder starts as the validated column name and is replaced only in the Access
        ' branches, where output alias names are mapped to real columns.
        Dim strLocalOrder As String = strOrderBy

        ' Paging arithmetic: intReturnRows is the number of rows on the requested pages, and
        ' intTotalRows is the row count up to the end of the last requested page. With intPage 3,
        ' intColumns 4 and intReturnPages 2, intReturnRows is 8 and intTotalRows is 12 + 4 = 16,
        ' which selects rows 9 to 16.
        intReturnRows = intReturnPages * intColumns
        intTotalRows = (intPage * intColumns) + (intReturnRows - intColumns)

        ' The reversed direction drives the paging wrapper at the end. The inner query keeps the
        ' first intTotalRows in the requested order, the middle query flips the order to keep the
        ' last intReturnRows, and the outer query restores the requested order.
        If strOrderDirection = "ASC" Then
            strTempOrderDirection = "DESC"
        Else
            strTempOrderDirection = "ASC"
        End If

        strFilter = ""
        strCriteria = ""

        ' For titles, strCriteria collects one extra AND clause that is appended after the base
        ' WHERE conditions. strFilter is then built below as the column list, FROM, WHERE and
        ' ORDER BY.
        If strType = "Titles" Then

            ' Filter ids pass through ToSqlIdValue, so only integer text reaches the SQL and a
            ' non-numeric value filters on 0.
            If strFilterType = "Actor" Then
                strCriteria = " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleActor WHERE intActor = " & ToSqlIdValue(strFilterValue) & ")"
            ElseIf strFilterType = "Director" Then
                strCriteria = " AND tblTitles.intDirector = " & ToSqlIdValue(strFilterValue)
            ElseIf strFilterType = "Category" Then
                strCriteria = " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & ToSqlIdValue(strFilterValue) & ")"
            ElseIf strFilterType = "Genre" Then
                strCriteria = " AND tblTitles.intId IN (SELECT intTitle FROM tblTitleGenre WHERE intGenre = " & ToSqlIdValue(strFilterValue) & ")"
            ElseIf strFilterType = "Similarity" Then
                strFilter = ""
            ElseIf strFilterType = "Serie" Then
                ' The Serie filter keeps the titles stored as intTitleSerie under the given parent
                ' intTitle. It works together with the "1 = 0" switch in the base query, which
                ' stops those child titles from being excluded.
                strCriteria = " AND tblTitles.intId IN (SELECT intTitleSerie FROM tblTitleSeries WHERE intTitle = " & ToSqlIdValue(strFilterValue) & ")"
            ElseIf strFilterType = "NotWatched" Then
                strCriteria = " AND tblTitles.bitWatched = 0"
            ElseIf strFilterType = "OnlineTitles" Then
                ' OnlineTitles keeps titles with at least one disc whose intLocation is 1 or 2.
                ' The Online column below uses the same location test.
                strCriteria = " AND (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0"
            ElseIf strFilterType = "Filter" Then
                strFilter = ""
            End If

            ' strFilter holds everything that follows the Type column in the final SELECT, so the
            ' paging wrapper can prefix it with TOP and nest it.
            If strFilter = "" Then
                If strDatabaseType = "SQLServer" Then
                    ' SQL Server form. Online is 2 when every disc of the title has location 1 or
                    ' 2, 1 when only some do, and 0 otherwise; a title with no discs compares 0 =
                    ' 0 and gets 2. Serie is 1 when the title is a parent in tblTitleSeries.
                    ' Certifications must sort at or below intMaxRestriction, and Str(10) yields "
                    ' 10". Child titles are excluded unless the filter is Serie, where WHERE 1 = 0
                    ' empties the NOT IN list.
                    strFilter = "tblTitles.intId As ID, tblTitles.intCollectionNumber As CollectionNumber, tblTitles.nvcLocalTitle As Name, tblTitles.nvcCover As Cover, tblTitles.intCoverWidth As CoverWidth, tblTitles.intCoverHeight As CoverHeight, Online = CASE WHEN ((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))) THEN 2 WHEN ((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0) THEN 1 ELSE 0 END, tblTitles.intRating As Rating, tblTitles.nvcTagLine As TagLine, tblTitles.intProductionYear As ProductionYear, tblCertifications.nvcName As CertificationName, Serie = CASE WHEN tblTitles.intId IN (SELECT DISTINCT tblTitleSeries.intTitle FROM tblTitleSeries) THEN 1 ELSE 0 END FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification  AND tblCertifications.intSort <= " & Str(intMaxRestriction) & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries WHERE " & IIf(strFilterType = "Serie", "1 = 0", "1 = 1") & ")" & strCriteria & " ORDER BY " & strOrderBy & " " & strOrderDirection
                ElseIf strDatabaseType = "Access" Then

                    ' Inside strFilter, the Access ORDER BY uses the underlying column instead of
                    ' the output alias. Names not listed here pass through unchanged.
                    Select Case strOrderBy
                        Case "ID" : strLocalOrder = "tblTitles.intId"
                        Case "CollectionNumber" : strLocalOrder = "tblTitles.intCollectionNumber"
                        Case "Name" : strLocalOrder = "tblTitles.nvcLocalTitle"
                        Case "Rating" : strLocalOrder = "tblTitles.intRating"
                        Case "ProductionYear" : strLocalOrder = "tblTitles.intProductionYear"
                    End Select

                    ' Same columns and conditions as the SQL Server form, with Jet IIF expressions
                    ' in place of CASE, so Online and Serie are computed the same way.
                    strFilter = "tblTitles.intId As ID, tblTitles.intCollectionNumber As CollectionNumber, tblTitles.nvcLocalTitle As Name, tblTitles.nvcCover As Cover, tblTitles.intCoverWidth As CoverWidth, tblTitles.intCoverHeight As CoverHeight, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId) = (SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2))), 2, IIF(((SELECT COUNT(tblDiscs.intId) FROM tblDiscs WHERE tblDiscs.intTitle = tblTitles.intId AND (tblDiscs.intLocation = 1 OR tblDiscs.intLocation = 2)) > 0),1,0)) As Online, tblTitles.intRating As Rating, tblTitles.nvcTagLine As TagLine, tblTitles.intProductionYear As ProductionYear, tblCertifications.nvcName As CertificationName, IIF(tblTitles.intId IN (SELECT DISTINCT tblTitleSeries.intTitle FROM tblTitleSeries), 1, 0) As Serie FROM tblTitles, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification  AND tblCertifications.intSort <= " & Str(intMaxRestriction) & " AND tblTitles.intId NOT IN (SELECT DISTINCT tblTitleSeries.intTitleSerie FROM tblTitleSeries WHERE " & IIf(strFilterType = "Serie", "1 = 0", "1 = 1") & ")" & strCriteria & " ORDER BY " & strLocalOrder & " " & strOrderDirection
                End If
            End If

        ElseIf strType = "Crew" Then

            If strFilterType = "Title" Then
                strFilter = ""
            End If

        ElseIf strType = "Actors" Then

            strFilter = ""

        ElseIf strType = "Directors" Then

            strFilter = ""

        ElseIf strType = "Genres" Then

            ' Genres return only ID and Name from tblGenres, with no certification restriction or
            ' filter applied.
            If strDatabaseType = "SQLServer" Then
                strFilter = "intId As ID, nvcName As Name FROM tblGenres ORDER BY " & strOrderBy & " " & strOrderDirection
            ElseIf strDatabaseType = "Access" Then
                ' Maps the aliases back to the tblGenres columns for the Access ORDER BY; other
                ' names are left as they are.
                Select Case strOrderBy
                    Case "ID" : strLocalOrder = "intId"
                    Case "Name" : strLocalOrder = "nvcName"
                End Select

                strFilter = "intId As ID, nvcName As Name FROM tblGenres ORDER BY " & strLocalOrder & " " & strOrderDirection
            End If

        ElseIf strType = "Categories" Then

            strFilter = ""

        ElseIf strType = "Series" Then

            strFilter = ""

        ElseIf strType = "Filters" Then

            strFilter = ""

        ElseIf strType = "Trailers" Then

            If strFilterType = "Title" Then
                strFilter = ""
            End If

        ElseIf strType = "Options" Then
            strFilter = ""
        End If

        'limit
        If intPage > 0 Then
            ' When intPage is above zero the nested TOP query is returned. With the numbers above,
            ' V1 takes the first 16 rows by strFilter's own ORDER BY, V2 reverses them and keeps
            ' 8, and the outer query returns rows 9 to 16 in the requested order. The outer levels
            ' sort by strOrderBy because V1 and V2 expose the aliased column names. The list type
            ' is added as a literal Type column.
            Return "SELECT * FROM (SELECT TOP " & intReturnRows & " * FROM (SELECT TOP " & intTotalRows & " """ & strType & """ As Type, " & strFilter & ") V1 ORDER BY " & strOrderBy & " " & strTempOrderDirection & ") V2 ORDER BY " & strOrderBy & " " & strOrderDirection
        Else
            ' With intPage zero or less, paging is off: a positive intDisplayLimit caps the rows
            ' with TOP, otherwise every matching row is returned.
            If intDisplayLimit > 0 Then
                Return "SELECT TOP " & intDisplayLimit & " """ & strType & """ As Type, " & strFilter
            Else
                Return "SELECT """ & strType & """ As Type, " & strFilter
            End If
        End If

    End Function

    ''' <summary>
    ''' Converts a filter value to the integer text placed in SQL. TryParse leaves intValue at 0 on
    ''' failure, so empty, Nothing, non-numeric or overflowing input all become "0".
    ''' </summary>
    Private Function ToSqlIdValue(ByVal strValue As String) As String
        Dim intValue As Integer
        Integer.TryParse(strValue, intValue)
        Return intValue.ToString()
    End Function

    ''' <summary>
    ''' Gets the html for a given list type
    ''' </summary>
    ''' <param name="strListType">condensed/detailed</param>
    ''' <param name="strViewMode">Actors/Crew/Titles etc</param>
    ''' <param name="strOrderBy">Name/Id</param>
    ''' <param name="strOrderDirection">Ascending/Descending</param>
    ''' <param name="strFilterType">Actor/Director/Category etc.</param>
    ''' <param name="strFilterValue">id to filter list on</param>
    ''' <param name="intDisplayLimit">total items you want to be returned. Leave blank to return all records.</param>
    ''' <param name="intPage">the page you want returned if this is a multinavigator view</param>
    ''' <param name="intColumns">the amount of columns</param>
    Public Function GetListArray(ByVal strViewMode As String,
                                ByVal strListType As String,
                                ByVal strOrderBy As String,
                                ByVal strOrderDirection As String,
                                ByVal strFilterType As String,
                                ByVal strFilterValue As String,
                                ByVal intDisplayLimit As Integer,
                                Optional ByVal intPage As Integer = 1,
                                Optional ByVal intColumns As Integer = 4,
                                Optional ByVal intReturnPages As Integer = 1,
                                Optional ByVal intFirstItemNumber As Integer = 1,
                                Optional ByVal bolRestriction As Boolean = True,
                                Optional ByVal intDefaultButtonUp As Integer = -1,
                                Optional ByVal intDefaultButtonDown As Integer = -1,
                                Optional ByVal intDefaultButtonLeft As Integer = 1,
                                Optional ByVal intDefaultButtonRight As Integer = -1) As String

        ' Any exception ends in the Catch at the bottom, which returns the message and stack trace
        ' in place of markup, so callers always receive a string.
        Try

            Dim xmlConfig As New XmlDocument
            ' The list type names the layout file under ListViews in the install path. Its root
            ' "view" element supplies table attributes, an ItemTemplate and the focus class names
            ' read below.
            xmlConfig.Load(Common.GetInstallPath() & "ListViews\" & strListType & ".xml")
            Dim nodView As XmlNode = xmlConfig.SelectSingleNode("view")
            Dim nodListItemTemplate As XmlNode = nodView.SelectSingleNode("ItemTemplate")

            Dim objDataList As New DataList

            objDataList.RepeatColumns = intColumns
            objDataList.RepeatDirection = RepeatDirection.Horizontal
            objDataList.ID = "listTable"

            Dim xmlAtt As XmlAttribute


            ' Each attribute on "view" is copied onto the data list. Cellspacing is parsed into
            ' CellSpacing and every other attribute becomes a plain HTML attribute; a non-numeric
            ' Cellspacing throws and ends in the Catch.
            For Each xmlAtt In nodView.Attributes


                If xmlAtt.Name = "Cellspacing" Then
                    objDataList.CellSpacing = CInt(xmlAtt.Value)
                Else
                    CType(objDataList, WebControl).Attributes(xmlAtt.Name) = xmlAtt.Value
                End If

            Next

            ' Stores the template node in the class-level field of the same name. The local
            ' variable shadows that field, so Me is required here.
            Me.nodListItemTemplate = nodListItemTemplate

            ' Width, Height and CssClass are applied to ItemStyle only when present. Unit.Parse
            ' accepts values such as "120px" or "25%" and throws on other text.
            If GetNodeAttribute(nodListItemTemplate, "Width", "") <> "" Then
                objDataList.ItemStyle.Width = Unit.Parse(GetNodeAttribute(nodListItemTemplate, "Width", ""))
            End If

            If GetNodeAttribute(nodListItemTemplate, "Height", "") <> "" Then
                objDataList.ItemStyle.Height = Unit.Parse(GetNodeAttribute(nodListItemTemplate, "Height", ""))
            End If

            If GetNodeAttribute(nodListItemTemplate, "CssClass", "") <> "" Then
                objDataList.ItemStyle.CssClass = GetNodeAttribute(nodListItemTemplate, "CssClass", "")
            End If

            'load data
            Dim olcConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Common.GetDatabasePath() & "belnebex.mdb;")
            ' The list query is always built in its Access form with a maximum restriction of 10,
            ' matching the Jet connection opened here.
            olcConnection.Open()
            Dim strSQL As String = GetListSql("Access", intDisplayLimit, intPage, intColumns, intReturnPages, strViewMode, strFilterType, strFilterValue, strOrderBy, strOrderDirection, 10)
            Dim olcCommand As OleDbCommand = olcConnection.CreateCommand
            olcCommand.CommandText = strSQL


            Dim daaAdapter As New OleDbDataAdapter(olcCommand)
            Dim dstDataSet As New DataSet
            ' Fill returns the number of rows loaded, and that count is passed into both
            ' ListTemplate instances.
            Dim intReturnCount As Integer = daaAdapter.Fill(dstDataSet, "MyTable")
            Dim strFocusTemplate As String = ""

            ' The focus template is a JavaScript array literal per item with #{...} placeholders
            ' named after the query's columns, followed by "|" as a separator. Class names come
            ' from the text of the view's child nodes, and each is wrapped in single quotes.
            If strViewMode = "Titles" Then

                'get javascript templates
                strFocusTemplate = "new Array(#{ButtonUp},#{ButtonDown},#{ButtonLeft},#{ButtonRight}," & _
                                    "'" & nodView.SelectSingleNode("itemFocusClass").InnerText & "'," & _
                                    "'" & nodView.SelectSingleNode("itemNoFocusClass").InnerText & "'," & _
                                    "'" & nodView.SelectSingleNode("itemDormantClass").InnerText & "'," & _
                                    "'" & nodView.SelectSingleNode("tableDormantClass").InnerText & "'," & _
                                    "'" & nodView.SelectSingleNode("tableNoFocusClass").InnerText & "'," & _
                                    "'','link','#{NameJSEscaped}','#{TagLineJSEscaped}',#{Rating},#{ProductionYear},'#{CertificationName}','tester',#{Online},'#{ID}',#{CollectionNumber},#{Serie})|"

            Else

                ' Non-title lists take only NameJSEscaped and ID from the row, and the remaining
                ' positions get fixed values such as rating 0, year 1990 and online 0.
                strFocusTemplate = "new Array(#{ButtonUp},#{ButtonDown},#{ButtonLeft},#{ButtonRight}," & _
                    "'" & nodView.SelectSingleNode("itemFocusClass").InnerText & "'," & _
                    "'" & nodView.SelectSingleNode("itemNoFocusClass").InnerText & "'," & _
                    "'" & nodView.SelectSingleNode("itemDormantClass").InnerText & "'," & _
                    "'" & nodView.SelectSingleNode("tableDormantClass").InnerText & "'," & _
                    "'" & nodView.SelectSingleNode("tableNoFocusClass").InnerText & "'," & _
                    "'','link','#{NameJSEscaped}','',0,1990,'','tester',0,'#{ID}',0,0)|"

            End If

            ' The repeater and the data list bind the same DataSet. The repeater uses the focus
            ' template text, while the data list uses the ItemTemplate text from the XML file.
            Dim objRepeater As New Repeater
            objRepeater.ItemTemplate = New ListTemplate("Repeater", ListItemType.Item, strFocusTemplate, intReturnCount, intColumns, intFirstItemNumber, intDefaultButtonUp, intDefaultButtonDown, intDefaultButtonLeft, intDefaultButtonRight)
            objRepeater.DataSource = dstDataSet
            objRepeater.DataBind()

            objDataList.ItemTemplate = New ListTemplate("DataList", ListItemType.Item, nodListItemTemplate.InnerText, intReturnCount, intColumns, intFirstItemNumber, intDefaultButtonUp, intDefaultButtonDown, intDefaultButtonLeft, intDefaultButtonRight)
            objDataList.DataSource = dstDataSet
            objDataList.DataBind()
            olcConnection.Close()

            'use the data table to get the html the first item at the moment is always focused
            strFocusTableHtml = GetHtmlForControl(objDataList)

            'get the empty data table
            Dim strReturn As String = GetHtmlForControl(objRepeater)

            ' Every focus entry ends with "|", so the final character is dropped to leave
            ' separators only between entries. An empty render is returned unchanged.
            If strReturn <> "" Then
                strReturn = Mid(strReturn, 1, Len(strReturn) - 1)
            End If

            Return strReturn

        Catch ex As Exception
            ' The error text is returned in the same string slot as the list markup.
            Return ex.Message & vbNewLine & ex.StackTrace
        End Try

    End Function

    ''' <summary>
    ''' Looks up metadata for a disc and caches it as XML under the user's application data folder,
    ''' in MCE\BelneBex\DvdInfoCache. The cache file is named after the disc id with "|" replaced by
    ''' "-".
    ''' </summary>
    Private Sub LoadTitleXml(ByVal strDiscId As String, ByVal strDiscDrive As String)
        Try
            Dim objMediaPlayer As WMPLib.WindowsMediaPlayerClass

            'build dir
            Dim strDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MCE\BelneBex\DvdInfoCache"

            ' A failure to create the directory is ignored; the later Save then fails and is
            ' logged.
            If Not System.IO.Directory.Exists(strDirectory) Then

                Try
                    System.IO.Directory.CreateDirectory(strDirectory)
                Catch ex As Exception
                End Try

            End If

            Dim objXmlDoc As New XmlDocument
            ' With no resolver, external DTDs or entities referenced by the loaded XML are not
            ' resolved.
            objXmlDoc.XmlResolver = Nothing
            Dim strXmlFile As String = strDirectory & "\" & strDiscId.Replace("|", "-") & ".xml"

            'if xml file exists open it else load from web and save.
            If File.Exists(strXmlFile) = False Then

                ' Cache miss: the volume label, size, region code and provider id are gathered to
                ' describe the disc to the metadata services.
                Try
                    'get volume name

                    Dim dvdName As String = "", dvdLabel As String, dvdSize As String, dvdRegion As Integer, dvdProviderId As String
                    dvdLabel = GetVolumeName(strDiscDrive)
                    dvdSize = GetVolumeSize(strDiscDrive)
                    dvdRegion = DVD.RegionCode(strDiscDrive)
                    dvdProviderId = DVD.ProviderId(strDiscDrive)

                    'get drive dvd name
                    Try
                        Dim drive As WMPLib.IWMPCdrom
                        objMediaPlayer = New WMPLib.WindowsMediaPlayerClass
                        ' The drive is looked up in Media Player's CD-ROM collection without its
                        ' trailing backslash, so "D:\" becomes "D:". The first playlist item's
                        ' Name is taken as the disc name, and on any failure the exception message
                        ' is sent as the name instead.
                        drive = objMediaPlayer.cdromCollection.getByDriveSpecifier(strDiscDrive.TrimEnd("\"c))
                        Dim mediaList As WMPLib.IWMPPlaylist = drive.Playlist
                        dvdName = mediaList.Item(0).getItemInfo("Name")
                    Catch dvdNameEx As Exception
                        dvdName = dvdNameEx.Message
                    End Try

                    ' The configured web service base address is tried first. Each text value is
                    ' URL-encoded, the id uses "-" in place of "|", and the region is sent as
                    ' integer text.
                    Dim strWebService As String = Common.GetMachineConfiguration("WebService", "", Nothing)
                    Try
                        objXmlDoc.Load(strWebService & "movieInfo.aspx?discid=" & HttpUtility.UrlEncode(strDiscId.Replace("|", "-")) & "&discname=" & HttpUtility.UrlEncode(dvdName) & "&disclabel=" & HttpUtility.UrlEncode(dvdLabel) & "&size=" & HttpUtility.UrlEncode(dvdSize) & "&region=" & dvdRegion.ToString & "&providerid=" & HttpUtility.UrlEncode(dvdProviderId))
                    Catch ex2 As Exception
                        Common.WriteLog("Loading XML DVD Meta-Data XML from " & strWebService & " failed.")
                    End Try

                    ' Falls back to the public metadata service when the first load left no root
                    ' element or an empty one. That request passes strDiscId unchanged.
                    If objXmlDoc.DocumentElement Is Nothing OrElse Not objXmlDoc.DocumentElement.HasChildNodes Then
                        Try
                            objXmlDoc.Load("http://metaservices.windowsmedia.com/dvdinfopages/querycrcextendedMCE.aspx?locale=1033&geoId=XX&clientType=MCE&clientVersion=4.0&clientID=1234&DVDID=" & strDiscId)
                        Catch exMetaServices As Exception
                            Common.WriteLog("Loading XML DVD Meta-Data XML from http://metaservices.windowsmedia.com failed.")
                        End Try
                    End If

                    ' Only a document with a root element is saved. If both loads threw, nothing
                    ' is cached and the next call queries the services again.
                    If Not objXmlDoc.DocumentElement Is Nothing Then
                        Try
                            objXmlDoc.Save(strXmlFile)
                        Catch exSave As Exception
                            Common.WriteLog("Unable to DVD Meta-Data XML to cache folder.")
                        End Try
                    End If

                Catch ex As Exception
                    Common.WriteLog(ex.Message & ex.StackTrace)
                End Try

            Else
                ' Cache hit: the stored file is read instead of querying the services.
                objXmlDoc.Load(strXmlFile)
            End If

        Catch ex As Exception
            ' Errors are only logged and the method returns normally.
            Common.WriteLog("LoadTitleXML: " & ex.Message & ex.StackTrace)
        End Try
    End Sub

End Class
