' Stand-in for the Media Center recording service behind ehiProxy.RecordingML: it keeps the
' recording requests and their schedule items, gives each item a tuner or reports the items it
' conflicts with, records (writes a small file) once an item's time has passed, and keeps a log.
' State is kept in MCE_STATE_FOLDER (default: a folder in the temp directory).
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports ehiProxy

Friend Class Recorder
    Private Shared ReadOnly Gate As New Object
    Private Shared _instance As Recorder
    Private State As RecorderState

    Public Shared ReadOnly Property Instance As Recorder
        Get
            SyncLock Gate
                If _instance Is Nothing Then _instance = New Recorder()
                Return _instance
            End SyncLock
        End Get
    End Property

    Private Sub New()
        Directory.CreateDirectory(RecordingFolder)
        Try
            Using f As FileStream = File.OpenRead(StateFile)
                State = CType(New BinaryFormatter().Deserialize(f), RecorderState)
            End Using
        Catch ex As Exception
            State = New RecorderState()
        End Try
        If Not State.Seeded Then Seed()
        RegisterClient()
    End Sub

    Public Shared ReadOnly Property StateFolder As String
        Get
            Dim s As String = Environment.GetEnvironmentVariable("MCE_STATE_FOLDER")
            If String.IsNullOrEmpty(s) Then s = Path.Combine(Path.GetTempPath(), "mediacenter-state")
            Return s
        End Get
    End Property

    Private ReadOnly Property StateFile As String
        Get
            Return Path.Combine(StateFolder, "recorder.bin")
        End Get
    End Property

    ''' <summary>The Media Center's RecordPath (its Recording key); without one, recorded_tv in the state folder.</summary>
    Public ReadOnly Property RecordingFolder As String
        Get
            Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center\Service\Recording")
            Dim s As String = If(k Is Nothing, Nothing, CStr(k.GetValue("RecordPath")))
            Return If(String.IsNullOrEmpty(s), Path.Combine(StateFolder, "recorded_tv"), s)
        End Get
    End Property

    Public ReadOnly Property Quota As Long
        Get
            Return GuideData.Current.Quota
        End Get
    End Property

    ''' <summary>The EPG client registration the service writes at setup.</summary>
    Private Sub RegisterClient()
        Try
            Dim k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center\Service\EPG")
            If k.GetValue("clientid") Is Nothing Then
                Dim g As GuideData = GuideData.Current
                k.SetValue("clientid", Guid.NewGuid().ToString())
                k.SetValue("country", g.Country)
                k.SetValue("geoid", g.GeoId)
                k.SetValue("languageid", g.LanguageId)
            End If
            k.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Seed()
        For Each r As GuideData.RecordedSeed In GuideData.Current.Recorded
            Dim it As ScheduleItem = NewItem(r.Entry, 0)
            it.Committed = True
            State.Items.Add(it)
            Complete(it, r.Stream)
        Next
        State.Seeded = True
        Save()
    End Sub

    Public Sub Save()
        SyncLock Gate
            Directory.CreateDirectory(StateFolder)
            Using f As FileStream = File.Create(StateFile)
                Dim bf As New BinaryFormatter()
                bf.Serialize(f, State)
            End Using
        End SyncLock
    End Sub

    Private Function NewItem(ByVal e As ScheduleEntry, ByVal requestId As Integer) As ScheduleItem
        Dim it As New ScheduleItem()
        it.Id = State.NextItemId : State.NextItemId += 1
        it.RequestId = requestId
        it.ScheduleEntryID = e.Id
        it.ProgramId = e.Program.Id
        it.Title = e.Program.Title
        it.EpisodeTitle = e.Program.EpisodeTitle
        it.Description = e.Program.Description
        ' The recorder's item times include the request's padding (seconds; "5 before" is -300).
        Dim req As RequestBase = FindRequest(requestId)
        it.StartTime = e.StartTime.AddSeconds(If(req Is Nothing, 0, req.HardPrePadding))
        it.EndTime = e.EndTime.AddSeconds(If(req Is Nothing, 0, req.HardPostPadding))
        it.CallSign = e.Service.CallSign
        it.ChannelNum = e.Channel.Number
        it.OriginalAir = e.Program.OriginalAirDate
        it.Genre = e.Program.Genres.Select(Function(g) g.Parent.Name & "," & g.Name & ";").ToArray()
        it.RatingLevel = e.Program.RatingStrs
        it.RatingReason = e.Program.RatingReasonStrs
        it.Credits = e.Program.CreditStrs
        it.Key = e.Id
        Return it
    End Function

    ''' <summary>Marks an item recorded and writes its file (with a .wmv copy for streaming).</summary>
    Private Sub Complete(ByVal it As ScheduleItem, ByVal stream As Boolean)
        Directory.CreateDirectory(RecordingFolder)
        Dim name As String = New String(it.Title.Select(Function(c) If(Char.IsLetterOrDigit(c), Char.ToLower(c), "_"c)).ToArray())
        it.FileName = Path.Combine(RecordingFolder, name & "_" & it.StartTime.ToString("yyyyMMdd_HHmm") & "_" & it.Id & ".dvr-ms")
        ' The .dvr-ms file holds only one line of text, the title and episode title, and the .wmv
        ' written next to it for streaming holds one line too. A real Media Center recording file
        ' holds the recorded broadcast, so code that reads these files gets text, not video.
        File.WriteAllText(it.FileName, "Recording of " & it.Title & " " & it.EpisodeTitle & vbLf)
        If stream Then File.WriteAllText(Path.ChangeExtension(it.FileName, ".wmv"), "Stream of " & it.Title & vbLf)
        it.StateValue = DVRSTATE.DVRSTATE_RECORDED
        it.ConflictIds.Clear()
        AddLog("RecordingCompleted", it, "Recorded " & it.Title)
    End Sub

    Private Sub AddLog(ByVal eventName As String, ByVal it As ScheduleItem, ByVal message As String)
        State.Log.Add(New LogRecord With {.EventName = eventName, .Title = it.Title, .SubTitle = it.EpisodeTitle, .Message = message, .Time = Date.Now})
    End Sub

    Public Function LogRecords() As List(Of LogRecord)
        SyncLock Gate
            Return New List(Of LogRecord)(State.Log)
        End SyncLock
    End Function

    Public Sub ClearLog()
        SyncLock Gate
            State.Log.Clear()
            Save()
        End SyncLock
    End Sub

    Public Function FindRequest(ByVal id As Integer) As RequestBase
        SyncLock Gate
            Return State.Requests.FirstOrDefault(Function(r) r.Id = id)
        End SyncLock
    End Function

    Public Function FindItem(ByVal id As Integer) As ScheduleItem
        SyncLock Gate
            Refresh()
            Return State.Items.FirstOrDefault(Function(i) i.Id = id)
        End SyncLock
    End Function

    Public Function ItemsById(ByVal ids As Integer()) As List(Of ScheduleItem)
        SyncLock Gate
            Return State.Items.Where(Function(i) ids.Contains(i.Id)).ToList()
        End SyncLock
    End Function

    Public Function ItemForEntry(ByVal entryId As String) As ScheduleItem
        SyncLock Gate
            Refresh()
            ' A committed item wins over a pending one for the same airing.
            Return State.Items.Where(Function(i) i.ScheduleEntryID = entryId AndAlso i.StateValue <> DVRSTATE.DVRSTATE_ARCHIVED).OrderByDescending(Function(i) i.Committed).FirstOrDefault()
        End SyncLock
    End Function

    Public Function ItemsWithState(ByVal mask As DVRSTATE) As List(Of ScheduleItem)
        SyncLock Gate
            Refresh()
            Return State.Items.Where(Function(i) i.Committed AndAlso (i.StateValue And mask) <> 0).ToList()
        End SyncLock
    End Function

    Public Function ItemsOf(ByVal requestId As Integer) As List(Of ScheduleItem)
        SyncLock Gate
            Return State.Items.Where(Function(i) i.RequestId = requestId).ToList()
        End SyncLock
    End Function

    ''' <summary>Adds a request (still uncommitted), builds its items and reports its conflicts.</summary>
    Public Function Schedule(ByVal req As RequestBase, ByRef isConflict As Boolean, ByRef conflictIds As Integer()) As Boolean
        SyncLock Gate
            If Not State.Requests.Contains(req) Then
                req.Id = State.NextRequestId : State.NextRequestId += 1
                State.Requests.Add(req)
            End If
            Refresh()
            Dim mine As List(Of ScheduleItem) = ItemsOf(req.Id)
            Dim conflicted As List(Of ScheduleItem) = mine.Where(Function(i) i.StateValue = DVRSTATE.DVRSTATE_CONFLICTED).ToList()
            isConflict = conflicted.Count > 0
            conflictIds = conflicted.SelectMany(Function(i) i.ConflictIds).Distinct().ToArray()
            Return mine.Count > 0
        End SyncLock
    End Function

    Public Sub Commit(ByVal req As RequestBase)
        SyncLock Gate
            req.Committed = True
            For Each it As ScheduleItem In ItemsOf(req.Id)
                it.Committed = True
            Next
            Save()
        End SyncLock
    End Sub

    ''' <summary>Drops every request and item not yet committed.</summary>
    Public Sub Rollback()
        SyncLock Gate
            State.Requests.RemoveAll(Function(r) Not r.Committed)
            State.Items.RemoveAll(Function(i) Not i.Committed)
            Refresh()
        End SyncLock
    End Sub

    Public Function RemoveRequest(ByVal req As RequestBase) As Boolean
        SyncLock Gate
            If Not State.Requests.Remove(req) Then Return False
            State.Items.RemoveAll(Function(i) i.RequestId = req.Id AndAlso i.StateValue <> DVRSTATE.DVRSTATE_RECORDED)
            State.Log.Add(New LogRecord With {.EventName = If(TypeOf req Is SeriesRequest, "DeletedSeriesRequest", "DeletedOneTimeRequest"), .Title = req.Title, .SubTitle = "", .Message = "Request removed", .Time = Date.Now})
            Refresh()
            Save()
            Return True
        End SyncLock
    End Function

    ''' <summary>Applies the settings of an edited copy to a request and schedules it again.</summary>
    Public Sub Update(ByVal req As RequestBase, ByVal edited As RequestBase, ByRef isConflict As Boolean, ByRef conflictIds As Integer())
        SyncLock Gate
            req.CopyFrom(edited)
            State.Items.RemoveAll(Function(i) i.RequestId = req.Id AndAlso (i.StateValue And (DVRSTATE.DVRSTATE_SCHEDULED Or DVRSTATE.DVRSTATE_CONFLICTED Or DVRSTATE.DVRSTATE_SKIPPED)) <> 0)
            Schedule(req, isConflict, conflictIds)
        End SyncLock
    End Sub

    ''' <summary>Cancels one item; a request that would make it again skips that airing from now on.</summary>
    Public Sub RemoveItem(ByVal id As Integer)
        SyncLock Gate
            Dim it As ScheduleItem = State.Items.FirstOrDefault(Function(i) i.Id = id)
            If it Is Nothing Then Return
            State.Items.Remove(it)
            Dim req As RequestBase = FindRequest(it.RequestId)
            If req IsNot Nothing Then req.Excluded.Add(it.Key)
            AddLog("CanceledInstance", it, "Canceled " & it.Title)
            Refresh()
            Save()
        End SyncLock
    End Sub

    ''' <summary>Clears the schedule: every request and every item not recorded.</summary>
    Public Sub RemoveAll()
        SyncLock Gate
            State.Requests.Clear()
            State.Items.RemoveAll(Function(i) i.StateValue <> DVRSTATE.DVRSTATE_RECORDED)
            Save()
        End SyncLock
    End Sub

    Public Sub StopRecording(ByVal id As Integer)
        SyncLock Gate
            Dim it As ScheduleItem = State.Items.FirstOrDefault(Function(i) i.Id = id)
            If it Is Nothing OrElse it.StateValue <> DVRSTATE.DVRSTATE_RECORDING Then Return
            it.EndTime = Date.UtcNow
            Complete(it, False)
            Save()
        End SyncLock
    End Sub

    Public Sub DeleteRecording(ByVal id As Integer)
        SyncLock Gate
            Dim it As ScheduleItem = State.Items.FirstOrDefault(Function(i) i.Id = id)
            If it Is Nothing Then Return
            If it.FileName <> "" Then
                File.Delete(it.FileName)
                File.Delete(Path.ChangeExtension(it.FileName, ".wmv"))
            End If
            State.Items.Remove(it)
            AddLog("DeletedRecording", it, "Deleted " & it.Title)
            Save()
        End SyncLock
    End Sub

    ''' <summary>Builds missing items from the requests and works out every item's state at this time.</summary>
    Private Sub Refresh()
        Dim now As Date = Date.UtcNow
        Dim changed As Boolean = False
        For Each req As RequestBase In State.Requests.OrderBy(Function(r) r.Id)
            For Each e As ScheduleEntry In req.Airings()
                If e.EndTime > now AndAlso Not req.Excluded.Contains(e.Id) AndAlso Not State.Items.Any(Function(i) i.RequestId = req.Id AndAlso i.Key = e.Id) Then
                    Dim it As ScheduleItem = NewItem(e, req.Id)
                    it.Committed = req.Committed
                    State.Items.Add(it)
                End If
            Next
        Next
        Dim tuners As Integer = GuideData.Current.Tuners
        Dim accepted As New List(Of ScheduleItem)
        For Each it As ScheduleItem In State.Items.OrderBy(Function(i) i.RequestId).ThenBy(Function(i) i.StartTime)
            If it.StateValue = DVRSTATE.DVRSTATE_RECORDED OrElse it.StateValue = DVRSTATE.DVRSTATE_EXPIRED Then Continue For
            Dim req As RequestBase = FindRequest(it.RequestId)
            it.ConflictIds.Clear()
            If req IsNot Nothing AndAlso req.SkipsRepeats AndAlso State.Items.Any(Function(o) o IsNot it AndAlso o.RequestId = it.RequestId AndAlso o.ProgramId = it.ProgramId AndAlso (o.StateValue = DVRSTATE.DVRSTATE_RECORDED OrElse (accepted.Contains(o) AndAlso o.StartTime < it.StartTime))) Then
                it.StateValue = DVRSTATE.DVRSTATE_SKIPPED
                Continue For
            End If
            Dim overlapping As List(Of ScheduleItem) = accepted.Where(Function(o) o.StartTime < it.EndTime AndAlso it.StartTime < o.EndTime).ToList()
            If overlapping.Count >= tuners Then
                it.StateValue = If(it.EndTime <= now, DVRSTATE.DVRSTATE_EXPIRED, DVRSTATE.DVRSTATE_CONFLICTED)
                it.ConflictIds.AddRange(overlapping.Select(Function(o) o.Id))
            ElseIf it.EndTime <= now Then
                If it.Committed Then
                    Complete(it, False)
                    changed = True
                End If
            Else
                accepted.Add(it)
                it.StateValue = If(it.StartTime <= now, DVRSTATE.DVRSTATE_RECORDING, DVRSTATE.DVRSTATE_SCHEDULED)
            End If
        Next
        If changed Then Save()
    End Sub
End Class

<Serializable()> Friend Class RecorderState
    Public NextItemId As Integer = 1
    Public NextRequestId As Integer = 1
    Public Requests As New List(Of RequestBase)
    Public Items As New List(Of ScheduleItem)
    Public Log As New List(Of LogRecord)
    Public Seeded As Boolean
End Class

<Serializable()> Friend Class LogRecord
    Public EventName As String
    Public Title As String
    Public SubTitle As String
    Public Message As String
    Public Time As Date
End Class

''' <summary>One airing a request records.</summary>
<Serializable()> Friend Class ScheduleItem
    Implements IRecordingScheduleItem

    Public Key As String
    Public ProgramId As String
    Public Committed As Boolean
    Public StateValue As DVRSTATE = DVRSTATE.DVRSTATE_SCHEDULED
    Public ConflictIds As New List(Of Integer)
    Public Property Id As Integer Implements IRecordingScheduleItem.Id
    Public Property RequestId As Integer
    Public Property Title As String Implements IRecordingScheduleItem.Title
    Public Property EpisodeTitle As String Implements IRecordingScheduleItem.EpisodeTitle
    Public Property Description As String Implements IRecordingScheduleItem.Description
    Public Property StartTime As Date Implements IRecordingScheduleItem.StartTime
    Public Property EndTime As Date Implements IRecordingScheduleItem.EndTime
    Public Property CallSign As String Implements IRecordingScheduleItem.CallSign
    Public Property ChannelNum As Integer Implements IRecordingScheduleItem.ChannelNum
    Public Property ScheduleEntryID As String Implements IRecordingScheduleItem.ScheduleEntryID
    Public Property FileName As String = "" Implements IRecordingScheduleItem.FileName
    Public Property OriginalAir As Date Implements IRecordingScheduleItem.OriginalAir
    Public Property Genre As String() Implements IRecordingScheduleItem.Genre
    Public Property RatingLevel As String() Implements IRecordingScheduleItem.RatingLevel
    Public Property RatingReason As String() Implements IRecordingScheduleItem.RatingReason
    Public Property Credits As String() Implements IRecordingScheduleItem.Credits

    Public ReadOnly Property State As DVRSTATE Implements IRecordingScheduleItem.State
        Get
            Return StateValue
        End Get
    End Property

    Public ReadOnly Property RecordingRequestID As Integer Implements IRecordingScheduleItem.RecordingRequestID
        Get
            Return RequestId
        End Get
    End Property

    Public ReadOnly Property RecordingRequest As IRecordingRequest Implements IRecordingScheduleItem.RecordingRequest
        Get
            Return Recorder.Instance.FindRequest(RequestId)
        End Get
    End Property

    Public ReadOnly Property Conflicts As IRecordingScheduleItemsIDs Implements IRecordingScheduleItem.Conflicts
        Get
            Return New ItemList(Recorder.Instance.ItemsById(ConflictIds.ToArray()))
        End Get
    End Property

    Public ReadOnly Property HardPrePadding As Integer Implements IRecordingScheduleItem.HardPrePadding
        Get
            Dim r As RequestBase = Recorder.Instance.FindRequest(RequestId)
            Return If(r Is Nothing, 0, r.HardPrePadding)
        End Get
    End Property

    Public ReadOnly Property HardPostPadding As Integer Implements IRecordingScheduleItem.HardPostPadding
        Get
            Dim r As RequestBase = Recorder.Instance.FindRequest(RequestId)
            Return If(r Is Nothing, 0, r.HardPostPadding)
        End Get
    End Property
