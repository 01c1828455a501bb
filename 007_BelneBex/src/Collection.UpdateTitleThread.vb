' Declares a private nested class of public fields: two status flags, a description, a provider
' object, an identifier and an integer id.
Partial Public Class Collection

#Region "Collection.dll - Class UpdateTitleThreadArguments"

    Private Partial Class UpdateTitleThreadArguments
        Public bolFinished As Boolean
        Public bolFailed As Boolean
        Public strProcessDescription As String
        Public objDataProvider As Object
        Public strIdentifier As String
        Public intTitleId As Integer
        ''' <summary>
        ''' Only the flags and description get starting values here, so objDataProvider and
        ''' strIdentifier stay Nothing and intTitleId stays 0 until set.
        ''' </summary>
        Public Sub New()
            bolFinished = False
            bolFailed = False
            strProcessDescription = ""
        End Sub
    End Class

#End Region

End Class
