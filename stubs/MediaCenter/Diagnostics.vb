' Stand-in for the Media Center settings and diagnostics assemblies: the recording defaults
' (MediaCenter.Video.VideoXP), and the recording event log (RecordingObjects, MCDiagnostics)
' filled by the recorder stand-in.
Namespace MediaCenter.Video.VideoXP
    Public Class GlobalSettings
        Public Shared Property RecordingKeepUntil As Integer = -1
        Public Shared Property RecordingQuality As Integer = 2
        Public Shared Property RecordingSoftPrePadding As Integer = 0
        Public Shared Property RecordingSoftPostPadding As Integer = 0
        Public Shared Property RecordingAllowedShowTypes As Integer = 0
        Public Shared Property RecordingMaxEpisodes As Integer = 0
        Public Shared Property RecordingSeriesOnAnyChannel As Boolean = False
        Public Shared Property RecordingSeriesAtAnyTime As Boolean = False
        Public Shared Property RecordingOncePerDay As Boolean = False
        Public Shared Property RecordingAnyLanguage As Boolean = True
    End Class
End Namespace

Namespace MCDiagnostics
    Public Class MCEventLogEntry
        Public Property Message As String
        Public Property TimeGenerated As Date
    End Class

    Public Class MCEventLogEntryCollection
        Private ReadOnly Items As List(Of MCEventLogEntry)

        Public Sub New(ByVal items As List(Of MCEventLogEntry))
            Me.Items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As MCEventLogEntry
            Get
                Return Items(index)
            End Get
        End Property
    End Class
End Namespace

Namespace RecordingObjects
    Public Class RecordingEventLogEntry
        Inherits MCDiagnostics.MCEventLogEntry
        Friend EventName As String
        Public Property Title As String
        Public Property SubTitle As String

        Public Function GetEventName() As String
            Return EventName
        End Function
    End Class

    ''' <summary>The recorder's log, oldest first.</summary>
    Public Class RecordingEventLog
        Public Shared ReadOnly Property Entries As MCDiagnostics.MCEventLogEntryCollection
            Get
                Return New MCDiagnostics.MCEventLogEntryCollection(Recorder.Instance.LogRecords().Select(Function(r) CType(New RecordingEventLogEntry With {
                    .EventName = r.EventName, .Title = r.Title, .SubTitle = r.SubTitle, .Message = r.Message, .TimeGenerated = r.Time}, MCDiagnostics.MCEventLogEntry)).ToList())
            End Get
        End Property

        Public Shared Sub Clear()
            Recorder.Instance.ClearLog()
        End Sub
    End Class
End Namespace
