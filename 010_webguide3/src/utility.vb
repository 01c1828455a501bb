Imports System.Xml

Public Class utility

    Public Shared Function GetString(ByRef application As System.Web.HttpApplicationState, ByVal key As String) As String
        Try
            Dim stringdoc As XmlDocument = application("strings")
            Dim node As XmlNode = stringdoc.SelectSingleNode("strings/string[@id='" & key & "']")
            If Not (node Is Nothing) Then
                Return node.InnerText
            Else
                Return "Unknown String"
            End If
        Catch ex As Exception
            Return "Unknown String"
        End Try
    End Function

    ' The Windows system folder; where the host has none (Mono gives ""), MCE_SYSTEM_FOLDER names it.
    Public Shared Function GetFolderPath(ByVal folder As Environment.SpecialFolder) As String
        Dim path As String = Environment.GetFolderPath(folder)
        If path = "" Then path = Environment.GetEnvironmentVariable("MCE_SYSTEM_FOLDER")
        Return path
    End Function

    Public Shared Function FormatTooltip(ByVal starttime As Date, ByVal endtime As Date, ByVal callsign As String, ByVal number As String) As String
        Dim tooltip As String = Format(starttime.ToLocalTime, "f") & " - " & Format(endtime.ToLocalTime, "t")
        If callsign <> "" Then
            tooltip = tooltip & " (" & callsign & ")"
        Else
            tooltip = tooltip & " (" & number & ")"
        End If
        Return tooltip
    End Function

    'CHECK WHETHER AN ADDRESS IS IN THE EXCLUDED LIST
    Public Shared Function isExcludedAddress(ByVal address As String) As Boolean
        Dim list As String = System.Configuration.ConfigurationSettings.AppSettings("exclude_ips")
        ' A missing exclude list or an empty client address never counts as excluded.
        If list Is Nothing OrElse address Is Nothing OrElse address = "" Then Return False
        ' Any run of characters other than hex digits, dots and colons separates entries. Commas,
        ' spaces and semicolons all work. Matching is exact and ignores case, with no ranges.
        For Each entry As String In System.Text.RegularExpressions.Regex.Split(list, "[^0-9A-Fa-f.:]+")
            If entry <> "" AndAlso String.Compare(entry, address, True) = 0 Then Return True
        Next
        Return False
    End Function

End Class
