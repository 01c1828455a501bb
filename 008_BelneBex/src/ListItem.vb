''' <summary>
''' Pairs a display string with any object, so a list control can show the text while callers get
''' back the attached object; ToString returns only the text, which is what such controls show.
''' </summary>
Public Class ListItem
   Private textValue As String
   Private itemValue As Object

   Public Sub New(text As String, item As Object)
       Me.Text = text
       Me.Item = item
   End Sub

   Public Property Text As String
       Get
           Return Me.textValue
       End Get
       Set(ByVal Value As String)
           Me.textValue = Value
       End Set
   End Property

   Public Property Item As Object
       Get
           Return Me.itemValue
       End Get
       Set(ByVal Value As Object)
           Me.itemValue = Value
       End Set
   End Property

   Public Overrides Function ToString() As String
       Return Me.textValue
   End Function

 End Class
