' Supports the add-movie form with network retry helpers, database opening, the dialogs that
' choose the series, genres, categories and discs of the title being edited, and DVD changer setup
' kept in the registry. Each list handler opens an OLE DB connection to the Jet file under
' GetDatabasePath and fills the dialog's available list with rows not already in the form's
' matching ArrayList. It puts the held items in the added list and, on OK, replaces that ArrayList
' with the added list's contents. The title id used by the queries comes from cmbMovies only when
' intTitleEditing is above -1; otherwise it stays 0. The category dialog also gets CreateCategory,
' EditCategory and DeleteCategory as callbacks, so category rows change in the database while the
' dialog is open.
Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region " Module Level Variables "

#End Region

#Region " Functions for HTTP POST and GET "

    ''' <summary>
    ''' Retries by recursion, with intRetryNumber counting failed attempts from 0. With the
    ''' defaults, attempts run at retry numbers 0 through 5, six in all, with a 1000 ms pause after
    ''' each failure. The sixth failure finds 5 = intRetryTimes and throws. The caller receives the
    ''' live response stream.
    ''' </summary>
    Private Function DownloadWebDataStream(ByVal strUrl As String, Optional ByVal intRetryTimes As Integer = 5, _
        Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As Stream

        Try
            Dim httpRequest As HttpWebRequest = HttpWebRequest.Create(strUrl)
            ' Each attempt may wait up to 10000 ms for the server before it counts as a failure.
            httpRequest.Timeout = 10000

            Dim httpResponse As WebResponse = httpRequest.GetResponse()

            ' The Else branch throws inside the Try, so a missing response goes through the same
            ' retry path as a network error.
            If Not httpResponse Is Nothing Then
                Return httpResponse.GetResponseStream()
            Else
                Throw New Exception("Could not load data from URL: " & strUrl)
            End If

        Catch e As Exception
            ' The final throw replaces the caught exception with a generic message and clears the
            ' status bar, which was showing the retry count.
            If intRetryNumber = intRetryTimes Then
                sbpStatus.Text = ""
                Throw New Exception("Could not load data from URL: " & strUrl)
            Else
                sbpStatus.Text = "Retrying stream download " & CStr(intRetryNumber)

                'Give others a chance
                Application.DoEvents()

                ' Sleep blocks the UI thread, so the DoEvents call just before it lets the form
                ' repaint the new status text first.
                System.Threading.Thread.Sleep(intWaitTime)

                ' Recursion depth is bounded by intRetryTimes, so the default of 5 gives at most
                ' six nested calls.
                Return DownloadWebDataStream(strUrl, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If
        End Try
    End Function

    ''' <summary>
    ''' POSTs the name/value pairs as form data and returns the reply as text. It retries with the
    ''' same counting as DownloadWebDataStream: defaults give six attempts 1000 ms apart, then a
    ''' generic exception. It does not call Application.DoEvents before sleeping.
    ''' </summary>
    Private Function UploadWebDataString(ByVal strUrl As String, ByVal nvcUploadValues As NameValueCollection, Optional ByVal intRetryTimes As Integer = 5, _
        Optional ByVal intWaitTime As Integer = 1000, Optional ByVal intRetryNumber As Integer = 0) As String

        Try
            Dim wbcClient As New System.Net.WebClient()
            Dim btaResponse() As Byte = wbcClient.UploadValues(strUrl, "POST", nvcUploadValues)
            wbcClient.Dispose()

            ' The reply bytes are decoded with the system's default ANSI code page, not with any
            ' charset the server declares.
            Return System.Text.Encoding.Default.GetString(btaResponse)

        Catch e As Exception
            If intRetryNumber = intRetryTimes Then
                sbpStatus.Text = ""
                Throw New Exception("Could not load data from URL: " & strUrl)
            Else
                sbpStatus.Text = "Retrying connection " & CStr(intRetryNumber)

                System.Threading.Thread.Sleep(intWaitTime)

                Return UploadWebDataString(strUrl, nvcUploadValues, intRetryTimes, intWaitTime, intRetryNumber + 1)
            End If
        End Try
    End Function

#End Region

#Region " Main Menu Event Handlers "

    ''' <summary>
    ''' OpenDatabase returns Nothing when no database is chosen, and then nothing changes. Otherwise
    ''' the path is stored before the upgrade and before both combo boxes are refilled from the
    ''' newly chosen file.
    ''' </summary>
    Private Sub mitDatabaseOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitDatabaseOpen.Click
        Dim strPath As String

        strPath = OpenDatabase(False)

        If Not strPath Is Nothing Then
            SetDatabasePath(strPath)

            UpgradeDatabase()

            PopulateCmbMovies()
            PopulateCmbMPAARating()
        End If
    End Sub

#End Region

#Region " Event Hooks for Add/Remove Lists "

    ''' <summary>
    ''' Lets the user pick the titles that belong to a series headed by the current title. The
    ''' current title must not already be listed as a series member itself.
    ''' </summary>
    Private Sub btnSeries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSeries.Click
        Dim frmAddRemoveList As frmAddRemoveItems
        Dim intTitle As Integer = 0
        Dim itmSeries, itmAdded As SeriesListItem
        Dim lstAdded, lstAvailable As ListBox
        Dim blnInSeries As Boolean
        Dim intId As Integer
        Dim strName As String
        Dim cmdDatabaseCommand As OleDbCommand
        Dim cnnDatabaseConnection As OleDbConnection
        Dim drdDatabaseReader As OleDbDataReader
        Dim itmTitle As ListItem
        Dim blnExists As Boolean

        If intTitleEditing > -1 Then
            itmTitle = cmbMovies.SelectedItem
            intTitle = itmTitle.Item
        End If

        cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnDatabaseConnection.Open()

        cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
        ' Finds a row only if the current title appears in tblTitleSeries.intTitleSerie. For a new
        ' title, intTitle is 0, so this matches only a title whose id is 0.
        cmdDatabaseCommand.CommandText = "SELECT intId, nvcLocalTitle FROM tblTitles WHERE tblTitles.intId IN (SELECT intTitleSerie FROM tblTitleSeries) AND tblTitles.intID = " & intTitle
        drdDatabaseReader = cmdDatabaseCommand.ExecuteReader()

        blnExists = False

        ' One row is enough to block the dialog, so the reader is read once and closed before the
        ' connection is reused.
        If drdDatabaseReader.Read Then
            blnExists = True
        End If

        drdDatabaseReader.Close()

        If Not blnExists Then
            frmAddRemoveList = New frmAddRemoveItems
            frmAddRemoveList.Type = "Series"
            frmAddRemoveList.AllowAdding = False
            frmAddRemoveList.AllowDelete = False
            frmAddRemoveList.AllowEdit = False

            lstAvailable = frmAddRemoveList.lstAvailable
            lstAdded = frmAddRemoveList.lstAdded

            cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
            ' Offers only titles that are not themselves series members and are not the current
            ' title, so the current title cannot be added to its own series.
            cmdDatabaseCommand.CommandText = "SELECT intId, nvcLocalTitle FROM tblTitles WHERE tblTitles.intId NOT IN (SELECT intTitleSerie FROM tblTitleSeries) AND tblTitles.intId <> " & intTitle
            drdDatabaseReader = cmdDatabaseCommand.ExecuteReader()

            Do While drdDatabaseReader.Read
                intId = drdDatabaseReader.GetValue(0)
                strName = drdDatabaseReader.GetValue(1)

                blnInSeries = False
                ' Linear scan over the held items. Any title already in aryItemSeries is left off
                ' the available list, so no title appears in both lists.
                For Each itmSeries In aryItemSeries
                    If itmSeries.TitleId = intId Then
                        blnInSeries = True
                    End If
                Next

                If Not blnInSeries Then
                    itmSeries = New SeriesListItem(strName, intId, False)
                    lstAvailable.Items.Add(itmSeries)
                End If
            Loop
            drdDatabaseReader.Close()

            For Each itmSeries In aryItemSeries
                lstAdded.Items.Add(itmSeries)
            Next

            If frmAddRemoveList.ShowDialog(Me) = DialogResult.OK Then
                ' The old list is discarded only on OK; Cancel leaves aryItemSeries as it was.
                aryItemSeries = New System.Collections.ArrayList

                If lstAdded.Items.Count > 0 Then
                    ' Every flag is cleared first, then only the item at index 0 is set when the
                    ' checkbox is ticked. At most one item carries ExcludeHolder, and an empty
                    ' list ignores the checkbox.
                    For Each itmAdded In lstAdded.Items
                        itmAdded.ExcludeHolder = False
                    Next

                    If frmAddRemoveList.chkExcludeHolder.Checked Then
                        lstAdded.Items(0).ExcludeHolder = True
                    End If
                End If

                For Each itmSeries In lstAdded.Items
                    aryItemSeries.Add(itmSeries)
                Next
            End If
        Else
            ' Reached when the current title is a series member; the connection is still closed
            ' below on this path.
            MsgBox(LocalizationString(10551, ""))
        End If
        cnnDatabaseConnection.Close()
    End Sub

    ''' <summary>
    ''' Genres are a fixed list here: adding, deleting and editing are turned off in the dialog.
    ''' </summary>
    Private Sub btnGenres_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenres.Click
        Dim frmAddRemoveList As frmAddRemoveItems
        Dim intTitle As Integer = 0
        Dim itmGenre As ListItem
        Dim lstAdded, lstAvailable As ListBox
        Dim blnExists As Boolean
        Dim intId As Integer
        Dim strName As String
        Dim cmdDatabaseCommand As OleDbCommand
        Dim cnnDatabaseConnection As OleDbConnection
        Dim drdDatabaseReader As OleDbDataReader
        Dim itmTitle As ListItem

        If intTitleEditing > -1 Then
            itmTitle = cmbMovies.SelectedItem
            intTitle = itmTitle.Item
        End If

        'Make a list of all the genres
        cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnDatabaseConnection.Open()

        'Lets show the form
        frmAddRemoveList = New frmAddRemoveItems
        frmAddRemoveList.Type = "Genres"
        frmAddRemoveList.AllowAdding = False
        frmAddRemoveList.AllowDelete = False
        frmAddRemoveList.AllowEdit = False

        lstAvailable = frmAddRemoveList.lstAvailable
        lstAdded = frmAddRemoveList.lstAdded

        cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
        ' Rows are sorted by the stored name, and the text is localized afterwards, so the
        ' on-screen order follows the stored names rather than the translated ones.
        cmdDatabaseCommand.CommandText = "SELECT intId, nvcName FROM tblGenres ORDER BY nvcName"
        drdDatabaseReader = cmdDatabaseCommand.ExecuteReader()

        Do While drdDatabaseReader.Read
            intId = drdDatabaseReader.GetValue(0)
            strName = drdDatabaseReader.GetValue(1)

            blnExists = False
            For Each itmGenre In aryItemGenres
                If itmGenre.Item = intId Then
                    blnExists = True
                End If
            Next

            If Not blnExists Then
                ' Only available genres are translated here. Items already in aryItemGenres keep
                ' the text they were created with.
                strName = LocalizationListString(strName, "", "/genres/genre")
                itmGenre = New ListItem(strName, intId)
                lstAvailable.Items.Add(itmGenre)
            End If
        Loop
        drdDatabaseReader.Close()

        For Each itmGenre In aryItemGenres
            lstAdded.Items.Add(itmGenre)
        Next

        ' On Cancel, aryItemGenres keeps its previous contents.
        If frmAddRemoveList.ShowDialog(Me) = DialogResult.OK Then
            aryItemGenres = New System.Collections.ArrayList

            For Each itmGenre In lstAdded.Items
                aryItemGenres.Add(itmGenre)
            Next
        End If

        cnnDatabaseConnection.Close()
    End Sub

    ''' <summary>
    ''' Unlike genres, categories can be created, renamed and deleted from inside the dialog. Those
    ''' changes are written to tblCategories at once, whatever button closes the dialog.
    ''' </summary>
    Private Sub btnCategories_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCategories.Click
        Dim frmAddRemoveList As frmAddRemoveItems
        Dim intTitle As Integer = 0
        Dim itmCategory As ListItem
        Dim lstAdded, lstAvailable As ListBox
        Dim blnExists As Boolean
        Dim intId As Integer
        Dim strName As String
        Dim cmdDatabaseCommand As OleDbCommand
        Dim cnnDatabaseConnection As OleDbConnection
        Dim drdDatabaseReader As OleDbDataReader
        Dim itmTitle As ListItem

        If intTitleEditing > -1 Then
            itmTitle = cmbMovies.SelectedItem
            intTitle = itmTitle.Item
        End If

        'Make a list of all the categories
        cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnDatabaseConnection.Open()

        'Lets show the form
        frmAddRemoveList = New frmAddRemoveItems
        frmAddRemoveList.Type = "Categories"
        frmAddRemoveList.AllowAdding = True
        frmAddRemoveList.AllowDelete = True
        frmAddRemoveList.AllowEdit = True
        ' The dialog calls these delegates; each returns Nothing or False to refuse the change.
        frmAddRemoveList.CreateItemFunction = AddressOf CreateCategory
        frmAddRemoveList.EditItemFunction = AddressOf EditCategory
        frmAddRemoveList.DeleteItemFunction = AddressOf DeleteCategory

        lstAvailable = frmAddRemoveList.lstAvailable
        lstAdded = frmAddRemoveList.lstAdded

        cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
        cmdDatabaseCommand.CommandText = "SELECT intId, nvcName FROM tblCategories ORDER BY nvcName"
        drdDatabaseReader = cmdDatabaseCommand.ExecuteReader()

        Do While drdDatabaseReader.Read
            intId = drdDatabaseReader.GetValue(0)
            strName = drdDatabaseReader.GetValue(1)

            blnExists = False
            For Each itmCategory In aryItemCategories
                If itmCategory.Item = intId Then
                    blnExists = True
                End If
            Next

            If Not blnExists Then
                ' Category names are shown as stored, with no localization.
                itmCategory = New ListItem(strName, intId)
                lstAvailable.Items.Add(itmCategory)
            End If
        Loop
        drdDatabaseReader.Close()

        For Each itmCategory In aryItemCategories
            lstAdded.Items.Add(itmCategory)
        Next

        If frmAddRemoveList.ShowDialog(Me) = DialogResult.OK Then
            aryItemCategories = New System.Collections.ArrayList

            For Each itmCategory In lstAdded.Items
                aryItemCategories.Add(itmCategory)
            Next
        End If
        cnnDatabaseConnection.Close()
    End Sub

    ''' <summary>
    ''' Prompts for a name and inserts it if no category has exactly that name. It returns a new
    ''' ListItem carrying the database id, or Nothing when the name is empty, Cancel is pressed or
    ''' the name already exists.
    ''' </summary>
    Public Function CreateCategory(ByVal itmCategory As Object) As Object
        Dim strCategory As String
        Dim cnnDatabaseConnection As OleDbConnection
        Dim cmdDatabaseCommand As OleDbCommand
        Dim drdDatabaseCommand As OleDbDataReader

        strCategory = InputBox(Common.LocalizationString(10637, "", False))

        ' InputBox returns an empty string both on Cancel and on an empty entry, so both cases
        ' show the same message.
        If strCategory = "" Then
            MsgBox(LocalizationString(10634, ""))
            Return Nothing
        Else
            cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDatabaseConnection.Open()

            'Check if category is unique
            cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
            ' The name is passed through Common.SecureSQL before being placed inside the quoted
            ' literal; the insert and the id lookup below do the same.
            cmdDatabaseCommand.CommandText = "SELECT intId FROM tblCategories WHERE nvcName = '" & Common.SecureSQL(strCategory) & "'"
            drdDatabaseCommand = cmdDatabaseCommand.ExecuteReader

            If Not drdDatabaseCommand.Read Then
                drdDatabaseCommand.Close()

                'Add the category
                cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
                cmdDatabaseCommand.CommandText = "INSERT INTO tblCategories (nvcName) VALUES ('" & Common.SecureSQL(strCategory) & "')"
                cmdDatabaseCommand.ExecuteNonQuery()

                'Find the new id
                cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
                ' The insert returns no id, so the new row is found again by its unique name.
                cmdDatabaseCommand.CommandText = "SELECT intId FROM tblCategories WHERE nvcName = '" & Common.SecureSQL(strCategory) & "'"
                drdDatabaseCommand = cmdDatabaseCommand.ExecuteReader

                'Create a new category
                If drdDatabaseCommand.Read Then
                    ' The id column value becomes the item's Item, which the other handlers
                    ' compare against row ids.
                    Dim itmNewCategory As New ListItem(strCategory, drdDatabaseCommand.GetValue(0))
                    drdDatabaseCommand.Close()
                    cnnDatabaseConnection.Close()
                    Return itmNewCategory
                End If
            Else
                drdDatabaseCommand.Close()
                MsgBox(LocalizationString(10549, ""))

                Return Nothing
            End If

            ' Reached only when the re-read finds no row. The function then ends without a Return
            ' and yields Nothing for its Object result.
            cnnDatabaseConnection.Close()
        End If
    End Function

    ''' <summary>
    ''' Prompts with the current name pre-filled and renames the row in place. It returns a fresh
    ''' ListItem with the same id and the new text, or Nothing on an empty entry or a clash.
    ''' </summary>
    Public Function EditCategory(ByVal itmCategory As Object) As Object
        Dim strCategory As String
        Dim cnnDatabaseConnection As OleDbConnection
        Dim cmdDatabaseCommand As OleDbCommand
        Dim drdDatabaseCommand As OleDbDataReader

        strCategory = InputBox(Common.LocalizationString(10637, "", False), , itmCategory.Text)

        If Not (strCategory = "") Then

            cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
            cnnDatabaseConnection.Open()

            'Check if category is unique
            cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
            ' OLE DB parameters are matched by position to each ? placeholder; the "@nvcName"
            ' label does not matter.
            cmdDatabaseCommand.CommandText = "SELECT intId FROM tblCategories WHERE nvcName = ?"
            cmdDatabaseCommand.Parameters.Add(New OleDbParameter("@nvcName", strCategory))
            drdDatabaseCommand = cmdDatabaseCommand.ExecuteReader

            ' Any existing row with the new name blocks the rename, including the category's own
            ' row. Confirming "Drama" unchanged is therefore refused with the duplicate-name
            ' message.
            If Not drdDatabaseCommand.Read() Then
                drdDatabaseCommand.Close()
                'Update the category
                cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
                ' The id comes from the late-bound Item of the passed object; only the name goes
                ' in as a parameter.
                cmdDatabaseCommand.CommandText = "UPDATE tblCategories SET nvcName = ?" & _
                    " WHERE intId = " & itmCategory.Item
                cmdDatabaseCommand.Parameters.Add(New OleDbParameter("@nvcName", strCategory))
                cmdDatabaseCommand.ExecuteNonQuery()

                cnnDatabaseConnection.Close()

                Return New ListItem(strCategory, itmCategory.Item)
            Else
                drdDatabaseCommand.Close()
                MsgBox(LocalizationString(10549, ""), MsgBoxStyle.Critical)

                cnnDatabaseConnection.Close()

                Return Nothing
            End If
        Else
            MsgBox(LocalizationString(10634, ""), MsgBoxStyle.Critical)

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Allows deletion only when no title other than the one being edited is linked to the category
    ''' through tblTitleCategory. Otherwise it lists those titles and returns False.
    ''' </summary>
    Public Function DeleteCategory(ByVal itmItem As Object) As Boolean
        Dim intTitle As Integer = 0
        Dim intCounter As Integer
        Dim cmdDatabaseCommand As OleDbCommand
        Dim cnnDatabaseConnection As OleDbConnection
        Dim drdDatabaseReader As OleDbDataReader
        Dim objResult As Object
        Dim strMovies As String
        Dim strTitles As String
        Dim itmTitle As ListItem

        If intTitleEditing > -1 Then
            itmTitle = cmbMovies.SelectedItem
            intTitle = itmTitle.Item
        End If

        cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnDatabaseConnection.Open()

        cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
        ' Excluding intTitle means a link held only by the title being edited does not block
        ' deletion. For a new title, intTitle is 0.
        cmdDatabaseCommand.CommandText = "SELECT nvcLocalTitle FROM tblTitles WHERE tblTitles.intId IN (SELECT intTitle FROM tblTitleCategory WHERE intCategory = " & itmItem.Item & " AND intTitle <> " & intTitle & ")"
        drdDatabaseReader = cmdDatabaseCommand.ExecuteReader

        intCounter = 0
        strMovies = ""

        objResult = Nothing

        strTitles = ""

        ' Builds a comma-separated list of the blocking titles, with a trailing comma removed
        ' below.
        While drdDatabaseReader.Read
            strTitles = strTitles & drdDatabaseReader.GetValue(0) & ","
        End While

        drdDatabaseReader.Close()

        If strTitles <> "" Then
            ' Drops the final comma, so "Alien,Heat," becomes "Alien,Heat".
            strTitles = Mid(strTitles, 1, Len(strTitles) - 1)

            MsgBox(LocalizationString(10552, "") & vbNewLine & vbNewLine & strTitles, MsgBoxStyle.Critical)
            cnnDatabaseConnection.Close()

            Return False
        End If

        cmdDatabaseCommand = cnnDatabaseConnection.CreateCommand
        ' Only the tblCategories row is removed here.
        cmdDatabaseCommand.CommandText = "DELETE FROM tblCategories WHERE intId = " & itmItem.Item
        cmdDatabaseCommand.ExecuteNonQuery()

        cnnDatabaseConnection.Close()

        Return True
    End Function

    ''' <summary>
    ''' Unlike the other list dialogs, disc items are edited inside a single list in the disc
    ''' dialog. On OK, that list's order and contents replace aryItemDiscs.
    ''' </summary>
    Private Sub btnDiscs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiscs.Click
        Dim frmAddRemoveList As frmAddRemoveDiscs
        Dim intTitle As Integer = 0
        Dim itmDisc As DiscListItem
        Dim lstAvailable As ListBox
        Dim cnnDatabaseConnection As OleDbConnection
        Dim itmTitle As ListItem

        If intTitleEditing > -1 Then
            itmTitle = cmbMovies.SelectedItem
            intTitle = itmTitle.Item
        End If

        cnnDatabaseConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetDatabasePath() & "belnebex.mdb;")
        cnnDatabaseConnection.Open()

        frmAddRemoveList = New frmAddRemoveDiscs

        lstAvailable = frmAddRemoveList.lstAvailable

        For Each itmDisc In aryItemDiscs
            lstAvailable.Items.Add(itmDisc)
        Next

        If frmAddRemoveList.ShowDialog(Me) = DialogResult.OK Then
            aryItemDiscs = New System.Collections.ArrayList

            For Each itmDisc In lstAvailable.Items
                aryItemDiscs.Add(itmDisc)
            Next
        End If

        ' The location label is refreshed after the dialog closes, on OK or Cancel alike.
        lblLocation.Text = LocationString()

        cnnDatabaseConnection.Close()
    End Sub

#End Region

#Region " Tools Menu "

    Private Sub mitOnlineTitles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitOnlineTitles.Click
        ' Delegates entirely to ImportFolders.
        ImportFolders()
    End Sub

    Private Sub mitDVDChangers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitDVDChangers.Click
        Dim frmChangers As frmConfigureChangers
        Dim lstChangers As ListBox
        Dim hkBelneBex, hkDVDChangers, hkChanger As RegistryKey
        Dim strKey, strType As String
        Dim strKeys() As String
        Dim intPort As Integer
        Dim itmChanger As ChangerListItem

        frmChangers = New frmConfigureChangers
        lstChangers = frmChangers.lstChangers

        'Add the existing changers
        hkBelneBex = Registry.CurrentUser
        ' Opened writable under HKEY_CURRENT_USER. It is Nothing when no changer was ever saved,
        ' and the dialog then starts empty.
        hkDVDChangers = hkBelneBex.OpenSubKey("Software\BelneBex\DVD Changers", True)

        If Not hkDVDChangers Is Nothing Then
            strKeys = hkDVDChangers.GetSubKeyNames
            For Each strKey In strKeys
                hkChanger = hkDVDChangers.OpenSubKey(strKey)

                'Get name/type
                strKey = strKey
                ' Each subkey name is a changer's name, with the type and COM port held as its
                ' values.
                strType = hkChanger.GetValue("Type")

                'Get data
                intPort = hkChanger.GetValue("COM")

                hkChanger.Close()

                'Insert Item
                itmChanger = New ChangerListItem(strKey, strType, intPort)
                lstChangers.Items.Add(itmChanger)
            Next
        End If

        'When pressing OK
        If frmChangers.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

            ' The changers key is created only on OK, so cancelling never writes to the registry.
            If hkDVDChangers Is Nothing Then
                hkBelneBex = hkBelneBex.OpenSubKey("Software\BelneBex", True)
                hkDVDChangers = hkBelneBex.CreateSubKey("DVD Changers")
                hkBelneBex.Close()
            End If

            'Delete existing ones
            For Each strKey In hkDVDChangers.GetSubKeyNames
                ' Every existing changer subkey is deleted and the list is written back from
                ' scratch, so removals in the dialog take effect.
                hkDVDChangers.DeleteSubKey(strKey)
            Next

            'Store new ones
            For Each itmChanger In lstChangers.Items
                ' CreateSubKey opens a key that already exists. Two list items with the same name
                ' therefore end as one subkey holding the later item's values.
                hkChanger = hkDVDChangers.CreateSubKey(itmChanger.Name)
                hkChanger.SetValue("Type", itmChanger.Type)
                hkChanger.SetValue("COM", itmChanger.Port)
                hkChanger.Close()
            Next
        End If

        ' Covers both the opened and the newly created key, and also the Cancel path.
        If Not hkDVDChangers Is Nothing Then
            hkDVDChangers.Close()
        End If
    End Sub

#End Region

End Class
