Public Class DiscListItem

    Private strLabel As String
    Private intLocation As Integer
    Private strLocation As String
    Private strSlot As String

    Public Sub New(ByVal Label As String, ByVal LocationType As Integer, ByVal Location As String, ByVal Slot As String)
        ' In VB, Nothing compares equal to "", so a missing or empty label becomes localized
        ' default text and the list never shows a blank entry.
        If Label = "" Then Label = LocalizationString(10583, "", False)
        strLabel = Label
        intLocation = LocationType
        strLocation = Location
        strSlot = Slot
    End Sub

    'Give the list item a visual name
    Public Property Label() As String
        Get
            Return strLabel
        End Get
        Set(ByVal Value As String)
            ' Only the constructor substitutes the default. A later empty value is stored as
            ' given.
            strLabel = Value
        End Set
    End Property

    'What type of location is this?
    Public Property LocationType() As Integer
        Get
            Return intLocation
        End Get
        Set(ByVal Value As Integer)
            intLocation = Value
        End Set
    End Property

    'The location. This a string since it could be a drive path like C:\, a virtual drive URL  smb://192.168.2.5/Movies
    'or a filename c:\movies\myhome.iso
    Public Property Location() As String
        Get
            Return strLocation
        End Get
        Set(ByVal Value As String)
            strLocation = Value
        End Set
    End Property

    'Assign a slot if you are using a jukebox. It is inserted by the loader....
    Public Property Slot() As String
        Get
            Return strSlot
        End Get
        Set(ByVal Value As String)
            strSlot = Value
        End Set
    End Property

    ''' <summary>
    ''' Lists by label only. Location type, location and slot are not shown.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return strLabel
    End Function

End Class
