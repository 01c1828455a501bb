' Stand-in for the external video player that belnebex starts (setting ExternalPlayerPath, arguments from
' ExternalPlayerParms): Player.exe FILE. It records what it was asked in Player.log beside itself, then plays the
' file: reads it through, and for a playlist (.wpl, .asx: media/ref src; .m3u: one path a line) each entry. It
' records what it played and exits: 0 when everything was played, 1 when something could not be read.
Module Player

    Private ReadOnly Log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Player.log")

    Function Main(ByVal args() As String) As Integer
        File.AppendAllText(Log, "Play" & vbTab & String.Join(vbTab, args) & vbLf)
        If args.Length = 0 Then Return 1
        Return If(Play(args(args.Length - 1)), 0, 1)
    End Function

    Private Function Play(ByVal strFile As String) As Boolean
        If Not File.Exists(strFile) Then
            File.AppendAllText(Log, "Missing" & vbTab & strFile & vbLf)
            Return False
        End If
        Dim lngBytes As Long = 0
        Using s As FileStream = File.OpenRead(strFile)
            Dim buffer(65535) As Byte
            Dim n As Integer
            Do
                n = s.Read(buffer, 0, buffer.Length)
                lngBytes += n
            Loop While n > 0
        End Using
        File.AppendAllText(Log, "Played" & vbTab & strFile & vbTab & lngBytes & vbLf)
        Dim bolOk As Boolean = True
        Select Case Path.GetExtension(strFile).ToLowerInvariant()
            Case ".wpl", ".asx"
                Dim xmlList As New XmlDocument
                xmlList.Load(strFile)
                For Each nodEntry As XmlNode In xmlList.SelectNodes("//media/@src | //ref/@href")
                    bolOk = Play(nodEntry.Value) And bolOk
                Next
            Case ".m3u"
                For Each strLine As String In File.ReadAllLines(strFile)
                    If strLine.Trim() <> "" And Not strLine.StartsWith("#") Then bolOk = Play(strLine.Trim()) And bolOk
                Next
        End Select
        Return bolOk
    End Function

End Module
