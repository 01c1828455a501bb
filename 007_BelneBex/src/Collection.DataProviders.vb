Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports BelneBex.DataProviders.DataProviders
Imports BelneBex.ListViews.ListViews2
Imports BelneBex.Helpers
Imports BelneBex.Titles.Titles
Imports BelneBex.Sounds.AudioCodecs
Imports BelneBex.Sounds.AudioStandards
Imports BelneBex.ISO
Imports BelneBex.Sounds.AudioFormats
Imports BelneBex.Sounds.AudioSampleRates
Imports BelneBex.Sounds.AudioBitRates
Imports BelneBex.Sounds.AudioAcmods

Partial Public Class Collection

    ' Focus table

    ' Actor, Director details

    '******************************************************************************************************************************
    ' Name: GetDataProviderTitle
    ' Purpose: To get a full title node of XML from a particular Data Provider
    '******************************************************************************************************************************
    Public Function GetDataProviderTitle(ByVal strDataProviderName As String, ByVal strIdentifier As String) As String
        ' Load Data Providers if not loaded already
        If hshDataProviders.Count = 0 Then LoadDataProviders()

        ' Get the data provider object
        Dim objDataProvider As Object = hshDataProviders.Item(strDataProviderName)

        ' Hashtable returns Nothing for an unknown name. Under Option Strict Off the provider
        ' members are late-bound, so TemporaryStorage, RetrieveTitle and SearchTitle are resolved
        ' only at run time. Nothing comes back both for an unknown provider and for a title the
        ' provider cannot return.
        If Not objDataProvider Is Nothing Then
            ' Tell the Data Provider where the temporary storage folder is
            objDataProvider.TemporaryStorage = GetInstallPath() & "Temp" & IO.Path.DirectorySeparatorChar

            ' Construct xml document instance
            Dim xmlTitleDocument As New XmlDocument

            ' Get the xml of the title with this identifier
            xmlTitleDocument = objDataProvider.RetrieveTitle(strIdentifier)

            ' If not valid
            If xmlTitleDocument Is Nothing Then Return Nothing

            ' Return the xml node
            Return xmlTitleDocument.OuterXml

        Else
            ' No data provider found to search
            Return Nothing
        End If
    End Function

    '******************************************************************************************************************************
    ' Name: GetDataProviderSearchTable
    ' Purpose: To create a default search table
    '******************************************************************************************************************************
    Public Function GetDataProviderSearchTable(ByVal strListType As String, ByVal strDataProviderName As String, ByVal strSearchString As String, ByVal intOrdinaryItems As Integer, Optional ByVal intDefaultButtonUp As Integer = -1, Optional ByVal intDefaultButtonDown As Integer = -1, Optional ByVal intDefaultButtonLeft As Integer = 1, Optional ByVal intDefaultButtonRight As Integer = -1) As String
        ' Load Data Providers if not loaded already
        If hshDataProviders.Count = 0 Then LoadDataProviders()

        ' Javascript lines variable
        Dim strJavascriptLine As String
        Dim strJavascriptLines As String = ""

        ' Define the table, rowstart, cell, div html
        Dim xmlTableTop As XmlNode
        Dim xmlDormantClass As XmlNode
        Dim xmlFocusClass As XmlNode
        Dim xmlNoFocusClass As XmlNode
        Dim xmlTableNoFocusClass As XmlNode
        Dim xmlTableDormantClass As XmlNode
        Dim xmlItemTemplate As XmlNode
        Dim xmlEmptyItemTemplate As XmlNode
        Dim xmlSeperatorTemplate As XmlNode
        Dim xmlRowStart As XmlNode
        Dim xmlRowEnd As XmlNode
        Dim xmlTableBottom As XmlNode
        Dim xmlOpenItemLink As XmlNode

        ' Loop counter
        Dim intLoop As Integer

        ' Defaults (intUp, intDown, intLeft, intRight)
        Dim intUp, intDown, intLeft, intRight As Integer

        ' Title details
        Dim strTitleIdentifier As String
        Dim strTitleName As String
        Dim strTitleDisplayName As String
        Dim strTitleHyperlink As String

        ' Traverse the xml data
        Dim xmlDataProviderDocument As XmlDocument
        Dim xmlFoundTitles As XmlNodeList

        ' Get the title nodes
        Dim xmlViewsDocument As New XmlDocument
        xmlViewsDocument.Load(GetInstallPath() & "ListViews/Views.xml")
        ' strListType must equal the name attribute of a view. With no match, xmlView is Nothing
        ' and the template lookups below throw.
        Dim xmlView As XmlNode = xmlViewsDocument.SelectSingleNode("views/view[@name = '" & strListType & "']")

        ' Get template elements
        xmlTableTop = xmlView.SelectSingleNode("tableTop")
        ' Templates are read with InnerText, so their HTML must be stored in Views.xml as text
        ' (escaped or CDATA). Markup stored as child elements would lose its tags.
        xmlRowStart = xmlView.SelectSingleNode("tableRowStart")
        xmlItemTemplate = xmlView.SelectSingleNode("ItemTemplate")
        xmlEmptyItemTemplate = xmlView.SelectSingleNode("EmptyItemTemplate")
        xmlSeperatorTemplate = xmlView.SelectSingleNode("SeperatorTemplate")
        xmlRowEnd = xmlView.SelectSingleNode("tableRowEnd")
        xmlTableBottom = xmlView.SelectSingleNode("tableBottom")
        xmlFocusClass = xmlView.SelectSingleNode("itemFocusClass")
        xmlNoFocusClass = xmlView.SelectSingleNode("itemNoFocusClass")
        xmlDormantClass = xmlView.SelectSingleNode("itemDormantClass")
        xmlTableNoFocusClass = xmlView.SelectSingleNode("tableNoFocusClass")
        xmlTableDormantClass = xmlView.SelectSingleNode("tableDormantClass")
        xmlOpenItemLink = xmlView.SelectSingleNode("openItemLink")

        ' Get the data provider object
        Dim objDataProvider As Object = hshDataProviders.Item(strDataProviderName)

        ' The chosen provider is saved before the search runs, so it is remembered even if the
        ' search then throws.
        If Not objDataProvider Is Nothing Then
            ' Save the data provider
            SetUserConfiguration("DataProvider", strDataProviderName, "", True)

            ' Get the xml matching textual search
            xmlDataProviderDocument = objDataProvider.SearchTitle(strSearchString)

            ' Get all found titles
            xmlFoundTitles = xmlDataProviderDocument.SelectNodes("Titles/Title")

            ' Start the table
            strFocusTableHtml = ""

            ' Add the table top
            strFocusTableHtml &= xmlTableTop.InnerText

            ' If titles were found
            If Not xmlFoundTitles Is Nothing Then
                ' Loop each found item
                For intLoop = 0 To xmlFoundTitles.Count - 1
                    ' Make current title node
                    Dim xmlTitle As XmlNode = xmlFoundTitles.Item(intLoop)

                    ' Add the row start
                    strFocusTableHtml &= xmlRowStart.InnerText

                    ' Bind the item style
                    intUp = intDefaultButtonUp
                    ' Each result's element index is intOrdinaryItems + intLoop + 1, which places
                    ' results after the ordinary items. With 3 ordinary items, the second result
                    ' (intLoop = 1) is index 5, its up link is 4 and its down link is 6. The
                    ' defaults are reapplied for every row.
                    intDown = intDefaultButtonDown
                    intLeft = intDefaultButtonLeft
                    intRight = intDefaultButtonRight

                    ' Allow for the common back button
                    If intLoop <> 0 Then intUp = intOrdinaryItems + (intLoop + 1) - 1
                    ' Only the first result keeps intDefaultButtonUp and only the last keeps
                    ' intDefaultButtonDown. Left and right always stay at their defaults.
                    If intLoop <> xmlFoundTitles.Count - 1 Then intDown = intOrdinaryItems + (intLoop + 1) + 1

                    ' Extract the title
                    strTitleName = GetNodeAttribute(xmlTitle, "name", Nothing)
                    ' The name is XML-escaped before the replacements, so the added "&nbsp;" and
                    ' "&#8209;" entities are not escaped a second time. Spaces and hyphens become
                    ' non-breaking so that a title stays on one line.
                    strTitleDisplayName = Replace(Replace(System.Security.SecurityElement.Escape(strTitleName), " ", "&nbsp;"), "-", "&#8209;")
                    strTitleIdentifier = GetNodeAttribute(xmlTitle, "identifier", Nothing)

                    ' Get the hyperlink to open the title
                    strTitleHyperlink = String.Format(xmlOpenItemLink.InnerText, intOrdinaryItems + (intLoop + 1), intOrdinaryItems + (intLoop + 1), strTitleDisplayName, "", 0, 0, "", System.Security.SecurityElement.Escape(strTitleIdentifier))

                    ' Add non-title javascript line data
                    strJavascriptLine = "new Array(" & intUp & "," & intDown & "," & intLeft & "," & intRight & ",'" & xmlFocusClass.InnerText & "','" & xmlNoFocusClass.InnerText & "','" & xmlDormantClass.InnerText & "','" & xmlTableDormantClass.InnerText & "','" & xmlTableNoFocusClass.InnerText & "','','" & EscapeJavaScript(strTitleHyperlink) & "','" & EscapeJavaScript(strTitleName) & "','" & EscapeJavaScript(strItemTagLine) & "',null,null,null,null,null,'" & EscapeJavaScript(strTitleIdentifier) & "',null)"
                    ' Every entry ends with "|". The trailing one is cut once the table is
                    ' finished, giving a "|"-separated list, or "" when no titles were found.
                    strJavascriptLines &= strJavascriptLine & "|"

                    ' Add non-focused title details
                    strFocusTableHtml &= String.Format(xmlItemTemplate.InnerText, intOrdinaryItems + (intLoop + 1), intLoop + 1, strTitleDisplayName, "", 0, 0, "", System.Security.SecurityElement.Escape(strTitleIdentifier), intLoop + 1, "")

                    ' Add the row end
                    strFocusTableHtml &= xmlRowEnd.InnerText
                Next
            End If

            ' Add the table bottom
            strFocusTableHtml &= xmlTableBottom.InnerText
        Else
            ' The message is returned in place of the JavaScript entries. strFocusTableHtml is not
            ' reset on this path, so it still holds the previous table.
            Return "Data Provider Missing (" & strDataProviderName & ")"
        End If

        ' Remove the trailing separator
        If Not strJavascriptLines = "" Then strJavascriptLines = Mid(strJavascriptLines, 1, Len(strJavascriptLines) - 1)

        ' Only the JavaScript entries are returned. The table HTML is left in strFocusTableHtml
        ' for the caller to read.
        Return strJavascriptLines
    End Function

    '******************************************************************************************************************************
    ' Name: LoadActor
    ' Purpose: To load an actors details
    '******************************************************************************************************************************
    Public Sub LoadActor(ByVal intActor As Integer)
        ' Make connection
        Dim cnBelneBex As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnBelneBex.Open()

        ' Make a new command
        Dim cmdActor As OleDbCommand = cnBelneBex.CreateCommand

        ' Set the actor id and go get the value
        cmdActor.CommandText = "SELECT nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography FROM tblActors WHERE intId = " & intActor & ";"
        ' intActor must match an existing row, because Read is called once and its result is not
        ' checked.
        Dim drResult As OleDbDataReader = cmdActor.ExecuteReader()

        ' Read the data
        drResult.Read()

        ' Save all the values
        If Not drResult.IsDBNull(0) Then
            strActorName = drResult.GetString(0)
        Else
            strActorName = ""
        End If
        If Not drResult.IsDBNull(1) Then
            ' nvcImage holds a base file name. ".jpg" is appended and the file is looked for in
            ' the Photos folder under the database path.
            strActorPhoto = drResult.GetString(1)
        Else
            strActorPhoto = ""
        End If

        ' Check for the image's existence
        If File.Exists(GetDatabasePath() & "Photos\" & strActorPhoto & ".jpg") Then
            ' Use the photo in the actor image
            strActorPhoto = GetDatabasePath() & "Photos\" & strActorPhoto & ".jpg"
            ' Width and height are read only when the photo file exists, with no null check, so
            ' they must be set for any actor whose photo is on disk. The default image always
            ' comes with 100 x 140.
            intActorPhotoWidth = drResult.GetInt32(2)
            intActorPhotoHeight = drResult.GetInt32(3)
        Else
            ' Use the default image
            strActorPhoto = "Images/Actor.Icon.Default.png"
            intActorPhotoWidth = 100
            intActorPhotoHeight = 140
        End If

        ' Check for the validity of the biography
        If Not drResult.IsDBNull(4) Then
            ' Only CRLF pairs become "<br>" for HTML display. A lone CR or LF passes through
            ' unchanged.
            strActorBiography = Replace(drResult.GetString(4), vbCrLf, "<br>")
        Else
            strActorBiography = ""
        End If

        ' Close readers and connections
        drResult.Close()
        cnBelneBex.Close()
    End Sub

    '******************************************************************************************************************************
    ' Name: LoadDirector
    ' Purpose: To load a directors details
    '******************************************************************************************************************************
    Public Sub LoadDirector(ByVal intDirector As Integer)
        ' Make connection
        Dim cnBelneBex As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnBelneBex.Open()

        ' Make a new command
        Dim cmdDirector As OleDbCommand = cnBelneBex.CreateCommand

        ' Set the director id and go get the value
        cmdDirector.CommandText = "SELECT nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography FROM tblDirectors WHERE intId = " & intDirector & ";"
        ' The same rules as LoadActor apply: intDirector must match a row, since Read's result is
        ' not checked.
        Dim drResult As OleDbDataReader = cmdDirector.ExecuteReader()

        ' Read the data
        drResult.Read()

        ' Save all the values
        If Not drResult.IsDBNull(0) Then
            strDirectorName = drResult.GetString(0)
        Else
            strDirectorName = ""
        End If
        If Not drResult.IsDBNull(1) Then
            strDirectorPhoto = drResult.GetString(1)
        Else
            strDirectorPhoto = ""
        End If

        ' Check for the image's existence
        If File.Exists(GetDatabasePath() & "Photos\" & strDirectorPhoto & ".jpg") Then
            ' Use the photo in the director image
            strDirectorPhoto = GetDatabasePath() & "Photos\" & strDirectorPhoto & ".jpg"
            intDirectorPhotoWidth = drResult.GetInt32(2)
            intDirectorPhotoHeight = drResult.GetInt32(3)
        Else
            ' Use the default image
            strDirectorPhoto = "Images/Actor.Icon.Default.png"
            intDirectorPhotoWidth = 100
            intDirectorPhotoHeight = 140
        End If

        ' Check for the validity of the biography
        If Not drResult.IsDBNull(4) Then
            strDirectorBiography = Replace(drResult.GetString(4), vbCrLf, "<br>")
        Else
            strDirectorBiography = ""
        End If

        ' Close readers and connections
        drResult.Close()
        cnBelneBex.Close()
    End Sub

    '******************************************************************************************************************************
    ' Name: TitleDiscs
    ' Purpose: To create the discs in a title javascript array
    '******************************************************************************************************************************
    Public Function TitleDiscs(ByVal strTitle As String) As String
        ' Declare local return variable
        Dim Discs As String = ""

        ' Declare javascript data
        Dim strDiscJavaScript As String
        ' Used only when strTitle is not numeric. For example, "D" gives the label "D:\", which is
        ' sent as disc id 0 at location 1 with no slot.
        Dim strDiscLabel As String

        ' Check for a numeric value (a title id is required)
        If IsNumeric(strTitle) Then
            ' Connect to the database
            Dim cnBelneBex As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnBelneBex.Open()

            ' Make a new command
            Dim cmdDiskSearch As OleDbCommand = cnBelneBex.CreateCommand

            ' Select the discs of this title
            cmdDiskSearch.CommandText = "SELECT intId, nvcLabel, intLocation, nvcLocation, nvcSlot FROM tblDiscs WHERE intTitle = ?"
            ' OLE DB matches parameters to the "?" marker by position, not by name. IsNumeric also
            ' accepts forms such as "12.5", so the value is passed as a Double.
            cmdDiskSearch.Parameters.AddWithValue("@intTitle", CDbl(strTitle))

            ' Go retrieve the result
            Dim drResult As OleDbDataReader = cmdDiskSearch.ExecuteReader()

            ' Traverse the returned Discs
            Dim intId As Integer
            Dim strName As String
            Dim intLocation As Integer
            Dim strLocation As String
            Dim strSlot As String
            ' Each disc adds one entry ending in "|". A title with no discs leaves Discs as "", so
            ' the trim after the branches is skipped and "" is returned.
            Do While drResult.Read()
                ' Get Disc id
                intId = CInt(drResult.GetValue(0))

                ' Get Disc name
                strName = ""
                If Not drResult.IsDBNull(1) Then strName = CType(drResult.GetValue(1), String)

                ' Get Disc location
                intLocation = CInt(drResult.GetValue(2))

                ' Get Disc location Name
                strLocation = ""
                If Not drResult.IsDBNull(3) Then strLocation = CType(drResult.GetValue(3), String)

                ' Get Disc slot location
                strSlot = ""
                If Not drResult.IsDBNull(4) Then strSlot = CType(drResult.GetValue(4), String)

                ' Make the line of javascript
                strDiscJavaScript = "new Array(" & intId & ",'" & EscapeJavaScript(strName) & "'," & intLocation & ",'" & EscapeJavaScript(strLocation) & "','" & EscapeJavaScript(strSlot) & "')"

                ' Add the line of javascript to the existing amount
                Discs = Discs & strDiscJavaScript & "|"
            Loop

            ' Close readers and connections
            drResult.Close()
            cnBelneBex.Close()
        Else
            ' Set the discs collection to make a 'new disc' entry
            strDiscLabel = strTitle & ":\"

            ' Add javascript
            strDiscJavaScript = "new Array(0,'" & EscapeJavaScript(strDiscLabel) & "',1,'" & EscapeJavaScript(strDiscLabel) & "','')"

            ' Append to final line
            Discs = Discs & strDiscJavaScript & "|"
        End If

        ' If a list is present
        If Not Discs = "" Then Discs = Mid(Discs, 1, Len(Discs) - 1)

        ' Return the TitleDiscs string
        Return Discs
    End Function
End Class
