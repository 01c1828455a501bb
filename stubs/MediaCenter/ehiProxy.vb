' Stand-in for the Media Center interop assembly ehiProxy: guide objects, the recorder's
' requests and schedule items, and the resource manager that hands out the recorder.
Namespace ehiProxy

    ''' <summary>Recording item states as bits; ItemsWithState takes any Or-combination. Several names
    ''' stand for one state.</summary>
    <Flags()> Public Enum DVRSTATE
        DVRSTATE_SCHEDULED = 1 : rsScheduled = 1 : s_PENDING_OK = 1 : SCHED_ACTIVE = 1
        DVRSTATE_RECORDING = 16 : rsRecording = 16 : rsInProgress = 16 : s_RECORDING = 16 : Recording_DVRSTATE = 16 : SCHED_TUNERPENDING = 16
        Ending_DVRSTATE = 8
        DVRSTATE_SCHEDULED_TO_RECORD = 17
        DVRSTATE_RECORDED = 32
        DVRSTATE_ARCHIVED = 64
        s_COMPLETED = 96
        DVRSTATE_EXPIRED = 128
        DVRSTATE_FAILEDPARTIAL = 256
        ' Pending items that lost their tuner to an earlier request.
        DVRSTATE_CONFLICTED = 512 : rsConflicted = 512 : s_FAILED_PENDING_CONFLICTS = 512 : s_PENDING_ACTIVE = 512
        DVRSTATE_SKIPPED = 4096 : rsRecorded = 4096
    End Enum

    Public Enum MSEPG_RECORDINGSTATE
        MSEPGR_STATE_IN_PROGRESS = 16
        MSEPGR_STATE_ONDISK = 32
        MSEPGR_STATE_DELETED = 64
        MSEPGR_STATE_PARTIAL_ONDISK = 4096
    End Enum

    Public Enum MSEPGC_COMMONCATEGORIES
        MSEPGC_GENRE1_KIDS = 1
        MSEPGC_GENRE1_MOVIES = 2
        MSEPGC_GENRE1_SPORTS = 3
        MSEPGC_GENRE1_NEWS = 4
        MSEPGC_GENRE1_SHOW = 5
    End Enum

    Public Enum GUIDE_QUERY_TYPE
        TitleOnly = 5
        AllFields = 255
    End Enum

    <Flags()> Public Enum DAYOFWEEKMASK
        Sunday = 1 : Monday = 2 : Tuesday = 4 : Wednesday = 8 : Thursday = 16 : Friday = 32 : Saturday = 64
    End Enum

    Public Class Genre
        Public Property Id As Integer
        Public Property Name As String
        Public Property Parent As Genre
        Public Property SubGenres As Genre() = New Genre() {}
        Friend Category As Integer
    End Class

    Public Class Service
        Public Property Name As String
        Public Property CallSign As String
        Public Property Affiliation As String = ""
        Public Property Id As String
        Public Property Channel As Channel
    End Class

    Public Class Channel
        Public Property Number As Integer
        Public Property DefaultService As Service
        Public ReadOnly Property PrimaryService As Service
            Get
                Return DefaultService
            End Get
        End Property
        Friend Entries As New List(Of ScheduleEntry)

        ''' <summary>Entries overlapping startUtc..endUtc, in time order.</summary>
        Public Function ShowsAt(ByVal startUtc As Date, ByVal endUtc As Date) As ScheduleEntry()
            Return Entries.Where(Function(s) s.StartTime <= endUtc AndAlso s.EndTime > startUtc).ToArray()
        End Function
    End Class

    Public Class Program
        Public Property Id As String
        Public Property Title As String
        Public Property EpisodeTitle As String = ""
        Public Property Description As String = ""
        Public Property SeriesId As String = ""
        Public Property EpisodeId As String = ""
        Public Property IsGeneric As Boolean
        Public Property Language As String = "en"
        Public Property OriginalAirDate As Date
        Public Property Genres As Genre() = New Genre() {}
        Public Property RatingStrs As String() = New String() {}
        Public Property RatingReasonStrs As String() = New String() {}
        Public Property CreditStrs As String() = New String() {}
        Friend Entries As New List(Of ScheduleEntry)

        Public Function PartOfGenre(ByVal category As MSEPGC_COMMONCATEGORIES) As Boolean
            Return Genres.Any(Function(g) g.Parent IsNot Nothing AndAlso g.Parent.Category = category)
        End Function

        Public Function GetNextScheduleEntry() As ScheduleEntry
            Return Entries.Where(Function(s) s.StartTime > Date.UtcNow).OrderBy(Function(s) s.StartTime).FirstOrDefault()
        End Function
    End Class

    Public Class ScheduleEntry
        Public Property Id As String
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Program As Program
        Public Property Service As Service
        Public Property Channel As Channel
    End Class

    Public Interface IGuideQuery
    End Interface

    Public Interface IQueryEnumerator
        Function MoveNext() As Boolean
        ReadOnly Property Current As Object
    End Interface

    Public Interface IEhepgdat
        Sub Run(ByVal flags As Integer)
    End Interface

    Public Interface IRecordingDispatcher
        Sub GetRecordingML(ByRef rml As RecordingML, Optional ByVal flag As Boolean = False)
    End Interface

    Public Interface RecordingDispatcher
        Inherits IRecordingDispatcher
    End Interface

    Public Interface RecordingML
        Sub CompleteRollback()
        Function CreateManualRequest() As IManualRequest
        Function CreateOneTimeRequest() As IOneTimeRequest
        Function CreateSeriesRequest() As ISeriesRequest
        Function CreateWishListRequest() As IWishListRequest
        ReadOnly Property RecordingRequests As IRecordingRequests
        ReadOnly Property RecordingScheduleItems As IRecordingScheduleItems
        ReadOnly Property Recycler As Recycler
    End Interface

    Public Interface IRecordingRequests
        Function ItemWithID(ByVal id As Integer) As IRecordingRequest
    End Interface

    Public Interface IRecordingScheduleItemsIDs
        Inherits IEnumerable
        ReadOnly Property Count As Integer
    End Interface

    Public Interface IRecordingScheduleItems
        Function ItemsWithState(ByVal state As DVRSTATE) As IRecordingScheduleItemsIDs
        Function ItemWithID(ByVal id As Integer) As IRecordingScheduleItem
        Function ItemWithScheduleEntry(ByVal scheduleEntryId As String) As IRecordingScheduleItem
        Sub RemoveWithID(ByVal id As Integer)
        Sub RemoveAll()
    End Interface

    Public Interface IRecordingScheduleItem
        ReadOnly Property Id As Integer
        ReadOnly Property State As DVRSTATE
        ReadOnly Property Title As String
        ReadOnly Property EpisodeTitle As String
        ReadOnly Property Description As String
        ReadOnly Property StartTime As Date
        ReadOnly Property EndTime As Date
        ReadOnly Property CallSign As String
        ReadOnly Property ChannelNum As Integer
        ReadOnly Property ScheduleEntryID As String
        ReadOnly Property RecordingRequestID As Integer
        ReadOnly Property RecordingRequest As IRecordingRequest
        ReadOnly Property Conflicts As IRecordingScheduleItemsIDs
        ReadOnly Property HardPrePadding As Integer
        ReadOnly Property HardPostPadding As Integer
        ReadOnly Property FileName As String
        ReadOnly Property OriginalAir As Date
        ReadOnly Property Genre As String()
        ReadOnly Property RatingLevel As String()
        ReadOnly Property RatingReason As String()
        ReadOnly Property Credits As String()
    End Interface

    Public Interface IRecordingRequest
        ReadOnly Property Id As Integer
        ReadOnly Property Title As String
        ReadOnly Property ChannelNum As Integer
        Property Quality As Integer
        Property KeepUntil As Integer
        Property PrePadding As Integer
        Property PostPadding As Integer
        Property HardPrePadding As Integer
        Property HardPostPadding As Integer
        ReadOnly Property Programs As ICollection
        Function ScheduleRequest(ByRef isConflict As Boolean, ByRef conflictIds As Integer()) As Boolean
        Sub CommitRequest()
        Function RemoveRequest() As Boolean
        Function Clone() As IRecordingRequest
        Sub Update(ByVal newRequest As IRecordingRequest, ByRef isConflict As Boolean, ByRef conflictIds As Integer())
    End Interface

    Public Interface IOneTimeRequest
        Inherits IRecordingRequest
        Property ScheduleID As String
    End Interface

    Public Interface IRecurringRequest
        Inherits IRecordingRequest
    End Interface

    Public Interface ISeriesRequest
        Inherits IRecordingRequest
        Shadows Property Title As String
        Shadows Property ChannelNum As Integer
        Property SeriesId As String
        Property ServiceID As String
        Property ScheduleEntryID As String
        Property AllowedShowTypes As Integer
        Property AnyChannel As Boolean
        Property AnyTime As Boolean
        Property AnyLanguage As Boolean
        Property MaxEpisodes As Integer
        Property OncePerDay As Boolean
        Property IsRecurring As Boolean
        Property Guaranteed As Boolean
        Property PrototypicalStartTime As Long
        Property PrototypicalLanguage As String
    End Interface

    Public Interface IManualRequest
        Inherits IRecordingRequest
        Shadows Property Title As String
        Shadows Property ChannelNum As Integer
        Property ServiceID As String
        Property TitleTemplate As String
        Property TitleEmptyTemplate As String
        Property DescEmptyTemplate As String
        Property EpTitleEmptyTemplate As String
        Property EmptyTemplateLCID As String
        Property IsRecurring As Boolean
        Property Recurrence As DAYOFWEEKMASK
        Property MaxEpisodes As Integer
        Property AnyChannel As Boolean
        Property OncePerDay As Boolean
        Property AnyLanguage As Boolean
        Property CreationTime As Date
        Property PrototypicalLanguage As String
        Property ManualDuration As Integer
        Property ManualStartDate As Date
        Property ManualStartTime As Long
    End Interface

    Public Interface IWishListRequest
        Inherits IRecordingRequest
        Shadows Property Title As String
        Shadows Property ChannelNum As Integer
        Property ServiceID As String
        Property TitleTemplate As String
        Property Keywords As String
        Property CategoryName As String
        Property SubCategoryName As String
        Property ExactKeywordMatch As Boolean
        Property ScheduleLimit As Integer
        Property AllowedShowTypes As Integer
        Property AnyChannel As Boolean
        Property OncePerDay As Boolean
        Property AnyLanguage As Boolean
        Property CreationTime As Date
        Property PrototypicalLanguage As String
        ReadOnly Property TooManyScheduled As Boolean
    End Interface

    ''' <summary>Hands out the recorder and the guide loader.</summary>
    Public Class ResourceMgr
        Public Sub GetRecordingDispatcher(ByRef dispatcher As RecordingDispatcher)
            dispatcher = New Dispatcher()
        End Sub

        Public Sub GetEhepgdat(ByRef ehepgdat As IEhepgdat)
            ehepgdat = New GuideLoader()
        End Sub

        ''' <summary>Ends a recording in progress now.</summary>
        Public Sub StopRecording(ByVal scheduleItemId As Integer)
            Recorder.Instance.StopRecording(scheduleItemId)
        End Sub
    End Class

    Public Class ResourceMgrClass
        Inherits ResourceMgr
    End Class

    Friend Class Dispatcher
        Implements RecordingDispatcher
        Public Sub GetRecordingML(ByRef rml As RecordingML, Optional ByVal flag As Boolean = False) Implements IRecordingDispatcher.GetRecordingML
            rml = New RecorderHandle()
        End Sub
    End Class

    Friend Class GuideLoader
        Implements IEhepgdat
        ''' <summary>Reloads the guide data file, placing it relative to today again.</summary>
        Public Sub Run(ByVal flags As Integer) Implements IEhepgdat.Run
            Microsoft.Ehome.Epg.Guide.Reload()
        End Sub
    End Class

    ''' <summary>Disk space of the recordings folder.</summary>
    Public Class Recycler
        Public ReadOnly Property RecordingLocation As String
            Get
                Return Recorder.Instance.RecordingFolder
            End Get
        End Property

        Public ReadOnly Property Quota As Long
            Get
                Return Recorder.Instance.Quota
            End Get
        End Property

        Public Function UsedRecordingSpace(ByVal location As String) As Long
            If Not Directory.Exists(location) Then Return 0
            Return New DirectoryInfo(location).GetFiles().Sum(Function(f) f.Length)
        End Function

        ''' <summary>Deletes a recorded item and its file.</summary>
        Public Sub UserDelete(ByVal item As IRecordingScheduleItem)
            Recorder.Instance.DeleteRecording(item.Id)
        End Sub
    End Class

End Namespace
