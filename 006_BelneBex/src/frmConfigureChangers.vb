''' <summary>
''' Provides a dialog for editing a list of changer entries held as ChangerListItem objects in
''' lstChangers. Load fills the port combo with ports 1 to 9 and the type combo with one type, then
''' selects the first changer. Selecting a changer copies its name, type and port into the edit
''' fields, matching each ListItem by its Item value. Save validates the fields, writes them back
''' into the selected object and moves that object to the end of the list. Add appends a default
''' entry, and Remove deletes the selected one and clears the fields.
''' </summary>
Public Class frmConfigureChangers
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub
#Region "Form Events"
    Private Sub ConfigureChangers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLocalizationStrings()

        ' Setting CancelButton and AcceptButton lets Esc and Enter close the dialog with the
        ' matching DialogResult.
        Me.CancelButton = Me.btnCancel
        Me.CancelButton.DialogResult = DialogResult.Cancel

        Me.AcceptButton = Me.btnOK
        Me.AcceptButton.DialogResult = DialogResult.OK

        ' Each entry shows the localized prefix plus the number and stores the integer as its
        ' Item, which the selection and save handlers compare with the changer's Port.
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 1", 1))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 2", 2))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 3", 3))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 4", 4))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 5", 5))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 6", 6))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 7", 7))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 8", 8))
        cmbComPort.Items.Add(New ListItem(Common.LocalizationString(10635, "", False) & " 9", 9))

        ' Display text and stored value are the same string, which btnAdd_Click also uses as the
        ' default type.
        cmbType.Items.Add(New ListItem("Sony DVP-CX777ES", "Sony DVP-CX777ES"))

        ' Selecting index 0 raises SelectedIndexChanged, which fills the edit fields from the
        ' first changer.
        If lstChangers.Items.Count > 0 Then
            lstChangers.SelectedIndex = 0
        End If
    End Sub
#End Region

#Region "Methods"

    Private Sub SetLocalizationStrings()
        Me.Text = Common.LocalizationString(10691, "", False)
        lblAddedChangers.Text = Common.LocalizationString(10600, "", False)
        lblName.Text = Common.LocalizationString(10601, "", False)
        lblChangerType.Text = Common.LocalizationString(10602, "", False)
        lblComPort.Text = Common.LocalizationString(10603, "", False)
        btnCancel.Text = Common.LocalizationString(10604, "", False)
        btnOK.Text = Common.LocalizationString(10605, "", False)
        btnAdd.Text = Common.LocalizationString(10606, "", False)
        btnRemove.Text = Common.LocalizationString(10607, "", False)
        btnSave.Text = Common.LocalizationString(10608, "", False)
    End Sub

    ''' <summary>
    ''' Checks the type first, then the name, and shows a message only for the first failing check;
    ''' the port is not required.
    ''' </summary>
    Private Function SaveAllowed() As Boolean
        Dim allowed As Boolean = True

        If cmbType.SelectedIndex > -1 Then
            If txtName.Text <> "" Then
                Return True
            Else
                allowed = False
                MsgBox(Common.LocalizationString(10591, "", False))
            End If
        Else
            allowed = False
            MsgBox(Common.LocalizationString(10592, "", False))
        End If
        Return allowed
    End Function

#End Region

#Region "Event Handlers"
    Private Sub lstChangers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstChangers.SelectedIndexChanged
        Dim lstItem As ListItem

        If lstChangers.SelectedIndex > -1 Then
            'Set the fields to use the properties of the selected list item
            Dim changerItem As ChangerListItem = CType(lstChangers.Items(lstChangers.SelectedIndex), ChangerListItem)

            txtName.Text = changerItem.Name

            ' The loop never exits early, and when nothing matches the combo keeps its previous
            ' selection.
            For Each lstItem In cmbType.Items
                If lstItem.Item = changerItem.Type Then
                    cmbType.SelectedItem = lstItem
                End If
            Next

            For Each lstItem In cmbComPort.Items
                If lstItem.Item = changerItem.Port Then
                    cmbComPort.SelectedItem = lstItem
                End If
            Next

        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim lstItem As ListItem

        ' Because of AndAlso, SaveAllowed and its message boxes run only when a changer is
        ' selected.
        If lstChangers.SelectedIndex > -1 AndAlso SaveAllowed() Then
            Dim changerItem As ChangerListItem = CType(lstChangers.Items(lstChangers.SelectedIndex), ChangerListItem)

            changerItem.Name = txtName.Text

            lstItem = CType(cmbType.SelectedItem, ListItem)
            changerItem.Type = lstItem.Item

            lstItem = CType(cmbComPort.SelectedItem, ListItem)
            ' With no port selected, the changer keeps its old Port.
            If lstItem IsNot Nothing Then changerItem.Port = lstItem.Item

            ' Removing and re-adding the same object refreshes its displayed text but moves it to
            ' the end of the list; reselecting it refills the fields.
            lstChangers.Items.RemoveAt(lstChangers.SelectedIndex)
            lstChangers.Items.Add(changerItem)

            lstChangers.SelectedItem = changerItem
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lstChangers.SelectedIndex > -1 Then
            lstChangers.Items.RemoveAt(lstChangers.SelectedIndex)
        End If
        ' Fields are cleared before reselecting, so they stay blank when the list is now empty.
        txtName.Text = ""
        cmbType.SelectedIndex = -1
        cmbComPort.SelectedIndex = -1
        If lstChangers.Items.Count > 0 Then
            lstChangers.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' Count + 1 is added before the & joins it, so with two entries the name ends in " 3";
        ' after a removal, a new name can repeat an existing one.
        Dim changerItem As New ChangerListItem(Common.LocalizationString(10636, "", False) & " " & lstChangers.Items.Count + 1, "Sony DVP-CX777ES", 1)

        lstChangers.Items.Add(changerItem)
        lstChangers.SelectedItem = changerItem
    End Sub
#End Region

End Class
