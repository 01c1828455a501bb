''' <summary>
''' Declares delegate signatures for adding, creating, deleting, editing and filtering items passed
''' as Object. Deleting returns a Boolean, and filtering also takes a filter string and a ListBox.
''' </summary>
Public Delegate Function AddItemDelegate(ByVal itmItem As Object) As Object
Public Delegate Function CreateItemDelegate(ByVal itmItem As Object) As Object
Public Delegate Function DeleteItemDelegate(ByVal itmItem As Object) As Boolean
Public Delegate Function EditItemDelegate(ByVal itmItem As Object) As Object
Public Delegate Function FilterItemsDelegate(ByVal strFilter As String, ByVal lstList As System.Windows.Forms.ListBox) As Object
