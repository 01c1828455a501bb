Imports System
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Web
Imports System.Drawing
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports BelneBex.DBConnection

'**********************************************************************
' Class:            AddMovie
' Purpose:          Class to add a movie to the collection
'**********************************************************************
Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    '**********************************************************************
    ' Class:            LoadDataThreadArguments
    ' Purpose:          Arguments passed to LoadDataThread
    '**********************************************************************
    Private Class LoadDataThreadArguments

        Public objDataProvider As Object
        Public strIdentifier As String
        ''' <summary>
        ''' Starts as an empty document, so xmlDocument is never Nothing before Start runs.
        ''' </summary>
        Public xmlDocument As New XmlDocument

#Region " Multithreading functions to display progress bar "
        '**********************************************************************
        ' Procedure:        Start
        ' Purpose:          Thread starter
        '**********************************************************************
        Public Sub Start()

            ' objDataProvider is typed Object, so RetrieveTitle is bound at run time. The
            ' result replaces the empty document created with the field.
            xmlDocument = objDataProvider.RetrieveTitle(strIdentifier)

        End Sub
#End Region

    End Class



    Private Sub mitTextDataProviderId_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitTextDataProviderId.Click

        Dim objFileImport As New FileImport
        If objFileImport.ShowDialog(Me) = DialogResult.OK And FileImport.strImportFile Is Nothing = False Then

            Dim objImportStatus As ImportStatus

            ' Open import file
            Using streamReader As StreamReader = New StreamReader(FileImport.strImportFile)

            ' Init status string
            strImportStatus = ""

            ' Log start of import
            WriteImportStatusLog(LocalizationString(10275, ""))

            Dim strLine As String = Nothing
            Do

                ' Read line

                strLine = streamReader.ReadLine

                ' ReadLine returns Nothing at end of file. The Do ... Loop Until body still
                ' runs that last time, so this check keeps it from handling a line that does
                ' not exist.
                If strLine Is Nothing = False Then

                    ' Split the line in it's elements

                    Dim aryLine() As String = Split(strLine, vbTab)

                    ' Init elements

                    Dim strId As String = "", intNumber As Integer = 0

                    ' Pick up the ID from the line

                    strId = aryLine(0)

                    ' Pick up the number from the second column, if any

                    If UBound(aryLine) > 0 Then
                        ' A value of 0 counts as no number, and a number is then generated
                        ' further down. CInt rounds halves to even, so "12.5" gives 12 and
                        ' "13.5" gives 14. A numeric text outside the Integer range counts as no number.
                        If IsNumeric(aryLine(1)) Then
                            Try
                                intNumber = CInt(aryLine(1))
                            Catch ex As OverflowException
                                intNumber = 0
                            End Try
                        End If
                    End If

                    ' Blank lines split into a single empty element and are skipped without a
                    ' log entry.
                    If strId <> "" Then

                        ' Remember id

                        Me.strDataProviderId = strId
                        Me.strDataProviderName = CStr(cmbProvider.SelectedItem)

                        ' Load data from id

                        Dim blnFound As Boolean = LoadData("", strId)

                        ' If found, add to collection

                        If blnFound Then

                            ' Set collection number

                            If intNumber <> 0 Then

                                ' Filled on import file

                                txtCollectionNumber.Text = CStr(intNumber)

                                ' Log status

                                WriteImportStatusLog(LocalizationString(10277, "") & """" & txtLocalTitle.Text & """" & LocalizationString(10278, "") & """" & strId & """" & LocalizationString(10279, "") & "" & intNumber)

                            Else

                                ' Generate number

                                txtCollectionNumber.Text = GetNextCollectionNumber(Nothing)

                                ' Log status

                                WriteImportStatusLog(LocalizationString(10277, "") & """" & txtLocalTitle.Text & """" & LocalizationString(10278, "") & """" & strId & """")

                            End If

                            ' Create list for discs

                            aryItemDiscs = New ArrayList

                            ' Add main disc

                            Dim itmDisc As New DiscListItem(LocalizationString(10582, ""), DiscType.MainMovie, "", "")
                            ' A fresh list is made for every imported title, so each title is
                            ' saved with exactly one main disc and nothing carried over from
                            ' the previous line.
                            aryItemDiscs.Add(itmDisc)

                            ' Save title

                            AddTitle()

                        Else

                            ' Log failure

                            WriteImportStatusLog(LocalizationString(10280, "") & """" & strId & """" & LocalizationString(10281, ""))

                        End If

                    End If

                End If

            Loop Until strLine Is Nothing
            End Using

            ' Log end of import

            WriteImportStatusLog(LocalizationString(10276, ""))

            ' Open status window

            objImportStatus = New ImportStatus
            ' Shown only once, after the whole file has been processed.
            objImportStatus.ShowDialog(Me)

        End If

    End Sub

    Private Sub mitImageMounter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitImageMounter.Click

        SelectFile.Title = LocalizationString(10644, "")
        ' SelectFile is shared with the trailer picker, so its filter and title are set again
        ' on every use.
        SelectFile.Filter = "Executeable|*.exe"
        ' Preselects the executable stored last time, if any.
        SelectFile.FileName = GetUserConfiguration("Path", "ImageMounter", "")
        If SelectFile.ShowDialog() = DialogResult.OK Then
            SetUserConfiguration("Path", SelectFile.FileName, "ImageMounter", True)
            ' The doubled quotes store the literal text -mount 0,"{0}". Choosing a new
            ' executable always overwrites both argument settings with these fixed values.
            SetUserConfiguration("ParmsMount", "-mount 0,""{0}""", "ImageMounter", True)
            SetUserConfiguration("ParmsUnmount", "-unmount 0", "ImageMounter", True)
        End If

    End Sub

    '**********************************************************************
    ' Sub:              picCover_Click
    ' Purpose:          Cover selection
    '**********************************************************************
    Private Sub picCover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picCover.Click

        ' btnSelectCover_Click receives Nothing for both sender and e.
        btnSelectCover_Click(Nothing, Nothing)

    End Sub


    '**********************************************************************
    ' Function:         FilterActors
    ' Purpose:          Filters the actor list and adds the filtered entries to the listbox
    '**********************************************************************
    Private Function FilterActors(ByVal strFilter As String, ByVal lstItems As ListBox)

        ' Cleared first so each filter replaces the list instead of appending to it.
        lstItems.Items.Clear()

        ' Open database
        Dim cnnConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnConnection.Open()

        ' Initialize data retrieval
        Dim comSQL As OleDbCommand = cnnConnection.CreateCommand
        ' The inner query keeps the 250 matching actors who appear in the most titles, with
        ' ties going to the lower id. The outer query then sorts those rows by name. Actors
        ' linked to no title never appear, because the inner join needs a tblTitleActor row.
        comSQL.CommandText = "SELECT tblActors.nvcName, tblActors.nvcImage, tblActors.intImageWidth, tblActors.intImageHeight, tblActors.ntxBiography " & _
                                "FROM tblActors " & _
                                "WHERE tblActors.intId IN (SELECT TOP 250 intActor " & _
                                "FROM tblActors, tblTitleActor " & _
                                "WHERE tblActors.intId = tblTitleActor.intActor " & _
                                "AND tblActors.nvcName LIKE ? " & _
                                "GROUP BY intActor " & _
                                "ORDER BY COUNT(intTitle) DESC, intActor) " & _
                                "ORDER BY tblActors.nvcName;"
        ' OleDb parameters are matched by position, so the name "?" is ignored. The filter is
        ' wrapped in % so it matches anywhere in the name. An empty filter gives "%%", which
        ' matches every actor, and that is how the first fill at form start lists everyone.
        comSQL.Parameters.AddWithValue("?", "%" & strFilter & "%")

        ' Execute query
        Dim objData As OleDbDataReader = comSQL.ExecuteReader

        ' Add available actors to listbox
        Do While objData.Read
            Dim strName As String = ""
            strName = objData.GetValue(0)

            ' Get data from row

            Dim strImage As String = "" : If Not objData.IsDBNull(1) Then strImage = objData.GetValue(1)
            ' Missing image sizes default to 0.
            Dim intImageWidth As Integer = 0 : If Not objData.IsDBNull(2) Then intImageWidth = objData.GetValue(2)
            Dim intImageHeight As Integer = 0 : If Not objData.IsDBNull(3) Then intImageHeight = objData.GetValue(3)
            Dim strBiography As String = "" : If Not objData.IsDBNull(4) Then strBiography = objData.GetValue(4)

            ' Create new person

            Dim itmPerson As New PersonListItem(strName, strBiography, "", strImage, intImageWidth, intImageHeight, "", "", True)

            ' Add actor to listbox

            lstItems.Items.Add(itmPerson)

        Loop

        ' Close database
        objData.Close()
        cnnConnection.Close()

    End Function

    '**********************************************************************
    ' Function:         AddActor
    ' Purpose:          Assigns a character to an actor
    '**********************************************************************
    Private Function AddActor(ByVal itmActor)

        ' Ask for character to play

        Dim strCharacter As String = InputBox(Common.LocalizationString(10686, "", False), "Assign actor", itmActor.Character)


        ' Provide character on a copy: the item in the Available list stays as it is

        ' InputBox returns an empty string on Cancel, so cancelling clears the character.
        Return New PersonListItem(itmActor.Name, itmActor.Biography, strCharacter, itmActor.ImageFile, itmActor.ImageWidth, itmActor.ImageHeight, itmActor.DataProvider, itmActor.DataProviderId, itmActor.DataLoaded)

    End Function

    '**********************************************************************
    ' Function:         EditActor
    ' Purpose:          Edits an actor
    '**********************************************************************
    Private Function EditActor(ByVal itmPerson)

        ' Edit actor

        Dim objEditPerson As New frmEditPerson
        objEditPerson.bolEdit = True
        objEditPerson.itmPerson = itmPerson
        If objEditPerson.ShowDialog = DialogResult.OK Then

            ' Return the actor

            itmPerson = objEditPerson.itmPerson

            ' Update database

            ' Open connection
            Dim cnnConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnConnection.Open()

            ' Execute update command
            Dim comSQL As OleDbCommand = cnnConnection.CreateCommand
            ' Rows are matched by name, not id, so the name serves as the key of tblActors
            ' here, and every row with that name is updated.
            comSQL.CommandText = "UPDATE tblActors SET ntxBiography = '" & SecureSQL(CStr(itmPerson.Biography)) & "', nvcImage = '" & SecureSQL(CStr(itmPerson.ImageFile)) & "', intImageWidth = " & CStr(itmPerson.ImageWidth) & ", intImageHeight = " & CStr(itmPerson.ImageHeight) & " WHERE nvcName = '" & SecureSQL(CStr(itmPerson.Name)) & "'"
            comSQL.ExecuteNonQuery()

            ' Close database
            cnnConnection.Close()

            Return objEditPerson.itmPerson

        End If

        ' Nothing means the dialog was cancelled, and the database was left unchanged.
        Return Nothing

    End Function

    '**********************************************************************
    ' Function:         CreateActor
    ' Purpose:          Adds a new actor
    '**********************************************************************
    Private Function CreateActor(ByVal itmPerson)

        ' Edit actor

        Dim objEditPerson As New frmEditPerson
        objEditPerson.bolEdit = False
        ' Always starts from a blank person; the argument passed in does not seed the dialog.
        objEditPerson.itmPerson = New PersonListItem("", "", "", Nothing, 0, 0, "", "", True)
        If objEditPerson.ShowDialog = DialogResult.OK Then

            ' Return the actor

            itmPerson = objEditPerson.itmPerson

            ' Add to database

            ' Open connection
            Dim cnnConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnConnection.Open()

            ' Check existence
            Dim comSQL As OleDbCommand = cnnConnection.CreateCommand
            ' The duplicate check compares the exact name.
            comSQL.CommandText = "SELECT intId FROM tblActors WHERE nvcName = '" & SecureSQL(CStr(itmPerson.Name)) & "'"
            Dim objData As OleDbDataReader = comSQL.ExecuteReader
            ' The reader is closed on both paths before anything else runs on this connection,
            ' because OleDb allows only one open reader per connection.
            If objData.Read = False Then

                ' Close the dataset
                objData.Close()

                ' Execute insert command
                comSQL = cnnConnection.CreateCommand
                comSQL.CommandText = "INSERT INTO tblActors (nvcName, nvcImage, intImageWidth, intImageHeight, ntxBiography) VALUES ('" & SecureSQL(CStr(itmPerson.Name)) & "', '" & SecureSQL(CStr(itmPerson.ImageFile)) & "', " & SecureSQL(CStr(itmPerson.ImageWidth)) & ", " & SecureSQL(CStr(itmPerson.ImageHeight)) & ", '" & SecureSQL(CStr(itmPerson.Biography)) & "')"
                comSQL.ExecuteNonQuery()
            Else

                ' Close the dataset
                objData.Close()

                ' Alert to existence
                MsgBox(Common.LocalizationString(10687, "", False))
            End If

            ' Close database
            cnnConnection.Close()

            ' Returned even when the name already existed and no row was inserted.
            Return objEditPerson.itmPerson

        End If

        Return Nothing

    End Function

    '**********************************************************************
    ' Procedure:        btnEditActors_Click
    ' Purpose:          Start add and remove actors
    '**********************************************************************
    Private Sub btnEditActors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditActors.Click


        ' Open database
        Using cnnConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnConnection.Open()

        ' Initialize frmAddRemoveItems form
        Dim frmEditTitleAddActors As New frmAddRemoveItems
        frmEditTitleAddActors.Type = "Actors"
        frmEditTitleAddActors.AllowAdding = True
        frmEditTitleAddActors.AllowDelete = False
        frmEditTitleAddActors.AllowEdit = True
        frmEditTitleAddActors.AllowFiltering = True
        frmEditTitleAddActors.AllowSorting = True
        ' The selection form calls back into these methods for add, create, edit and filter.
        ' FilterActors must clear and refill the listbox it is given.
        frmEditTitleAddActors.AddItemFunction = AddressOf Me.AddActor
        frmEditTitleAddActors.CreateItemFunction = AddressOf Me.CreateActor
        frmEditTitleAddActors.EditItemFunction = AddressOf Me.EditActor
        frmEditTitleAddActors.FilterItemsFunction = AddressOf Me.FilterActors

        ' Fill actor list contents to the "available" listbox
        Dim lstAvailableActors As ListBox = frmEditTitleAddActors.lstAvailable
        Dim lstAddedActors As ListBox = frmEditTitleAddActors.lstAdded
        ' Unsorted, so the title's actors keep their current order.
        lstAddedActors.Sorted = False

        ' Add available actors to listbox
        FilterActors("", lstAvailableActors)

        ' Add actors to added listbox
        Dim itmPerson As PersonListItem
        ' Works on copies of the list entries; lstActors stays as it is unless the dialog ends
        ' with OK.
        For Each itmPerson In lstActors.Items
            lstAddedActors.Items.Add(itmPerson)
        Next

        ' Show actor selection form
        If frmEditTitleAddActors.ShowDialog(Me) = DialogResult.OK Then

            ' Clear actor listbox
            lstActors.Items.Clear()

            ' Add selected actors to actor listbox
            For Each itmPerson In lstAddedActors.Items
                ' On OK the title's actors are replaced by the added list as a whole.
                lstActors.Items.Add(itmPerson)
            Next

        End If

        End Using

    End Sub

    Private Sub btnLocalTrailer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocalTrailer.Click

        ' Ask for type of local trailer (file/folder)
        Dim dlgChoice As New ExtendedMessageBoxDialog(LocalizationString(10662, ""), LocalizationString(10663, ""), LocalizationString(10664, ""), LocalizationString(10665, ""), LocalizationString(10698, ""))
        If dlgChoice.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' "Button1" picks a file and "Button2" picks a folder. Any other button leaves the
            ' trailer unchanged.
            If dlgChoice.ButtonPressed = "Button1" Then

                ' Ask for the file location
                ' Set the filter to core media files

                SelectFile.Filter = "Video File|*.*"
                SelectFile.Title = LocalizationString(10654, "")

                ' Set the current folder as the last folder
                ' Set the current filename as the last filename
                If txtLocalTrailer.Text = "" Then
                    SelectFile.FileName = GetUserConfiguration("LastAddedTrailerFile", "", "")
                Else
                    ' The current text is reused only if it names an existing file; otherwise
                    ' the last added trailer file is offered.
                    If System.IO.File.Exists(txtLocalTrailer.Text) Then
                        SelectFile.FileName = txtLocalTrailer.Text
                    Else
                        SelectFile.FileName = GetUserConfiguration("LastAddedTrailerFile", "", "")
                    End If
                End If

                ' Cancel when needed

                If Not SelectFile.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub

                ' Get extension of file

                Dim strExtension As String = ""
                If InStrRev(SelectFile.FileName, ".") > 0 Then strExtension = LCase(Mid(SelectFile.FileName, InStrRev(SelectFile.FileName, "."), _
                                                    Len(SelectFile.FileName) - (InStrRev(SelectFile.FileName, ".") - 1)))

                ' Perceive file type

                Dim strPerceivedType As String = GetPerceivedType(strExtension)

                ' Check for correct type

                If strPerceivedType = "Video" Then

                    ' Remember path

                    SetUserConfiguration("LastAddedTrailerFile", SelectFile.FileName, "", True)

                    ' Return path

                    txtLocalTrailer.Text = SelectFile.FileName
                    ' Every accepted file is stored as AviFile, whatever its actual extension.
                    ' Only extensions whose perceived type is "Video" get here.
                    intLocalTrailerType = LocalTrailerType.AviFile

                Else

                    ' Alert to bad selection

                    MsgBox(LocalizationString(10655, ""))

                End If

            ElseIf dlgChoice.ButtonPressed = "Button2" Then

                ' Ask for the folder location

                SelectFolder.Description = LocalizationString(10668, "")

                ' Set the current folder as the last folder

                If txtLocalTrailer.Text = "" Then
                    SelectFolder.SelectedPath = GetUserConfiguration("LastAddedTrailerFolder", "", "")
                Else
                    ' The current text is reused only if it names an existing folder;
                    ' otherwise the last added trailer folder is offered.
                    If System.IO.Directory.Exists(txtLocalTrailer.Text) Then
                        SelectFolder.SelectedPath = txtLocalTrailer.Text
                    Else
                        SelectFolder.SelectedPath = GetUserConfiguration("LastAddedTrailerFolder", "", "")
                    End If
                End If

                ' Cancel when needed

                If Not SelectFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub

                ' Check for videos in folder

                If VideosFound(SelectFolder.SelectedPath) = True Then

                    ' Remember path

                    SetUserConfiguration("LastAddedTrailerFolder", SelectFolder.SelectedPath, "", True)

                    ' Return path

                    txtLocalTrailer.Text = SelectFolder.SelectedPath
                    ' A folder is accepted only when VideosFound reports videos in it.
                    intLocalTrailerType = LocalTrailerType.Folder

                Else

                    ' Alert to no videos found

                    MsgBox(LocalizationString(10669, ""))

                End If

            End If
        End If

    End Sub

    '**********************************************************************
    ' Class:            ProgressStatus
    ' Purpose:          Progress bar on the statusbar
    '**********************************************************************

    Public Class ProgressStatus

        Inherits System.Windows.Forms.StatusBar

        ' Class variables
        Public progressBar As New ProgressBar
        ''' <summary>
        ''' -1 means no panel has been chosen yet.
        ''' </summary>
        Private _progressBar As Integer = -1

        '****************************************************************
        ' Procedure:    New
        ' Purpose:      Create Progressbar
        '****************************************************************
        Public Sub New()
            'Make new progressbar initially invisible
            progressBar.Hide()
            ' Hidden until the first DrawItem gives it a position.
            Me.Controls.Add(progressBar)
        End Sub

        '****************************************************************
        ' Procedure:    setProgressbar
        ' Purpose:      Set progressbar
        '****************************************************************
        Public Property setProgressBar() As Integer
            Get
                Return _progressBar
            End Get
            Set(ByVal Value As Integer)
                ' The value must be a valid index into Panels. Switching that panel to
                ' OwnerDraw makes DrawItem fire, and DrawItem is where the bar is placed.
                _progressBar = Value
                'Set progressbar style of panel-nr X
                Panels(_progressBar).Style = StatusBarPanelStyle.OwnerDraw
            End Set
        End Property

        '****************************************************************
        ' Procedure:    Reposition
        ' Purpose:      Redraw progressbar
        '****************************************************************
        Private Sub Reposition(ByVal sender As Object, ByVal sbdevent As StatusBarDrawItemEventArgs) Handles MyBase.DrawItem
            'Size and position
            progressBar.Location = New Point(sbdevent.Bounds.X, sbdevent.Bounds.Y)
            ' Made 5 pixels narrower than the panel.
            progressBar.Size = New Size(sbdevent.Bounds.Width - 5, sbdevent.Bounds.Height)
            'Make it visible
            progressBar.Show()
        End Sub

    End Class

