''' <summary>
''' Carries the outcome of an operation as a numeric code, a message and an optional attached
''' object; ToString yields only the message, so showing the object displays the text while the code
''' stays available for checks.
''' </summary>
Public Class ReturnEventDescription
    Private textValue As String
    Private itemValue As Integer
    Private itemObject As Object

    ''' <summary>
    ''' Element is left as Nothing when no object goes with the result.
    ''' </summary>
    Public Sub New(code As Integer, message As String, Optional element As Object = Nothing)
        Me.Message = message
        Me.Code = code
        Me.Element = element
    End Sub

    Public Property Message As String
        Get
            Return Me.textValue
        End Get
        Set(ByVal Value As String)
            Me.textValue = Value
        End Set
    End Property

    Public Property Code As Integer
        Get
            Return Me.itemValue
        End Get
        Set(ByVal Value As Integer)
            Me.itemValue = Value
        End Set
    End Property

    Public Property Element As Object
        Get
            Return Me.itemObject
        End Get
        Set(ByVal Value As Object)
            Me.itemObject = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.textValue
    End Function

End Class
