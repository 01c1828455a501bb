' The recording rules of recording_utils, run against the Media Center stand-in in this process.
Public Class RecordingRulesTests
    ''' <summary>
    ''' Built once when the class is first used, then shared by every test, which reads back through
    ''' it what recording_utils has put on the schedule.
    ''' </summary>
    Private Shared ReadOnly Rec As ehiProxy.RecordingML = Start()

    Private Shared Function Start() As ehiProxy.RecordingML
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs one folder per pass from the test output folder until a stubs/MediaCenter folder
        ' is found; the trailing slash is trimmed so GetDirectoryName drops a folder and not just
        ' the slash.
        While Not Directory.Exists(Path.Combine(repo, "stubs", "MediaCenter"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        End While
        Environment.SetEnvironmentVariable("MCE_SYSTEM_FOLDER", Path.Combine(repo, "stubs", "MediaCenter", "system32"))
        ' A new folder name per run, so schedule state written by an earlier run is not picked up;
        ' both variables are set before any recording object below is constructed.
        Environment.SetEnvironmentVariable("MCE_STATE_FOLDER", Path.Combine(Path.GetTempPath(), "webguide-rules-" & Guid.NewGuid().ToString("N")))
        Dim ru As New webguide3.recording_utils()
        Dim r As ehiProxy.RecordingML = Nothing
        Dim d As ehiProxy.RecordingDispatcher = Nothing
        ' The manager hands the dispatcher out through its ByRef argument, and the dispatcher
        ' fills r the same way.
        Call New ehiProxy.ResourceMgr().GetRecordingDispatcher(d)
        d.GetRecordingML(r)
        Return r
    End Function

    <Fact> Sub SingleRequest_IsOneTimeOrNonRecurringManual()
        ' A fresh manual request counts as single until IsRecurring is set; one-time requests
        ' count as single and series requests do not.
        Dim m As ehiProxy.IManualRequest = Rec.CreateManualRequest()
        Assert.True(webguide3.recording_utils.isSingleRequest(m))
        m.IsRecurring = True
        Assert.False(webguide3.recording_utils.isSingleRequest(m))
        Assert.True(webguide3.recording_utils.isSingleRequest(Rec.CreateOneTimeRequest()))
        Assert.False(webguide3.recording_utils.isSingleRequest(Rec.CreateSeriesRequest()))
    End Sub

    <Fact> Sub CancelRecording_DropsOneTimeRequestButKeepsSeries()
        Dim ru As New webguide3.recording_utils()
        ' Cancelling the item of a one-time request removes the whole request, while cancelling
        ' one airing of a series removes only that airing: channel 7 at 11:00 four days ahead
        ' goes, the same slot five days ahead stays.
        Assert.True(ru.createOneTimeRecording(Site.Entry(9, 4, 6)))
        Dim one As ehiProxy.IRecordingScheduleItem = Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(9, 4, 6))
        Assert.True(ru.cancelRecording(one.Id))
        Assert.Null(Rec.RecordingRequests.ItemWithID(one.RecordingRequestID))

        Dim g As Microsoft.Ehome.Epg.Guide = Microsoft.Ehome.Epg.Guide.CurrentEPG
        ' Series recordings take the Guide's schedule entry object, not the id string that
        ' one-time recordings take.
        Assert.True(ru.createSeriesRecording(g.GetScheduleEntry(Site.Entry(7, 4, 11)), Nothing))
        Dim ep As ehiProxy.IRecordingScheduleItem = Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(7, 4, 11))
        Assert.True(ru.cancelRecording(ep.Id))
        Assert.Null(Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(7, 4, 11)))
        Assert.NotNull(Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(7, 5, 11)))
    End Sub

    <Fact> Sub ManualRecording_ThatGetsNoAiringIsReportedAsFailed()
        Dim ru As New webguide3.recording_utils()
        ' A manual recording on channel 7 that starts at 9:00 local two days ago gets no airing,
        ' so it returns False with the generic message in lastError.
        Assert.False(ru.createManualRecording("Garden Time", "", "", 7, Date.Today.AddDays(-2).AddHours(9).ToUniversalTime(), 60))
        Assert.Equal("Didn't schedule for unknown reason.", ru.lastError)
    End Sub

    <Fact> Sub RecordingDateComparer_PutsLaterItemAfterEarlier()
        Dim ru As New webguide3.recording_utils()
        ' And, not AndAlso, so both recordings (channel 11, six days ahead, at 0:00 and 2:00) are
        ' created even if the first call fails.
        Assert.True(ru.createOneTimeRecording(Site.Entry(11, 6, 0)) And ru.createOneTimeRecording(Site.Entry(11, 6, 2)))
        Dim early As Object = Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(11, 6, 0)), late As Object = Rec.RecordingScheduleItems.ItemWithScheduleEntry(Site.Entry(11, 6, 2))
        Dim c As New webguide3.programRecDateCompareClass(Nothing)
        ' Compare is positive when its first item airs later, so the 2:00 item sorts after the
        ' 0:00 item.
        Assert.True(c.Compare(late, early) > 0)
        Assert.True(c.Compare(early, late) < 0)
    End Sub
End Class
