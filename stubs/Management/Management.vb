' Stand-in for System.Management (WMI), only the members belnebex and the web guide call (Mono's throw
' NotImplementedException): win32_logicaldisk answered from the drive table named by the environment variable
' DRIVE_TABLE, a text file with one drive a line: DeviceID|DriveType|VolumeName (blank lines and "#" lines skipped).
' A DeviceID is a folder that stands for the drive; for a CD/DVD drive (DriveType 5) it is the disc in it, and no
' folder means no disc. A relative DeviceID is taken from the table's folder, so every DeviceID is an absolute path
' and the paths the code builds from it (DeviceID & "\VIDEO_TS\...") work under MONO_IOMAP=all, which maps
' backslashes in absolute paths only. Size and FreeSpace are measured: a disc's Size is the total of its files and
' its FreeSpace 0; other drives give their file system's. A DeviceID matches with or without the "\" the code
' appends to make a drive root.

Namespace System.Management

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable
        Friend ReadOnly List As New List(Of PropertyData)

        Default Public ReadOnly Property Item(propertyName As String) As PropertyData
            Get
                Return List.Find(Function(p) String.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Private ReadOnly path As String
        Private props As PropertyDataCollection

        ' A path of the form win32_logicaldisk.deviceid="X"; it is looked up on first use.
        Public Sub New(path As String)
            Me.path = path
        End Sub

        Friend Sub New(props As PropertyDataCollection)
            Me.props = props
        End Sub

        Public Sub [Get]()
            Dim m = Regex.Match(path, "^(\w+)\.(\w+)=""(.*)""$")
            If Not m.Success Then Throw New ArgumentException("Invalid object path: " & path)
            Dim found = DriveTable.Query("SELECT * FROM " & m.Groups(1).Value & " WHERE " & m.Groups(2).Value & " = '" & m.Groups(3).Value & "'")
            If found.List.Count = 0 Then Throw New InvalidOperationException("Not found: " & path)
            props = found.List(0).props
        End Sub

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                If props Is Nothing Then [Get]()
                Return props
            End Get
        End Property

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ManagementObject)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class SelectQuery
        Friend ReadOnly QueryString As String

        Public Sub New(queryString As String)
            Me.QueryString = queryString
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As SelectQuery

        Public Sub New(query As SelectQuery)
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return DriveTable.Query(query.QueryString)
        End Function
    End Class

    Public Class ManagementClass
        Private ReadOnly className As String

        Public Sub New(path As String)
            className = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Return DriveTable.Query("SELECT * FROM " & className)
        End Function
    End Class

    Friend Module DriveTable

        ' WQL as the callers write it: SELECT a, b | * FROM win32_logicaldisk [WHERE p = v [OR p = v]...].
        Function Query(wql As String) As ManagementObjectCollection
            Dim m = Regex.Match(wql, "^\s*SELECT\s+(.+?)\s+FROM\s+win32_logicaldisk(?:\s+WHERE\s+(.+?))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("Invalid query: " & wql)
            Dim names = m.Groups(1).Value.Split(","c).Select(Function(n) n.Trim()).ToList()
            Dim result As New ManagementObjectCollection
            For Each drive In Drives()
                If m.Groups(2).Success AndAlso Not Regex.Split(m.Groups(2).Value, "\s+OR\s+", RegexOptions.IgnoreCase).Any(Function(c) Meets(drive, c)) Then Continue For
                Dim props As New PropertyDataCollection
                For Each p In drive
                    If names.Contains("*") OrElse names.Contains(p.Key, StringComparer.OrdinalIgnoreCase) Then props.List.Add(New PropertyData(p.Key, p.Value))
                Next
                result.List.Add(New ManagementObject(props))
            Next
            Return result
        End Function

        Private Function Meets(drive As Dictionary(Of String, Object), condition As String) As Boolean
            Dim m = Regex.Match(condition, "^\s*(\w+)\s*=\s*(?:'(.*)'|(\S+))\s*$")
            If Not m.Success OrElse Not drive.ContainsKey(m.Groups(1).Value) Then Throw New ArgumentException("Invalid condition: " & condition)
            Dim value = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            Return String.Equals(Convert.ToString(drive(m.Groups(1).Value)).TrimEnd("\"c, "/"c), value.TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Drives() As List(Of Dictionary(Of String, Object))
            Dim list As New List(Of Dictionary(Of String, Object))
            Dim table = Environment.GetEnvironmentVariable("DRIVE_TABLE")
            If String.IsNullOrEmpty(table) Then Return list
            For Each line In File.ReadAllLines(table)
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim f = line.Split("|"c)
                Dim id = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(table)), f(0).Trim())).TrimEnd("\"c, "/"c)
                Dim type = UInteger.Parse(f(1))
                Dim drive As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                    {"DeviceID", id}, {"Name", id}, {"DriveType", type}, {"VolumeName", Nothing}, {"Size", Nothing}, {"FreeSpace", Nothing}}
                If Directory.Exists(id) Then
                    drive("VolumeName") = If(f.Length > 2, f(2).Trim(), "")
                    If type = 5 Then
                        drive("Size") = CULng(New DirectoryInfo(id).GetFiles("*", SearchOption.AllDirectories).Sum(Function(x) x.Length))
                        drive("FreeSpace") = 0UL
                    Else
                        Dim fs As New DriveInfo(id)
                        drive("Size") = CULng(fs.TotalSize)
                        drive("FreeSpace") = CULng(fs.AvailableFreeSpace)
                    End If
                End If
                list.Add(drive)
            Next
            Return list
        End Function

    End Module

End Namespace
