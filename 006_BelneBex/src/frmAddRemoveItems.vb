' A two-list picker dialog that moves entries between an available list (lstAvailable) and an
' added list (lstAdded), with optional create, edit, delete, filter and reorder actions. The
' caller sets the Allow flags, the Type string and the delegate properties before the form loads,
' and the Load handler reads them to hide controls, resize the lists and choose caption text.
' Moving, creating, editing, deleting and filtering go through the caller's delegates where they
' are set; the form itself only rearranges list entries. A shared flag in the two
' SelectedIndexChanged handlers makes selecting in one list clear the selection in the other.
Imports System.ComponentModel
Imports BelneBex.Common

Partial Public Class frmAddRemoveItems

#Region "Class variables"
    ''' <summary>
    ''' Compared against the exact literals "Genres", "Categories", "Series" and "Actors". Any other
    ''' value leaves the designer captions in place, except for OK and Cancel, and turns off the
    ''' series- and actor-specific behavior.
    ''' </summary>
    Private strDialogType As String = ""
    Private bolCanAdd As Boolean = False
    Private bolCanDelete As Boolean = False
    Private bolCanEdit As Boolean = False
    ''' <summary>
    ''' Filtering also changes how entries move. With it on, the available list is treated as a
    ''' search result: added entries stay in it, and removed entries are dropped instead of being
    ''' returned.
    ''' </summary>
    Private bolCanFilter As Boolean = False
    Private bolCanSort As Boolean = False
    Private aryAvailableItems As ArrayList
    Private aryAddedItems As ArrayList
    ''' <summary>
    ''' dlgAddItem may be left Nothing, and the entry itself is then moved. The create, edit, delete
    ''' and filter handlers invoke their delegates directly, so each must be set whenever its button
    ''' or the filter box is visible.
    ''' </summary>
    Private dlgAddItem As AddItemDelegate = Nothing
    Private dlgCreateItem As CreateItemDelegate = Nothing
    Private dlgEditItem As EditItemDelegate = Nothing
    Private dlgDeleteItem As DeleteItemDelegate = Nothing
    Private dlgFilterItems As FilterItemsDelegate = Nothing
    ''' <summary>
    ''' Filled only for the "Actors" type. It is shown when a filtered add finds a duplicate.
    ''' </summary>
    Private strAlreadyAddedMessage As String = ""
    ''' <summary>
    ''' Re-entrancy guard shared by the two SelectedIndexChanged handlers.
    ''' </summary>
    Private bolIgnoreSelect As Boolean = False
#End Region

    Public Sub New()
        MyBase.New()

        ' Visual styles are enabled before InitializeComponent creates the controls, so they are
        ' drawn with them.
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()

        'This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

#Region "Class properties"
    ' Other functions used to do the adding and deleting passed in
    ' by the calling code, and executed here as delegates
    Public Property AddItemFunction() As AddItemDelegate
        Get
            Return dlgAddItem
        End Get
        Set(ByVal Value As AddItemDelegate)
            dlgAddItem = Value
        End Set
    End Property
    Public Property CreateItemFunction() As CreateItemDelegate
        Get
            Return dlgCreateItem
        End Get
        Set(ByVal Value As CreateItemDelegate)
            dlgCreateItem = Value
        End Set
    End Property
    Public Property EditItemFunction() As EditItemDelegate
        Get
            Return dlgEditItem
        End Get
        Set(ByVal Value As EditItemDelegate)
            dlgEditItem = Value
        End Set
    End Property
    Public Property DeleteItemFunction() As DeleteItemDelegate
        Get
            Return dlgDeleteItem
        End Get
        Set(ByVal Value As DeleteItemDelegate)
            dlgDeleteItem = Value
        End Set
    End Property
    Public Property FilterItemsFunction() As FilterItemsDelegate
        Get
            Return dlgFilterItems
        End Get
        Set(ByVal Value As FilterItemsDelegate)
            dlgFilterItems = Value
        End Set
    End Property
    Public Property AvailableItems() As ArrayList
        Get
            Return aryAvailableItems
        End Get
        Set(ByVal Value As ArrayList)
            aryAvailableItems = Value
        End Set
    End Property
    Public Property AddedItems() As ArrayList
        Get
            Return aryAddedItems
        End Get
        Set(ByVal Value As ArrayList)
            aryAddedItems = Value
        End Set
    End Property
    Public WriteOnly Property Type() As String
        Set(ByVal Value As String)
            strDialogType = Value
        End Set
    End Property
    Public WriteOnly Property AllowAdding() As Boolean
        Set(ByVal Value As Boolean)
            bolCanAdd = Value
        End Set
    End Property
    Public WriteOnly Property AllowDelete() As Boolean
        Set(ByVal Value As Boolean)
            bolCanDelete = Value
        End Set
    End Property
    Public WriteOnly Property AllowEdit() As Boolean
        Set(ByVal Value As Boolean)
            bolCanEdit = Value
        End Set
    End Property
    Public WriteOnly Property AllowFiltering() As Boolean
        Set(ByVal Value As Boolean)
            bolCanFilter = Value
        End Set
    End Property
    Public WriteOnly Property AllowSorting() As Boolean
        Set(ByVal Value As Boolean)
            bolCanSort = Value
        End Set
    End Property
#End Region

#Region "Internal functions"
#Region "Localize the form"
    ''' <summary>
    ''' All the Allow flags, Type and the delegates must be assigned before the form is shown,
    ''' because they are read only here and in the event handlers.
    ''' </summary>
    Private Sub frmSeries_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        SetLocalizationStrings()

        ' Set buttons
        Me.CancelButton = btnCancel
        ' Assigning DialogResult to these buttons lets them close a modal ShowDialog call with
        ' that result, without a click handler.
        Me.CancelButton.DialogResult = DialogResult.Cancel

        Me.AcceptButton = btnOK
        Me.AcceptButton.DialogResult = DialogResult.OK

        ' Update based on delegates assigned to object
        If bolCanAdd = False Then
            Me.btnAddItem.Visible = False
        End If

        If bolCanEdit = False Then
            Me.btnEditItem.Visible = False
        End If

        If bolCanDelete = False Then
            Me.btnDeleteItem.Visible = False
        End If

        If bolCanFilter = False Then
            Me.lblFilterDescription.Visible = False
            Me.lblFilter.Visible = False
            Me.txtFilter.Visible = False
            ' With the filter controls hidden, the available list grows by 40 to fill the space
            ' they leave.
            Me.lstAvailable.Height = 303 + 40
        End If

        If bolCanSort = True Then
            Me.btnUp.Visible = True
            Me.btnDown.Visible = True
            ' The added list is 30 narrower when sorting is allowed, which makes room for the up
            ' and down buttons.
            Me.lstAdded.Width = 258
        Else
            Me.btnUp.Visible = False
            Me.btnDown.Visible = False
            Me.lstAdded.Width = 288
        End If

        If strDialogType = "Series" Then
            chkExcludeHolder.Visible = True
        Else
            chkExcludeHolder.Visible = False
        End If

        If lstAvailable.Items.Count > 0 Then
            lstAvailable.SelectedIndex = 0
        End If

        If lstAdded.Items.Count > 0 Then
            lstAdded.SelectedIndex = 0
            If strDialogType = "Series" Then
                ' ExcludeHolder is read late-bound from the first added entry, so series entries
                ' must expose that member.
                chkExcludeHolder.Checked = lstAdded.Items(0).ExcludeHolder
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the caption set for the dialog type. Only Categories and Actors caption the add, edit
    ''' and delete item buttons, and Actors also sets the duplicate message and the filter hint. OK
    ''' and Cancel are captioned for every type.
    ''' </summary>
    Private Sub SetLocalizationStrings()
        If strDialogType = "Genres" Then
            Me.Text = LocalizationString(10692, "", False)
            lblAvailable.Text = LocalizationString(10630, "", False) 'Available genres:
            lblAdded.Text = LocalizationString(10631, "", False) 'Added genres:
            btnAdd.Text = LocalizationString(10632, "", True)    'Add >>
            btnRemove.Text = LocalizationString(10633, "", True) '<< Remove
        ElseIf strDialogType = "Categories" Then
            Me.Text = LocalizationString(10693, "", False)
            lblAvailable.Text = LocalizationString(10615, "", False)
            lblAdded.Text = LocalizationString(10616, "", False)
            btnAdd.Text = LocalizationString(10617, "", True) 'Add >>
            btnRemove.Text = LocalizationString(10618, "", True) '<< Remove
            btnAddItem.Text = LocalizationString(10619, "", False) 'Add Item
            btnEditItem.Text = LocalizationString(10620, "", False) 'Edit Item
            btnDeleteItem.Text = LocalizationString(10621, "", False) 'Delete Item
        ElseIf strDialogType = "Series" Then
            Me.Text = LocalizationString(10694, "", False)
            lblAvailable.Text = LocalizationString(10626, "", False) 'Available series:
            lblAdded.Text = LocalizationString(10627, "", False) 'Added series:
            btnAdd.Text = LocalizationString(10628, "", True) 'Add >>
            btnRemove.Text = LocalizationString(10629, "", True) '<< Remove
            chkExcludeHolder.Text = LocalizationString(10701, "", True)
            chkExcludeHolder.Visible = True
        ElseIf strDialogType = "Actors" Then
            Me.Text = LocalizationString(10695, "", False)
            lblAvailable.Text = LocalizationString(10675, "", False) 'Available actors:
            lblAdded.Text = LocalizationString(10676, "", False) 'Added actors:
            btnAdd.Text = LocalizationString(10677, "", True) 'Add/Replace >>
            btnRemove.Text = LocalizationString(10678, "", True) '<< Remove
            btnAddItem.Text = LocalizationString(10679, "", False) 'Add Actor
            btnEditItem.Text = LocalizationString(10680, "", False) 'Edit Actor 
            btnDeleteItem.Text = LocalizationString(10681, "", False) 'Delete Actor
            strAlreadyAddedMessage = LocalizationString(10682, "", False) 'That actor has already been added.
            lblFilterDescription.Text = LocalizationString(10689, "", False) 'To see all actors, enter a few letters in the filter.
        End If

        btnCancel.Text = LocalizationString(10604, "", False)
        btnOK.Text = LocalizationString(10605, "", False)
    End Sub
