' Stand-in for Windows Media Player's COM interop (WMPLib), only what belnebex calls: the CD/DVD drives and the
' name of the disc in one (its one playlist item's "Name"). The drives and the disc names (their VolumeName) come
' from the drive table of the System.Management stand-in (environment variable DRIVE_TABLE). A drive specifier
' names the drive whose DeviceID it is or, since the callers pass the first two characters of a drive root, the
' only CD/DVD drive whose DeviceID begins with it.

Namespace WMPLib

    Public Class WindowsMediaPlayerClass
        Public ReadOnly Property cdromCollection As New IWMPCdromCollection
    End Class

    Public Class IWMPCdromCollection
        ' Nothing when no CD/DVD drive answers to the specifier.
        Public Function getByDriveSpecifier(bstrDrive As String) As IWMPCdrom
            Dim drives = New ManagementObjectSearcher(New SelectQuery("SELECT DeviceID, VolumeName FROM win32_logicaldisk WHERE DriveType = 5")).Get().Cast(Of ManagementObject)().ToList()
            Dim named = drives.Where(Function(d) String.Equals(CStr(d("DeviceID")), bstrDrive.TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase)).ToList()
            If named.Count = 0 Then named = drives.Where(Function(d) CStr(d("DeviceID")).StartsWith(bstrDrive, StringComparison.OrdinalIgnoreCase)).ToList()
            Return If(named.Count = 1, New IWMPCdrom(CStr(named(0)("VolumeName"))), Nothing)
        End Function
    End Class

    Public Class IWMPCdrom
        ' Empty when the drive holds no disc.
        Public ReadOnly Property Playlist As New IWMPPlaylist

        Friend Sub New(discName As String)
            If discName IsNot Nothing Then Playlist.Items.Add(New IWMPMedia(discName))
        End Sub
    End Class

    Public Class IWMPPlaylist
        Friend ReadOnly Items As New List(Of IWMPMedia)

        Public ReadOnly Property Item(lIndex As Integer) As IWMPMedia
            Get
                Return Items(lIndex)
            End Get
        End Property
    End Class

    Public Class IWMPMedia
        Private ReadOnly name As String

        Friend Sub New(name As String)
            Me.name = name
        End Sub

        ' Only "Name" is known; any other attribute is "".
        Public Function getItemInfo(bstrItemName As String) As String
            Return If(String.Equals(bstrItemName, "Name", StringComparison.OrdinalIgnoreCase), name, "")
        End Function
    End Class

End Namespace