End Class

Friend Class ItemList
    Implements IRecordingScheduleItemsIDs
    Private ReadOnly Items As List(Of IRecordingScheduleItem)

    Public Sub New(ByVal items As IEnumerable(Of ScheduleItem))
        Me.Items = items.Cast(Of IRecordingScheduleItem)().ToList()
    End Sub

    Public ReadOnly Property Count As Integer Implements IRecordingScheduleItemsIDs.Count
        Get
            Return Items.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function
End Class

''' <summary>The recorder as the web guide sees it through RecordingML.</summary>
Friend Class RecorderHandle
    Implements RecordingML, IRecordingScheduleItems, IRecordingRequests

    Public Sub CompleteRollback() Implements RecordingML.CompleteRollback
        Recorder.Instance.Rollback()
    End Sub

    Public Function CreateManualRequest() As IManualRequest Implements RecordingML.CreateManualRequest
        Return New ManualRequest()
    End Function

    Public Function CreateOneTimeRequest() As IOneTimeRequest Implements RecordingML.CreateOneTimeRequest
        Return New OneTimeRequest()
    End Function

    Public Function CreateSeriesRequest() As ISeriesRequest Implements RecordingML.CreateSeriesRequest
        Return New SeriesRequest()
    End Function

    Public Function CreateWishListRequest() As IWishListRequest Implements RecordingML.CreateWishListRequest
        Return New WishListRequest()
    End Function

    Public ReadOnly Property RecordingRequests As IRecordingRequests Implements RecordingML.RecordingRequests
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property RecordingScheduleItems As IRecordingScheduleItems Implements RecordingML.RecordingScheduleItems
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Recycler As Recycler Implements RecordingML.Recycler
        Get
            Return New Recycler()
        End Get
    End Property

    Public Function RequestWithID(ByVal id As Integer) As IRecordingRequest Implements IRecordingRequests.ItemWithID
        Return Recorder.Instance.FindRequest(id)
    End Function

    Public Function ItemsWithState(ByVal state As DVRSTATE) As IRecordingScheduleItemsIDs Implements IRecordingScheduleItems.ItemsWithState
        Return New ItemList(Recorder.Instance.ItemsWithState(state))
    End Function

    Public Function ItemWithID(ByVal id As Integer) As IRecordingScheduleItem Implements IRecordingScheduleItems.ItemWithID
        Return Recorder.Instance.FindItem(id)
    End Function

    Public Function ItemWithScheduleEntry(ByVal scheduleEntryId As String) As IRecordingScheduleItem Implements IRecordingScheduleItems.ItemWithScheduleEntry
        Return Recorder.Instance.ItemForEntry(scheduleEntryId)
    End Function

    Public Sub RemoveWithID(ByVal id As Integer) Implements IRecordingScheduleItems.RemoveWithID
        Recorder.Instance.RemoveItem(id)
    End Sub

    Public Sub RemoveAll() Implements IRecordingScheduleItems.RemoveAll
        Recorder.Instance.RemoveAll()
    End Sub
End Class
