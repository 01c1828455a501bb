Imports System
Imports System.IO
Imports System.Text

Public Class DVD

  ''' <summary>
  ''' Returns a number from 0 to 6 picked by the single byte at offset 35 of VIDEO_TS.IFO on the
  ''' given drive, for example 253 gives 2. It returns -1 when the byte matches none of the listed
  ''' values or when opening or reading the file throws.
  ''' </summary>
  Public Shared Function RegionCode(ByVal strSourceDrive As String) As Integer
    ' A three-character root such as "D:\" is cut to "D:" so the appended path does not get a
    ' doubled backslash.
    If Len(strSourceDrive) = 3 Then
      strSourceDrive = Left(strSourceDrive, 2)
    End If
    Dim strFileName As String = strSourceDrive + "\VIDEO_TS\VIDEO_TS.IFO"
    Try
      Dim fs As FileStream
      fs = New FileStream(strFileName, FileMode.Open, FileAccess.Read)
      Dim byteRegionMask As Byte()
      byteRegionMask = New Byte() {0}
      Try
        fs.Seek(35, SeekOrigin.Begin)
        ' On a file shorter than 36 bytes, Read gets nothing and the buffer keeps its initial 0,
        ' which maps to 0.
        fs.Read(byteRegionMask, 0, 1)
      Finally
        fs.Close()
      End Try
      Dim bit As Object = byteRegionMask.GetValue(0)
      If bit = 192 OrElse bit = 0 Then
        Return 0
      ElseIf (bit = 254) Then
        Return 1
      ElseIf (bit = 253) Then
        Return 2
      ElseIf (bit = 251) Then
        Return 3
      ElseIf (bit = 247) Then
        Return 4
      ElseIf (bit = 239) Then
        Return 5
      ElseIf (bit = 223) Then
        Return 6
      Else
        Return -1
      End If
    Catch err As Exception
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Returns the 32 bytes from offset 64 of the same file as ASCII text with outer spaces trimmed.
  ''' It returns an empty string if any step throws.
  ''' </summary>
  Public Shared Function ProviderId(ByVal strSourceDrive As String) As String
    If Len(strSourceDrive) = 3 Then
      strSourceDrive = Left(strSourceDrive, 2)
    End If
    Dim strFileName As String = strSourceDrive + "\VIDEO_TS\VIDEO_TS.IFO"
    Try
      Dim fs As FileStream
      fs = New FileStream(strFileName, FileMode.Open, FileAccess.Read)
      Dim byteLanguage As Byte()
      byteLanguage = New Byte(31) {}
      Try
        fs.Seek(64, SeekOrigin.Begin)
        fs.Read(byteLanguage, 0, 32)
      Finally
        fs.Close()
      End Try
      ' Trim removes only spaces, so zero bytes from a short read stay in the result.
      Return Trim(ASCIIEncoding.ASCII.GetString(byteLanguage))
    Catch err As Exception
      Return ""
    End Try
  End Function
End Class