End Class

'**********************************************************************
' Class:            ChangerListItem
' Purpose:          Class holding changer detail
'**********************************************************************
Public Class ChangerListItem

    ''' <summary>
    ''' ToString returns strName, so list controls show a changer by its name.
    ''' </summary>
    Private strName As String
    Private strType As String
    Private intPort As Integer

    '**********************************************************************
    ' Sub:              New
    ' Purpose:          Create a new changerListitem
    '**********************************************************************
    Public Sub New(ByVal Name As String, ByVal Type As String, ByVal Port As Integer)

        ' Set values

        strName = Name
        strType = Type
        intPort = Port

    End Sub

    '**********************************************************************
    ' Property:         Name
    ' Purpose:          Get/set the name of changer
    '**********************************************************************
    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    '**********************************************************************
    ' Property:         Port
    ' Purpose:          Get/set the port of changer
    '**********************************************************************
    Public Property Port() As Integer
        Get
            Return intPort
        End Get
        Set(ByVal Value As Integer)
            intPort = Value
        End Set
    End Property

    '**********************************************************************
    ' Property:         Type
    ' Purpose:          Get/set the type of changer
    '**********************************************************************
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    '**********************************************************************
    ' Function:         ToString
    ' Purpose:          Alternate function for display as string
    '**********************************************************************
    Public Overrides Function ToString() As String

        ' Return name

        Return strName

    End Function


End Class
