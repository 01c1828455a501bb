' Stand-in for a DVD-changer handler module in Modules\DVD Changers\ (the changer type the DVD Changers dialog
' offers), as belnebex calls it: HandlerName, LoadDisc(changer name, slot) (0 = loaded), LastError. The changer
' named is configured in HKCU Software\BelneBex\DVD Changers\<name> {Type, COM}. The hardware stands as folders:
' the changer on serial port COMn is the folder COMn under the folder named by the environment variable
' DVD_CHANGERS, its discs are its folders Slot1, Slot2, ... and its drive is its folder "Drive:" (named like a drive,
' so that a drive table line can name it as a DVD drive). LoadDisc puts a copy of the slot's disc into the drive, in
' place of the one there, and records each request in the changer's changer.log.
Public Class ChangerHandler

    Public ReadOnly Property HandlerName As String = "Sony DVP-CX777ES"

    Public Property LastError As String = ""

    Public Function LoadDisc(ByVal strChangerName As String, ByVal strSlot As String) As Integer
        Dim regChanger As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\BelneBex\DVD Changers\" & strChangerName)
        If regChanger Is Nothing Then Return Fail("Changer " & strChangerName & " is not configured.", 1)
        Dim strPort As String = Path.Combine(If(Environment.GetEnvironmentVariable("DVD_CHANGERS"), ""), "COM" & CStr(regChanger.GetValue("COM", "")))
        If Not Directory.Exists(strPort) Then Return Fail("No changer answers on " & Path.GetFileName(strPort) & ".", 2)
        File.AppendAllText(Path.Combine(strPort, "changer.log"), "LoadDisc " & strChangerName & " " & strSlot & vbLf)
        Dim strDisc As String = Path.Combine(strPort, "Slot" & strSlot)
        If Not Directory.Exists(strDisc) Then Return Fail("Slot " & strSlot & " of " & strChangerName & " is empty.", 3)
        Dim strDrive As String = Path.Combine(strPort, "Drive:")
        If Directory.Exists(strDrive) Then Directory.Delete(strDrive, True)
        For Each strFile As String In Directory.GetFiles(strDisc, "*", SearchOption.AllDirectories)
            Dim strTarget As String = strDrive & strFile.Substring(strDisc.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
            File.Copy(strFile, strTarget)
        Next
        Directory.CreateDirectory(strDrive)
        LastError = ""
        Return 0
    End Function

    Private Function Fail(ByVal strError As String, ByVal intCode As Integer) As Integer
        LastError = strError
        Return intCode
    End Function

End Class
