' The example host of Collection: does the part of the Media Center HTML page that drives it, and no more. It creates
' Collection and calls the operations named on its command line, printing what each returns. Several operations run
' in one go, separated by ";" (getters read what earlier calls loaded): LoadTitle 3 ";" ItemTitle.
' "Wait OP ARGS" calls OP until it returns True, as the page's timer polls the add/update progress getters.
Module CollectionHost

    Function Main(ByVal args() As String) As Integer
        Dim objCollection As New BelneBex.Collection
        Dim lstCall As New List(Of String)
        For Each strArg As String In args.Concat({";"})
            If strArg <> ";" Then
                lstCall.Add(strArg)
            ElseIf lstCall.Count > 0 Then
                Dim bolWait As Boolean = lstCall(0) = "Wait"
                If bolWait Then lstCall.RemoveAt(0)
                Dim objResult As Object
                Try
                    Do
                        objResult = CallByName(objCollection, lstCall(0), CallType.Method, lstCall.Skip(1).ToArray())
                        If bolWait AndAlso Not CBool(objResult) Then Threading.Thread.Sleep(200)
                    Loop While bolWait AndAlso Not CBool(objResult)
                Catch ex As Exception
                    Console.Error.WriteLine(lstCall(0) & ": " & ex.ToString())
                    Return 1
                End Try
                Console.WriteLine(objResult)
                lstCall.Clear()
            End If
        Next
        Return 0
    End Function

End Module
