' Stand-in for the image mounter program that belnebex starts (setting ImageMounter\Path, arguments from
' ParmsMount "-mount 0,"{0}"" and ParmsUnmount "-unmount 0"): ImageMounter.exe -mount N,IMAGE | -unmount N.
' Virtual drive N is the folder "driveN:" beside this program (named like a drive, so that a drive table line can
' name it as a DVD drive): -unmount N takes the disc out (the folder goes away), -mount N,IMAGE makes the ISO 9660
' image's files and folders appear in it. What it was asked and what it did are recorded in ImageMounter.log.
Module ImageMounter

    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Function Main(ByVal args() As String) As Integer
        Dim strLog As String = Path.Combine(Here, "ImageMounter.log")
        File.AppendAllText(strLog, String.Join(" ", args) & vbLf)
        Try
            Dim strDrive As String = Path.Combine(Here, "drive" & args(1).Split(","c)(0).Trim() & ":")
            If Directory.Exists(strDrive) Then Directory.Delete(strDrive, True)
            If args(0) = "-mount" Then
                Dim strImage As String = args(1).Substring(args(1).IndexOf(","c) + 1).Trim(""""c)
                Using img As FileStream = File.OpenRead(strImage)
                    Dim pvd(2047) As Byte
                    img.Position = 16 * 2048
                    img.Read(pvd, 0, 2048)
                    If pvd(0) <> 1 OrElse Encoding.ASCII.GetString(pvd, 1, 5) <> "CD001" Then Throw New InvalidDataException("not an ISO 9660 image: " & strImage)
                    Extract(img, BitConverter.ToInt32(pvd, 158), BitConverter.ToInt32(pvd, 166), strDrive)
                End Using
            End If
            File.AppendAllText(strLog, "ok " & strDrive & vbLf)
            Return 0
        Catch ex As Exception
            File.AppendAllText(strLog, "failed " & ex.Message & vbLf)
            Return 1
        End Try
    End Function

    ' A directory's records: length, extent (LBA) at 2, data length at 10, flags at 25 (2 = directory), name
    ' at 33; a record never crosses a sector, a zero length ends the sector's records.
    Private Sub Extract(ByVal img As FileStream, ByVal intExtent As Integer, ByVal intSize As Integer, ByVal strTarget As String)
        Directory.CreateDirectory(strTarget)
        Dim dir(intSize - 1) As Byte
        img.Position = intExtent * 2048L
        img.Read(dir, 0, intSize)
        Dim i As Integer = 0
        Do While i < intSize
            If dir(i) = 0 Then
                i = (i \ 2048 + 1) * 2048
                Continue Do
            End If
            Dim intNameLength As Integer = dir(i + 32)
            Dim strName As String = Encoding.ASCII.GetString(dir, i + 33, intNameLength).Split(";"c)(0).TrimEnd("."c)
            If intNameLength = 1 AndAlso dir(i + 33) <= 1 Then
                ' the "." and ".." records
            ElseIf (dir(i + 25) And 2) <> 0 Then
                Extract(img, BitConverter.ToInt32(dir, i + 2), BitConverter.ToInt32(dir, i + 10), Path.Combine(strTarget, strName))
            Else
                Dim data(BitConverter.ToInt32(dir, i + 10) - 1) As Byte
                img.Position = BitConverter.ToInt32(dir, i + 2) * 2048L
                img.Read(data, 0, data.Length)
                File.WriteAllBytes(Path.Combine(strTarget, strName), data)
            End If
            i += dir(i)
        Loop
    End Sub

End Module
