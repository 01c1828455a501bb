' Provides a dialog for editing a list of discs, each a DiscListItem in lstAvailable with a label,
' location type, location and slot. Selecting a disc copies its fields into the editor controls.
' Before the switch, the disc shown until then, tracked by intCurrentSelection, is written back
' through SaveCurrentDisc, but only when SaveAllowed accepts the entered values. The location-type
' combo rearranges the editor: types 1 and 2 take a folder from a browser, 3 takes free text, and
' 4 takes a changer name read from the registry plus a slot. bolIgnoreChange and bolDoNotSave
' coordinate the handlers so that loading or re-adding a disc neither acts as a user change nor
' saves twice.
Imports System.IO
Imports Microsoft.Win32

Public Class frmAddRemoveDiscs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' While False, a location-type change only rearranges the layout; once True, the type handler
    ''' treats the change as the user's and resets txtLocation. The selection handler holds it False
    ''' while it loads a disc.
    ''' </summary>
    Private bolIgnoreChange As Boolean = False
    ''' <summary>
    ''' Set by SaveCurrentDisc after it has stored the editor values, so the next selection change
    ''' skips its own save; the selection handler clears it again.
    ''' </summary>
    Private bolDoNotSave As Boolean = False
    Private bolIgnoreAdd As Boolean = False
    ''' <summary>
    ''' Index of the disc the editor currently shows, or -1 when none; the selection handler saves
    ''' into this index before loading the new selection.
    ''' </summary>
    Private intCurrentSelection As Integer = -1


#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub frmAddRemoveDiscs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLocalizationStrings()
        ' Enter and Esc close the dialog with OK or Cancel; btnOK_Click still runs on a click, so
        ' the shown disc gets stored.
        Me.CancelButton = btnCancel
        Me.CancelButton.DialogResult = DialogResult.Cancel
        Me.AcceptButton = btnOK
        Me.AcceptButton.DialogResult = DialogResult.OK

        ' Only types 1, 3 and 4 are offered; the handlers also accept 2, which has no entry, so a
        ' disc stored with type 2 leaves this combo unselected.
        cmbLocationType.Items.Add(New ListItem(Common.LocalizationString(10622, "", False), 1))
        cmbLocationType.Items.Add(New ListItem(Common.LocalizationString(10624, "", False), 3))
        cmbLocationType.Items.Add(New ListItem(Common.LocalizationString(10625, "", False), 4))

        Dim objMachine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

        ' Each subkey name under this key becomes a changer entry whose text and value are both
        ' that name; a missing key leaves the changer list empty.
        Dim objBelneBexKey As Microsoft.Win32.RegistryKey = objMachine.OpenSubKey("Software\BelneBex\DVD Changers", True)

        If Not objBelneBexKey Is Nothing Then
            Dim strSubKey As String

            For Each strSubKey In objBelneBexKey.GetSubKeyNames
                Dim strCommonTypeName As Microsoft.Win32.RegistryKey = objBelneBexKey.OpenSubKey(strSubKey)
                Dim strDisplayName As String = strSubKey
                Dim lstChangerItem As ListItem = New ListItem(strDisplayName, strDisplayName)
                cmbChangers.Items.Add(lstChangerItem)
                If Not strCommonTypeName Is Nothing Then strCommonTypeName.Close()
            Next
            objBelneBexKey.Close()
        End If
        ' Selecting the first disc runs the selection handler, which fills the editor;
        ' intCurrentSelection is still -1, so nothing is saved.
        If lstAvailable.Items.Count > 0 Then
            lstAvailable.SelectedIndex = 0
        End If
        bolIgnoreChange = True
    End Sub
    Private Sub SetLocalizationStrings()
        Me.Text = Common.LocalizationString(10690, "", False)
        lblAvailable.Text = Common.LocalizationString(10609, "", False)
        lblName.Text = Common.LocalizationString(10601, "", False)
        lblLocationType.Text = Common.LocalizationString(10610, "", False)
        lblLocation.Text = Common.LocalizationString(10611, "", False)
        lblSlot.Text = Common.LocalizationString(10612, "", False)
        btnCancel.Text = Common.LocalizationString(10604, "", False)
        btnOK.Text = Common.LocalizationString(10605, "", False)
        btnAddItem.Text = Common.LocalizationString(10613, "", False)
        btnDeleteItem.Text = Common.LocalizationString(10614, "", False)
    End Sub

    Private Sub stAvailable_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstAvailable.SelectedIndexChanged
        If bolDoNotSave = False Then SaveCurrentDisc(intCurrentSelection)
        bolDoNotSave = False
        bolIgnoreChange = False
        txtName.Enabled = False
        cmbLocationType.Enabled = False
        txtLocation.Enabled = False
        btnEditLocation.Enabled = False

        If lstAvailable.SelectedIndex > -1 Then

            txtName.Enabled = True
            cmbLocationType.Enabled = True
            txtLocation.Enabled = True
            btnEditLocation.Enabled = True

            ' The editor shows this disc's stored values; type and changer are picked below by
            ' matching their values.
            Dim objDisc As DiscListItem = CType(lstAvailable.Items(lstAvailable.SelectedIndex), DiscListItem)

            txtName.Text = objDisc.Label
            txtLocation.Text = objDisc.Location

            Dim objLocationType As ListItem
            ' Clearing first makes the type handler run again even when the new disc has the same
            ' type, so the layout is rebuilt; with bolIgnoreChange False it leaves txtLocation
            ' alone.
            cmbLocationType.SelectedIndex = -1
            For Each objLocationType In cmbLocationType.Items
                If objLocationType.Item = objDisc.LocationType Then
                    cmbLocationType.SelectedItem = objLocationType
                End If
            Next

            ' For a changer disc, Location holds the changer name, matched against cmbChangers,
            ' and txtLocation shows the slot instead.
            If objDisc.LocationType = 4 Then
                Dim objChanger As ListItem
                cmbChangers.SelectedIndex = -1
                For Each objChanger In cmbChangers.Items
                    If objChanger.Item = objDisc.Location Then
                        cmbChangers.SelectedItem = objChanger
                    End If
                Next
                txtLocation.Text = objDisc.Slot
            End If

        End If

        ' Set after loading so the next change saves into this disc; bolIgnoreChange turns True
        ' only now, so later type changes count as the user's.
        intCurrentSelection = lstAvailable.SelectedIndex
        bolIgnoreChange = True

    End Sub

    Private Sub cmbLocationType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbLocationType.SelectedIndexChanged

        If cmbLocationType.SelectedIndex > -1 Then
            ' Assumes a disc is selected; the combo is enabled only while one is.
            Dim objDisc As DiscListItem = CType(lstAvailable.Items(lstAvailable.SelectedIndex), DiscListItem)
            Dim objLocation As ListItem = CType(cmbLocationType.SelectedItem, ListItem)


            lblSlot.Visible = False
            cmbChangers.Visible = False
            ' Each change starts from the default layout, with the changer combo and slot label
            ' hidden and txtLocation in the upper position.
            txtLocation.Location = New System.Drawing.Point(216, 104)

            Select Case objLocation.Item
                Case 1, 2
                    btnEditLocation.Visible = True
                    txtLocation.Width = 176
                    ' On a user change, keep the disc's stored path if it already had a folder
                    ' type, otherwise clear it, then open the folder browser.
                    If bolIgnoreChange = True Then
                        If objDisc.LocationType = 1 Or objDisc.LocationType = 2 Then
                            txtLocation.Text = objDisc.Location
                        Else
                            txtLocation.Text = ""
                        End If
                        btnEditLocation_Click(Nothing, Nothing)
                    End If
                Case 3
                    btnEditLocation.Visible = False
                    txtLocation.Width = 200
                    If bolIgnoreChange = True Then
                        If objDisc.LocationType = 3 Then
                            txtLocation.Text = objDisc.Location
                        Else
                            txtLocation.Text = ""
                        End If
                    End If
                Case 4
                    btnEditLocation.Visible = False
                    txtLocation.Width = 200
                    lblSlot.Visible = True
                    cmbChangers.Visible = True
                    cmbChangers.Location = New Point(216, 104)
                    ' The changer combo takes txtLocation's place and txtLocation moves down to
                    ' hold the slot.
                    txtLocation.Location = New Point(216, 144)
                    If bolIgnoreChange = True Then
                        If objDisc.LocationType = 4 Then
                            txtLocation.Text = objDisc.Slot
                        Else
                            txtLocation.Text = ""
                        End If
                    End If
            End Select
        Else
            btnEditLocation.Visible = True
            txtLocation.Width = 176
        End If


    End Sub

    ''' <summary>
    ''' Checks the editor's values, not the stored disc. Types 1 and 2 need an existing directory in
    ''' txtLocation, and type 4 needs a changer and a non-empty slot. Type 3, or no type selected,
    ''' always passes; type 4 with a changer but an empty slot returns False.
    ''' </summary>
    Private Function SaveAllowed() As Boolean
        Dim bolReturnValue As Boolean = True

        If cmbLocationType.SelectedIndex > -1 Then
            If cmbLocationType.SelectedItem.Item = 1 AndAlso Directory.Exists(txtLocation.Text) = False Then
                bolReturnValue = False
            End If
            If cmbLocationType.SelectedItem.Item = 2 AndAlso Directory.Exists(txtLocation.Text) = False Then
                bolReturnValue = False
            End If
            If cmbLocationType.SelectedItem.Item = 4 Then
                If cmbChangers.SelectedIndex > -1 Then
                    If txtLocation.Text = "" Then
                        bolReturnValue = False
                    End If
                Else
                    bolReturnValue = False
                End If
            End If
        End If
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Checks the selected disc's stored location rather than the editor; for types 1 and 2 a
    ''' missing directory shows a localized message and returns False.
    ''' </summary>
    Private Function MoveAllowed() As Boolean
        Dim bolReturnValue As Boolean = True

        If lstAvailable.SelectedIndex > -1 Then
            Dim objDisc As DiscListItem = lstAvailable.SelectedItem
            If objDisc.LocationType = 1 Then
                If Directory.Exists(objDisc.Location) = False Then
                    MsgBox(Common.LocalizationString(10589, "", False))
                    bolReturnValue = False
                End If
            End If
            If objDisc.LocationType = 2 Then
                If Directory.Exists(objDisc.Location) = False Then
                    MsgBox(Common.LocalizationString(10590, "", False))
                    bolReturnValue = False
                End If
            End If
        End If
        Return bolReturnValue
    End Function


    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btnDeleteItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteItem.Click
        ' Reset first, so the selection change caused by the removal does not save the editor into
        ' a shifted index.
        intCurrentSelection = -1
        If lstAvailable.SelectedIndex > -1 Then lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
        txtName.Text = ""
        cmbLocationType.SelectedIndex = -1
        txtLocation.Text = ""
        If lstAvailable.Items.Count > 0 Then
            lstAvailable.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnAddItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddItem.Click
        ' Stores the shown disc before the new one takes over the editor.
        SaveCurrentDisc(lstAvailable.SelectedIndex)
        bolIgnoreAdd = True
        ' New discs default to type 3 with empty location and slot, named with a localized word
        ' and the new count; with two discs listed, the number is 3.
        Dim objDisc As New DiscListItem(Common.LocalizationString(10584, "", False) & " " & (lstAvailable.Items.Count + 1), 3, "", "")
        lstAvailable.Items.Add(objDisc)
        lstAvailable.SelectedItem = objDisc
    End Sub

    Private Sub btnEditLocation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEditLocation.Click
        ' An empty box starts the browser at the last folder chosen, kept in user configuration as
        ' LastAddedPath; a cancelled browser leaves the text unchanged.
        If txtLocation.Text = "" Then
            fbdDialog.SelectedPath = Common.GetUserConfiguration("LastAddedPath", "", "")
        Else
            fbdDialog.SelectedPath = txtLocation.Text
        End If
        If fbdDialog.ShowDialog() = DialogResult.OK Then
            Common.SetUserConfiguration("LastAddedPath", fbdDialog.SelectedPath, "", True)
            txtLocation.Text = fbdDialog.SelectedPath
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Stores the shown disc before the dialog closes with OK; values that SaveAllowed rejects
        ' are not stored.
        SaveCurrentDisc(lstAvailable.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Does nothing for -1 or when SaveAllowed fails. For type 4, Location becomes the changer
    ''' name, which SaveAllowed has ensured is selected, and Slot takes the text box; for other
    ''' types Slot is emptied.
    ''' </summary>
    Private Sub SaveCurrentDisc(ByVal intSelectedItem As Integer)
        If intSelectedItem > -1 Then
            If SaveAllowed() = True Then
                Dim objItem As DiscListItem = CType(lstAvailable.Items(intSelectedItem), DiscListItem)
                objItem.Label = txtName.Text
                objItem.Location = txtLocation.Text
                objItem.Slot = ""
                Dim objLocation As ListItem = cmbLocationType.SelectedItem
                If Not objLocation Is Nothing Then objItem.LocationType = objLocation.Item
                If Not objLocation Is Nothing AndAlso objLocation.Item = 4 Then
                    objItem.Location = cmbChangers.SelectedItem.ToString
                    objItem.Slot = txtLocation.Text
                End If
                ' Set before the list changes so a selection handler run by this change skips
                ' saving; removing and re-adding moves the disc to the end of the list.
                bolDoNotSave = True
                lstAvailable.Items.RemoveAt(intSelectedItem)
                lstAvailable.Items.Add(objItem)
            End If
        End If
    End Sub


End Class
