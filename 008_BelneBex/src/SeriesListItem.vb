''' <summary>
''' Represents one series entry for a list, keeping display text, a title id and an exclude flag;
''' ToString returns only the text, so a list shows it while callers read the id and flag.
''' </summary>
Public Class SeriesListItem

    Private strText As String
    Private intTitleId As Object
    Private bolExcludeHolder As Boolean

    Public Sub New(ByVal Text As String, ByVal TitleId As Integer, ByVal ExcludeHolder As Boolean)
        Me.Text = Text
        Me.TitleId = TitleId
        Me.ExcludeHolder = ExcludeHolder
    End Sub

    Public Property Text() As String
        Get
            Return strText
        End Get
        Set(ByVal Value As String)
            strText = Value
        End Set
    End Property

    Public Property TitleId() As Integer
        Get
            ' The id is kept in an Object field and converted back here; the constructor always
            ' stores an Integer, so the conversion gives back the same number.
            Return CInt(intTitleId)
        End Get
        Set(ByVal Value As Integer)
            intTitleId = Value
        End Set
    End Property

    Public Property ExcludeHolder() As Boolean
        Get
            Return bolExcludeHolder
        End Get
        Set(ByVal Value As Boolean)
            bolExcludeHolder = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return strText
    End Function

End Class
