' Stand-in for the Media Center recording request objects (one-time, series, manual, wish list).
' Each class implements exactly one of the request interfaces; the airings a request records
' come from the guide data.
Imports ehiProxy

<Serializable()> Friend MustInherit Class RequestBase
    Implements IRecordingRequest

    Public Committed As Boolean
    Public Excluded As New List(Of String)
    Public Property Id As Integer Implements IRecordingRequest.Id
    Public Property Title As String = "" Implements IRecordingRequest.Title
    Public Property ChannelNum As Integer Implements IRecordingRequest.ChannelNum
    Public Property Quality As Integer Implements IRecordingRequest.Quality
    Public Property KeepUntil As Integer Implements IRecordingRequest.KeepUntil
    Public Property PrePadding As Integer Implements IRecordingRequest.PrePadding
    Public Property PostPadding As Integer Implements IRecordingRequest.PostPadding
    Public Property HardPrePadding As Integer Implements IRecordingRequest.HardPrePadding
    Public Property HardPostPadding As Integer Implements IRecordingRequest.HardPostPadding

    ''' <summary>The guide airings this request records.</summary>
    Public MustOverride Function Airings() As IEnumerable(Of ScheduleEntry)

    Public Overridable ReadOnly Property SkipsRepeats As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Sub CopyFrom(ByVal edited As RequestBase)
        Quality = edited.Quality : KeepUntil = edited.KeepUntil
        PrePadding = edited.PrePadding : PostPadding = edited.PostPadding
        HardPrePadding = edited.HardPrePadding : HardPostPadding = edited.HardPostPadding
    End Sub

    Public ReadOnly Property Programs As ICollection Implements IRecordingRequest.Programs
        Get
            Return New ArrayList(Recorder.Instance.ItemsOf(Id).Select(Function(i) i.ScheduleEntryID).ToList())
        End Get
    End Property

    Public Function ScheduleRequest(ByRef isConflict As Boolean, ByRef conflictIds As Integer()) As Boolean Implements IRecordingRequest.ScheduleRequest
        Return Recorder.Instance.Schedule(Me, isConflict, conflictIds)
    End Function

    Public Sub CommitRequest() Implements IRecordingRequest.CommitRequest
        Recorder.Instance.Commit(Me)
    End Sub

    Public Function RemoveRequest() As Boolean Implements IRecordingRequest.RemoveRequest
        Return Recorder.Instance.RemoveRequest(Me)
    End Function

    Public Function Clone() As IRecordingRequest Implements IRecordingRequest.Clone
        Dim c As RequestBase = CType(MemberwiseClone(), RequestBase)
        c.Excluded = New List(Of String)(Excluded)
        Return c
    End Function

    Public Sub Update(ByVal newRequest As IRecordingRequest, ByRef isConflict As Boolean, ByRef conflictIds As Integer()) Implements IRecordingRequest.Update
        Recorder.Instance.Update(Me, CType(newRequest, RequestBase), isConflict, conflictIds)
    End Sub

    Protected Shared Function LocalTimeOfDay(ByVal utc As Date) As Long
        Return utc.ToLocalTime().TimeOfDay.Ticks
    End Function
End Class

<Serializable()> Friend Class OneTimeRequest
    Inherits RequestBase
    Implements IOneTimeRequest

    Public Property ScheduleID As String Implements IOneTimeRequest.ScheduleID

    Public Overrides Function Airings() As IEnumerable(Of ScheduleEntry)
        Dim e As ScheduleEntry = GuideData.Current.Entry(ScheduleID)
        If e Is Nothing Then Return New ScheduleEntry() {}
        Title = e.Program.Title : ChannelNum = e.Channel.Number
        Return New ScheduleEntry() {e}
    End Function
End Class

<Serializable()> Friend Class SeriesRequest
    Inherits RequestBase
    Implements ISeriesRequest

    Private Property SeriesTitle As String Implements ISeriesRequest.Title
        Get
            Return Title
        End Get
        Set(ByVal value As String)
            Title = value
        End Set
    End Property
    Private Property SeriesChannel As Integer Implements ISeriesRequest.ChannelNum
        Get
            Return ChannelNum
        End Get
        Set(ByVal value As Integer)
            ChannelNum = value
        End Set
    End Property
    Public Property SeriesId As String Implements ISeriesRequest.SeriesId
    Public Property ServiceID As String Implements ISeriesRequest.ServiceID
    Public Property ScheduleEntryID As String Implements ISeriesRequest.ScheduleEntryID
    Public Property AllowedShowTypes As Integer Implements ISeriesRequest.AllowedShowTypes
    Public Property AnyChannel As Boolean Implements ISeriesRequest.AnyChannel
    Public Property AnyTime As Boolean Implements ISeriesRequest.AnyTime
    Public Property AnyLanguage As Boolean Implements ISeriesRequest.AnyLanguage
    Public Property MaxEpisodes As Integer Implements ISeriesRequest.MaxEpisodes
    Public Property OncePerDay As Boolean Implements ISeriesRequest.OncePerDay
    Public Property IsRecurring As Boolean Implements ISeriesRequest.IsRecurring
    Public Property Guaranteed As Boolean Implements ISeriesRequest.Guaranteed
    Public Property PrototypicalStartTime As Long Implements ISeriesRequest.PrototypicalStartTime
    Public Property PrototypicalLanguage As String Implements ISeriesRequest.PrototypicalLanguage

    Public Overrides ReadOnly Property SkipsRepeats As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub CopyFrom(ByVal edited As RequestBase)
        MyBase.CopyFrom(edited)
        Dim s As SeriesRequest = CType(edited, SeriesRequest)
        AnyChannel = s.AnyChannel : MaxEpisodes = s.MaxEpisodes
    End Sub

    ''' <summary>Airings with the series title on its channel (or any) at its time of day (or any).</summary>
    Public Overrides Function Airings() As IEnumerable(Of ScheduleEntry)
        Dim found As IEnumerable(Of ScheduleEntry) = GuideData.Current.AllEntries.Where(Function(e) e.Program.Title = SeriesId _
            AndAlso (AnyChannel OrElse e.Channel.Number = ChannelNum) AndAlso (AnyTime OrElse LocalTimeOfDay(e.StartTime) = PrototypicalStartTime))
        If OncePerDay Then found = found.GroupBy(Function(e) e.StartTime.ToLocalTime().Date).Select(Function(g) g.First())
        Return found.ToList()
    End Function
