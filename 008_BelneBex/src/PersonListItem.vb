''' <summary>
''' Holds one person entry for a list, with biographical text, a character role, an image with its
''' pixel size, and the provider name and id the data came from. It also carries a flag saying
''' whether that data is already loaded. The constructor sets every value, and the properties allow
''' each one to be replaced without any checks. The text a list shows comes from ToString, which
''' adds the character to the name when one is given.
''' </summary>
Public Class PersonListItem
   Private strName As String
   Private strBiography As String
   Private strCharacter As String
   Private strImageFile As String
   Private intImageWidth As Integer
   Private intImageHeight As Integer
   Private strDataProvider As String
   Private strDataProviderId As String
   Private bolDataLoaded As Boolean

   ''' <summary>
   ''' DataProvider and DataProviderId default to empty strings and DataLoaded defaults to True, so
   ''' a caller passing only the first six arguments gets an item marked as already loaded.
   ''' </summary>
   Public Sub New(ByVal Name As String, ByVal Biography As String, ByVal Character As String, ByVal ImageFile As String, ByVal ImageWidth As Integer, ByVal ImageHeight As Integer, Optional ByVal DataProvider As String = "", Optional ByVal DataProviderId As String = "", Optional ByVal DataLoaded As Boolean = True)
     strName = Name
     strBiography = Biography
     strCharacter = Character
     strImageFile = ImageFile
     intImageWidth = ImageWidth
     intImageHeight = ImageHeight
     strDataProvider = DataProvider
     strDataProviderId = DataProviderId
     bolDataLoaded = DataLoaded
   End Sub

   Public Property Name() As String
     Get
       Return strName
     End Get
     Set(ByVal Value As String)
       strName = Value
     End Set
   End Property
   Public Property Biography() As String
     Get
       Return strBiography
     End Get
     Set(ByVal Value As String)
       strBiography = Value
     End Set
   End Property
   Public Property Character() As String
     Get
       Return strCharacter
     End Get
     Set(ByVal Value As String)
       strCharacter = Value
     End Set
   End Property
   Public Property ImageFile() As String
     Get
       Return strImageFile
     End Get
     Set(ByVal Value As String)
       strImageFile = Value
     End Set
   End Property
   Public Property ImageWidth() As Integer
     Get
       Return intImageWidth
     End Get
     Set(ByVal Value As Integer)
       intImageWidth = Value
     End Set
   End Property
   Public Property ImageHeight() As Integer
     Get
       Return intImageHeight
     End Get
     Set(ByVal Value As Integer)
       intImageHeight = Value
     End Set
   End Property
   Public Property DataProvider() As String
     Get
       Return strDataProvider
     End Get
     Set(ByVal Value As String)
       strDataProvider = Value
     End Set
   End Property
   Public Property DataProviderId() As String
     Get
       Return strDataProviderId
     End Get
     Set(ByVal Value As String)
       strDataProviderId = Value
     End Set
   End Property
   Public Property DataLoaded() As Boolean
     Get
       Return bolDataLoaded
     End Get
     Set(ByVal Value As Boolean)
       bolDataLoaded = Value
     End Set
   End Property
   ''' <summary>
   ''' Returns the bare name rather than the ToString text, so code reading Item never sees the
   ''' character suffix.
   ''' </summary>
   Public ReadOnly Property Item As Object
     Get
       Return strName
     End Get
   End Property

   Public Overrides Function ToString() As String
     ' With name "A" and character "B" the result is "A (B)"; an empty character gives just "A",
     ' with no empty brackets.
     If strCharacter <> "" Then
       Return strName & " (" & strCharacter & ")"
     Else
       Return strName
     End If

   End Function

 End Class
