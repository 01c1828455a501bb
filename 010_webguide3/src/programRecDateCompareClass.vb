' Orders recording schedule items by ascending start time for any sort that accepts an IComparer,
' such as Array.Sort or ArrayList.Sort.
Imports System.Web
Public Class programRecDateCompareClass
    Implements IComparer

    Private response As HttpResponse
    Public Sub New(ByVal response As HttpResponse)
        Me.response = response
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            ' Gives a negative value when x starts earlier, positive when later, otherwise 0.
            Return DateTime.Compare(CType(x, ehiProxy.IRecordingScheduleItem).StartTime, CType(y, ehiProxy.IRecordingScheduleItem).StartTime)
        Catch ex As Exception

            ' Any exception, such as an argument that is not a recording schedule item, makes the
            ' pair compare as equal.
            Return 0
        End Try
    End Function

End Class