End Class

<Serializable()> Friend Class ManualRequest
    Inherits RequestBase
    Implements IManualRequest

    Private Property ManualTitle As String Implements IManualRequest.Title
        Get
            Return Title
        End Get
        Set(ByVal value As String)
            Title = value
        End Set
    End Property
    Private Property ManualChannel As Integer Implements IManualRequest.ChannelNum
        Get
            Return ChannelNum
        End Get
        Set(ByVal value As Integer)
            ChannelNum = value
        End Set
    End Property
    Public Property ServiceID As String Implements IManualRequest.ServiceID
    Public Property TitleTemplate As String Implements IManualRequest.TitleTemplate
    Public Property TitleEmptyTemplate As String Implements IManualRequest.TitleEmptyTemplate
    Public Property DescEmptyTemplate As String Implements IManualRequest.DescEmptyTemplate
    Public Property EpTitleEmptyTemplate As String Implements IManualRequest.EpTitleEmptyTemplate
    Public Property EmptyTemplateLCID As String Implements IManualRequest.EmptyTemplateLCID
    Public Property IsRecurring As Boolean Implements IManualRequest.IsRecurring
    Public Property Recurrence As DAYOFWEEKMASK Implements IManualRequest.Recurrence
    Public Property MaxEpisodes As Integer Implements IManualRequest.MaxEpisodes
    Public Property AnyChannel As Boolean Implements IManualRequest.AnyChannel
    Public Property OncePerDay As Boolean Implements IManualRequest.OncePerDay
    Public Property AnyLanguage As Boolean Implements IManualRequest.AnyLanguage
    Public Property CreationTime As Date Implements IManualRequest.CreationTime
    Public Property PrototypicalLanguage As String Implements IManualRequest.PrototypicalLanguage
    Public Property ManualDuration As Integer Implements IManualRequest.ManualDuration
    Public Property ManualStartDate As Date Implements IManualRequest.ManualStartDate
    Public Property ManualStartTime As Long Implements IManualRequest.ManualStartTime

    ''' <summary>The given channel and time, once or on each day of the recurrence mask.</summary>
    Public Overrides Function Airings() As IEnumerable(Of ScheduleEntry)
        Dim g As GuideData = GuideData.Current
        Dim ch As Channel = g.ChannelByNumber(ChannelNum)
        Dim result As New List(Of ScheduleEntry)
        If ch Is Nothing OrElse ManualDuration <= 0 Then Return result
        Dim first As Date = Date.SpecifyKind(ManualStartDate.Date.AddTicks(ManualStartTime), DateTimeKind.Utc)
        For d As Integer = 0 To If(IsRecurring, 13, 0)
            Dim st As Date = first.AddDays(d)
            If IsRecurring AndAlso (Recurrence And CType(1 << CInt(st.ToLocalTime().DayOfWeek), DAYOFWEEKMASK)) = 0 Then Continue For
            Dim p As New Program With {.Id = "manual" & Id, .Title = If(Title <> "", String.Format(If(TitleTemplate, "{0}"), Title), TitleEmptyTemplate),
                .EpisodeTitle = String.Format(If(EpTitleEmptyTemplate, ""), ChannelNum, st.ToLocalTime().ToShortDateString()), .Description = If(DescEmptyTemplate, "")}
            ' The airing keeps the id of the guide entry starting then, so the guide shows the recording.
            Dim onAir As ScheduleEntry = ch.Entries.FirstOrDefault(Function(e) e.StartTime = st)
            result.Add(New ScheduleEntry With {.Id = If(onAir Is Nothing, "m" & Id & "-" & st.ToString("yyyyMMddHHmm"), onAir.Id),
                .StartTime = st, .EndTime = st.AddMinutes(ManualDuration), .Program = p, .Service = ch.DefaultService, .Channel = ch})
        Next
        Return result
    End Function
End Class

<Serializable()> Friend Class WishListRequest
    Inherits RequestBase
    Implements IWishListRequest

    Private Property WishTitle As String Implements IWishListRequest.Title
        Get
            Return Title
        End Get
        Set(ByVal value As String)
            Title = value
        End Set
    End Property
    Private Property WishChannel As Integer Implements IWishListRequest.ChannelNum
        Get
            Return ChannelNum
        End Get
        Set(ByVal value As Integer)
            ChannelNum = value
        End Set
    End Property
    Public Property ServiceID As String Implements IWishListRequest.ServiceID
    Public Property TitleTemplate As String Implements IWishListRequest.TitleTemplate
    Public Property Keywords As String = "" Implements IWishListRequest.Keywords
    Public Property CategoryName As String Implements IWishListRequest.CategoryName
    Public Property SubCategoryName As String Implements IWishListRequest.SubCategoryName
    Public Property ExactKeywordMatch As Boolean Implements IWishListRequest.ExactKeywordMatch
    Public Property ScheduleLimit As Integer Implements IWishListRequest.ScheduleLimit
    Public Property AllowedShowTypes As Integer Implements IWishListRequest.AllowedShowTypes
    Public Property AnyChannel As Boolean Implements IWishListRequest.AnyChannel
    Public Property OncePerDay As Boolean Implements IWishListRequest.OncePerDay
    Public Property AnyLanguage As Boolean Implements IWishListRequest.AnyLanguage
    Public Property CreationTime As Date Implements IWishListRequest.CreationTime
    Public Property PrototypicalLanguage As String Implements IWishListRequest.PrototypicalLanguage

    Public ReadOnly Property TooManyScheduled As Boolean Implements IWishListRequest.TooManyScheduled
        Get
            Return ScheduleLimit > 0 AndAlso Recorder.Instance.ItemsOf(Id).Count > ScheduleLimit
        End Get
    End Property

    ''' <summary>Airings whose title holds the keywords (or equals them for an exact match).</summary>
    Public Overrides Function Airings() As IEnumerable(Of ScheduleEntry)
        Return GuideData.Current.AllEntries.Where(Function(e) (AnyChannel OrElse e.Channel.Number = ChannelNum) AndAlso
            If(ExactKeywordMatch, String.Equals(e.Program.Title, Keywords, StringComparison.OrdinalIgnoreCase),
               e.Program.Title.IndexOf(Keywords, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
    End Function
End Class
