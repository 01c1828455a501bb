Imports System.Net

' The web stand-in in the test process, on the given port (or the one already running there); the code's web requests
' go to it, as through the start script's proxy.
Friend Module WebStandInHost
    Friend Function StartWebStandIn(ByVal intPort As Integer, ByVal strData As String) As Boolean
        Dim server As New Threading.Thread(Sub()
                                               Try
                                                   WebStandIn.WebStandIn.Main({CStr(intPort), strData})
                                               Catch ex As Sockets.SocketException ' the port is taken: a stand-in already runs there
                                               End Try
                                           End Sub)
        server.IsBackground = True
        server.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & intPort & "/")
        ' as belnebex.exe.config: the code leaves its responses and cover downloads open
        ServicePointManager.DefaultConnectionLimit = 100
        Return WaitForListener(intPort)
    End Function

    Friend Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' Waits until something listens on the port (at most 5 s); False when nothing does.
    Friend Function WaitForListener(ByVal intPort As Integer) As Boolean
        For i As Integer = 1 To 50
            Try
                Using New Sockets.TcpClient("127.0.0.1", intPort)
                End Using
                Return True
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return False
    End Function
End Module
