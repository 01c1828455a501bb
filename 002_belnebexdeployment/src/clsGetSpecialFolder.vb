''' <summary>
''' The path of a shell folder named by its CSIDL number (as SHGetSpecialFolderPath gives it): the
''' per-user or the all-users start-menu Programs folder.
''' </summary>
Public Class clsGetSpecialFolder

    Public Enum CSIDL
        PROGRAMS = &H2
        COMMON_PROGRAMS = &H17
    End Enum

    ''' <summary>
    ''' Where the runtime knows no such folder, it is the Windows layout under the (common) application data folder.
    ''' </summary>
    Public Shared Function GetSpecialFolder(ByVal Folder As CSIDL) As String
        Dim strPath As String
        If Folder = CSIDL.COMMON_PROGRAMS Then
            strPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
            If strPath = "" Then strPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs"
        Else
            strPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
            If strPath = "" Then strPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Windows\Start Menu\Programs"
        End If
        Return strPath
    End Function

End Class