#End Region

#Region "Control Methods"
    ''' <summary>
    ''' The main add path, also reached from btnAdd. With filtering on, it rejects an entry whose
    ''' late-bound Item equals that of any entry already added. When dlgAddItem is set, the
    ''' delegate's return value is what goes into the added list, so the caller can wrap or convert
    ''' the entry.
    ''' </summary>
    Private Sub lstAvailable_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstAvailable.DoubleClick
        Dim i As Object
        Dim bolAllowAdd As Boolean = True

        If lstAvailable.SelectedIndex = -1 Then
            Exit Sub
        End If

        If bolCanFilter = True Then
            Dim objTest As Object = lstAvailable.Items(lstAvailable.SelectedIndex)

            For Each i In lstAdded.Items
                If i.Item = objTest.Item Then
                    MsgBox(strAlreadyAddedMessage)
                    bolAllowAdd = False
                    Exit For
                End If
            Next
        End If

        If bolAllowAdd = True Then
            If dlgAddItem IsNot Nothing Then
                ' The available entry is read before the RemoveAt below, while SelectedIndex still
                ' points at it.
                Dim objItem As Object = dlgAddItem.Invoke(lstAvailable.Items(lstAvailable.SelectedIndex))
                lstAdded.Items.Add(objItem)
                If bolCanFilter = False Then
                    lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
                End If
            Else
                lstAdded.Items.Add(lstAvailable.Items(lstAvailable.SelectedIndex))
                lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
            End If

            ' Setting the available selection can clear the added selection through
            ' lstAvailable_SelectedIndexChanged. The check below then selects the first added
            ' entry, which in turn clears the available selection.
            If lstAvailable.Items.Count > 0 Then
                lstAvailable.SelectedIndex = 0
            End If

            If lstAdded.SelectedIndex = -1 Then
                lstAdded.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without filtering, the entry goes back to the end of the available list, not to its old
    ''' position. With filtering, it is simply dropped, because the filter rebuilds the available
    ''' list.
    ''' </summary>
    Private Sub lstAdded_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstAdded.DoubleClick
        If lstAdded.SelectedIndex = -1 Then
            Exit Sub
        End If

        If bolCanFilter = False Then
            lstAvailable.Items.Add(lstAdded.Items(lstAdded.SelectedIndex))
            lstAdded.Items.RemoveAt(lstAdded.SelectedIndex)
            If lstAvailable.SelectedIndex = -1 Then
                lstAvailable.SelectedIndex = 0
            End If
        Else
            lstAdded.Items.RemoveAt(lstAdded.SelectedIndex)
        End If

        If lstAdded.Items.Count > 0 Then
            lstAdded.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If lstAvailable.SelectedIndex <> -1 Then
            ' Nothing is passed for sender and e because the double-click handlers ignore both.
            lstAvailable_DoubleClick(Nothing, Nothing)
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
        If lstAdded.SelectedIndex <> -1 Then
            lstAdded_DoubleClick(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The create delegate is handed Nothing and returns a new entry, or Nothing to cancel. A new
    ''' entry is appended to the available list and selected.
    ''' </summary>
    Private Sub btnAddItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddItem.Click
        Dim objItem As Object

        objItem = dlgCreateItem.Invoke(objItem)

        If objItem IsNot Nothing Then
            lstAvailable.Items.Add(objItem)
            lstAvailable.SelectedItem = objItem
        End If
    End Sub

    ''' <summary>
    ''' The available selection is checked first. Because the selection handlers clear one list when
    ''' the other is selected, normally at most one branch applies.
    ''' </summary>
    Private Sub btnEditItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEditItem.Click
        Dim objItem As Object
        Dim intCurrentItem As Integer

        If lstAvailable.SelectedIndex > -1 Then
            objItem = Nothing
            ' Available list was selected, pass that item to the editor
            objItem = lstAvailable.Items(lstAvailable.SelectedIndex)

            If strDialogType = "Actors" Then
                ' For actors, only entries taken from the available list have their late-bound
                ' Character cleared before editing. Added entries keep theirs.
                objItem.Character = Nothing
            End If

            objItem = dlgEditItem.Invoke(objItem)


            If objItem IsNot Nothing Then

                ' Replace item at that index
                intCurrentItem = lstAvailable.SelectedIndex
                ' Insert-then-remove replaces the entry in place. For example, at index 2 the
                ' edited entry goes in at 2, the old one shifts to 3 and is removed. The index is
                ' then reselected because the removal disturbs the selection.
                lstAvailable.Items.Insert(intCurrentItem, objItem)
                lstAvailable.Items.RemoveAt(intCurrentItem + 1)
                lstAvailable.SelectedIndex = intCurrentItem
            End If
        ElseIf lstAdded.SelectedIndex > -1 Then
            objItem = Nothing


            ' Added list was selected, pass that item to the editor
            objItem = lstAdded.Items(lstAdded.SelectedIndex)
            objItem = dlgEditItem.Invoke(objItem)


            If objItem IsNot Nothing Then

                ' Replace item at that index
                intCurrentItem = lstAdded.SelectedIndex
                lstAdded.Items.Insert(intCurrentItem, objItem)
                lstAdded.Items.RemoveAt(intCurrentItem + 1)
                lstAdded.SelectedIndex = intCurrentItem
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes only from the available list, and only when the delegate returns True. A selection
    ''' in the added list is ignored.
    ''' </summary>
    Private Sub btnDeleteItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteItem.Click
        Dim objItem As Object

        If lstAvailable.SelectedIndex <> -1 Then
            ' Delete from the available list
            objItem = lstAvailable.Items(lstAvailable.SelectedIndex)

            If dlgDeleteItem.Invoke(objItem) = True Then
                lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)

                If lstAvailable.Items.Count > 0 Then
                    lstAvailable.SelectedIndex = 0
                End If
            End If
        End If
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFilter.TextChanged
        ' The delegate receives the ListBox itself and repopulates it directly. It runs on every
        ' keystroke, including when the box is cleared.
        dlgFilterItems.Invoke(txtFilter.Text, lstAvailable)
    End Sub

    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUp.Click
        'Moves the selected row up one
        Dim intCurrentCategory As Integer
        Dim objItemAbove As Object

        ' Index 0 is excluded because the top entry cannot move up.
        If lstAdded.SelectedIndex > 0 Then
            intCurrentCategory = lstAdded.SelectedIndex

            ' Get the current item
            objItemAbove = lstAdded.Items(intCurrentCategory)

            ' Insert a copy of the current one above the previous one
            lstAdded.Items.Insert(intCurrentCategory - 1, objItemAbove)
            ' Remove the old one now it's a duplicate
            lstAdded.Items.RemoveAt(intCurrentCategory + 1)
            ' Select the one that was moved up
            lstAdded.SelectedIndex = intCurrentCategory - 1
        End If
    End Sub

    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDown.Click
        'Moves the selected row down one
        Dim intCurrentCategory As Integer
        Dim objItem As Object

        ' The upper bound keeps the last entry in place. For example, with 4 entries, index 3 is
        ' refused.
        If lstAdded.SelectedIndex > -1 AndAlso lstAdded.SelectedIndex < lstAdded.Items.Count - 1 Then
            ' Save the item
            intCurrentCategory = lstAdded.SelectedIndex

            ' Get the current item
            objItem = lstAdded.Items(intCurrentCategory)

            ' Remove the current one
            lstAdded.Items.RemoveAt(intCurrentCategory)
            ' Insert it again one position lower
            lstAdded.Items.Insert(intCurrentCategory + 1, objItem)
            ' Select the one that was moved down
            lstAdded.SelectedIndex = intCurrentCategory + 1
        End If
    End Sub

    Private Sub lstAvailable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstAvailable.SelectedIndexChanged
        ' Clearing the other list raises that list's handler. That handler sees the flag set and
        ' skips clearing back, so the list just clicked keeps its selection and the two handlers
        ' do not bounce. The flag is reset on both paths.
        If bolIgnoreSelect = False Then
            bolIgnoreSelect = True
            lstAdded.SelectedIndex = -1
        End If
        bolIgnoreSelect = False
    End Sub

    Private Sub lstAdded_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstAdded.SelectedIndexChanged
        If bolIgnoreSelect = False Then
            bolIgnoreSelect = True
            lstAvailable.SelectedIndex = -1
        End If
        bolIgnoreSelect = False
    End Sub
#End Region
#End Region
End Class
