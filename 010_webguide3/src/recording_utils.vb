' Wraps the ehiProxy recording services so web pages can create, cancel and edit DVR recording
' requests. A single RecordingML object, cached in rec, is fetched by loadRec the first time any
' public instance method finds it empty, and is reused after that. Each create method gets a
' request object from rec and fills it from the global recording settings, from app settings or
' from its arguments. It then calls ScheduleRequest and either commits the request or calls
' rec.CompleteRollback. Results come back as a Boolean, with the reason left in lastError. The
' shared type tests try casts to decide a request's kind, and cancelRecording and updateRequest
' use them to choose how to remove or edit.
Imports System
Imports System.Runtime.InteropServices
Imports System.Configuration

Imports Microsoft.Win32
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpServerUtility
Imports System.Web

Imports ehiProxy
Imports ehiProxy.CoreSIKL
Imports ehiProxy.RecordingDispatcherClass
Imports ehiProxy.ScheduleEntry
Imports ehiProxy.ChannelMapEntry


Public Class recording_utils
	''' <summary>
	''' Cached RecordingML, Nothing until loadRec fills it; every public instance method checks it
	''' before use, so callers need no setup call.
	''' </summary>
	Dim rec As ehiProxy.RecordingML
	''' <summary>
	''' Cleared at the start of each public instance method, then appended to or replaced on
	''' failure; callers read it after a False result.
	''' </summary>
	Public lastError As String = ""
	''' <summary>
	''' Gets a dispatcher from a new ResourceMgrClass, which writes the RecordingML into rec; only
	''' rec is kept, the dispatcher and manager references are dropped.
	''' </summary>
	Public Sub loadRec()
		Dim rd As RecordingDispatcher
		Dim rmgr As ehiProxy.ResourceMgrClass = New ehiProxy.ResourceMgrClass
        rmgr.GetRecordingDispatcher(rd)
        rd.GetRecordingML(rec, False)
        rd = Nothing
		rmgr = Nothing
	End Sub

	''' <summary>
	''' Declared without a return type, so the Boolean result is returned as Object.
	''' </summary>
	Public Function createOneTimeRecording(ByVal id As String)
		Dim result As Boolean = False
		Try
			lastError = ""
			If rec Is Nothing Then loadRec()

			Dim oneTime As IOneTimeRequest = rec.CreateOneTimeRequest

			oneTime.ScheduleID = id
			oneTime.KeepUntil = MediaCenter.Video.VideoXP.GlobalSettings.RecordingKeepUntil
			oneTime.Quality = MediaCenter.Video.VideoXP.GlobalSettings.RecordingQuality
			oneTime.PrePadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPrePadding
			oneTime.PostPadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPostPadding


			Dim isConflict As Boolean = False
			Dim ids() As Integer
			Dim scheduleresult As Boolean = False
			' ScheduleRequest reports conflicts through isConflict and fills ids; ids is not read
			' afterwards.
			scheduleresult = oneTime.ScheduleRequest(isConflict, ids)

			' The conflict flag is tested first, so a conflicting request is still committed while
			' the method returns False; only a non-conflicting failure is rolled back.
			If isConflict Then
				lastError &= "Didn't schedule due to conflict"
				result = False
				oneTime.CommitRequest()
			ElseIf Not scheduleresult Then
				lastError &= "Didn't schedule for unknown reason."
				result = False
				rec.CompleteRollback()
			Else
				result = True
				oneTime.CommitRequest()
			End If


			oneTime = Nothing

		Catch ex As Exception
			' Any exception replaces whatever lastError held with the full exception text.
			lastError = ex.ToString
			result = False
		End Try
		Return result
	End Function

	''' <summary>
	''' Builds a recurring series request from a guide entry; response is only used to echo an
	''' exception into the page.
	''' </summary>
	Public Function createSeriesRecording(ByVal se As ScheduleEntry, ByVal response As HttpResponse)
		Dim result As Boolean = False
		Try
			lastError = ""
			If rec Is Nothing Then loadRec()

			Dim series As ISeriesRequest = rec.CreateSeriesRequest
			' The program title serves as both the series identifier and the display title.
			series.SeriesId = se.Program.Title
			series.Title = se.Program.Title
			series.ServiceID = se.Service.Id
			series.ChannelNum = se.Service.Channel.Number
			series.ScheduleEntryID = se.Id.ToString

			series.AllowedShowTypes = MediaCenter.Video.VideoXP.GlobalSettings.RecordingAllowedShowTypes
			series.AnyChannel = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSeriesOnAnyChannel
			series.MaxEpisodes = MediaCenter.Video.VideoXP.GlobalSettings.RecordingMaxEpisodes
			series.AnyTime = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSeriesAtAnyTime
			series.OncePerDay = MediaCenter.Video.VideoXP.GlobalSettings.RecordingOncePerDay
			' The start is reduced to local time of day in ticks, e.g. a local start of 20:30
			' gives 20.5 × 36,000,000,000 = 738,000,000,000 ticks.
			Dim dtProto As DateTime = se.StartTime.ToLocalTime
			series.PrototypicalStartTime = dtProto.TimeOfDay.Ticks
			series.IsRecurring = True
			series.KeepUntil = MediaCenter.Video.VideoXP.GlobalSettings.RecordingKeepUntil
			series.Quality = MediaCenter.Video.VideoXP.GlobalSettings.RecordingQuality
			series.PrePadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPrePadding
			series.PostPadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPostPadding
			series.Guaranteed = False
			series.AnyLanguage = MediaCenter.Video.VideoXP.GlobalSettings.RecordingAnyLanguage
			' A prototypical language is only set when recording is limited to one language.
			If Not series.AnyLanguage Then
				series.PrototypicalLanguage = se.Program.Language
			End If
			Dim isConflict As Boolean = False
			Dim ids() As Integer
			Dim scheduleresult As Boolean = False
			scheduleresult = series.ScheduleRequest(isConflict, ids)

			' Unlike the one-time path, success is tested before conflict: a failed schedule is
			' always rolled back, while a scheduled series with conflicts is committed but returns
			' False with a warning.
			If scheduleresult Then
				If isConflict Then
					lastError &= "This series may have conflicts with other scheduled recordings."
					result = False
					series.CommitRequest()
				Else
					result = True
					series.CommitRequest()
				End If
			Else
				lastError &= "Didn't schedule for unknown reason."
				result = False
				rec.CompleteRollback()
			End If

			series = Nothing
		Catch ex As Exception
			' The exception text goes into the HTTP response as well as into lastError.
			response.Write("ex:" & ex.ToString)
			lastError = ex.ToString
			result = False
		End Try
		Return result
	End Function
	''' <summary>
	''' Each optional value left at -2 keeps the matching global setting; any value above -2
	''' overrides it.
	''' </summary>
	Public Function createManualRecording( _
	ByVal title As String, ByVal sub_title As String, ByVal description As String, _
	ByVal channel As Integer, ByVal starttime As DateTime, ByVal duration As Integer, _
	Optional ByVal frequency As Integer = -2, _
	Optional ByVal keep_up_to As Integer = -2, _
	Optional ByVal keep_until As Integer = -2, _
	Optional ByVal quality As Integer = -2) As Boolean

		Dim result As Boolean = False
		Try
			lastError = ""

			If rec Is Nothing Then
				loadRec()
			End If

			Dim mRequest As ehiProxy.IManualRequest = rec.CreateManualRequest
			' No service is given; the channel number set below identifies the source.
			mRequest.ServiceID = ""
			mRequest.TitleTemplate = "{0}"
            mRequest.TitleEmptyTemplate = "Manual Recording"
			mRequest.DescEmptyTemplate = ""
			' A non-empty sub_title becomes the episode title text; otherwise a template with two
			' placeholders is used.
			If Not sub_title = "" Then
                mRequest.EpTitleEmptyTemplate = sub_title
			Else
				mRequest.EpTitleEmptyTemplate = "Ch {0} {1}"
			End If
			' DescEmptyTemplate was just set to an empty string, so appending leaves exactly the
			' description.
			If Not description = "" Then
                mRequest.DescEmptyTemplate &= description
			End If
			mRequest.EmptyTemplateLCID = "1033"

			mRequest.IsRecurring = False

			mRequest.Title = title
			mRequest.Quality = MediaCenter.Video.VideoXP.GlobalSettings.RecordingQuality
			mRequest.KeepUntil = MediaCenter.Video.VideoXP.GlobalSettings.RecordingKeepUntil
			mRequest.PrePadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPrePadding
			mRequest.PostPadding = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSoftPostPadding
			'// Series Request optional settings.
			'// 0 == "Keep unlimited episodes" 
			mRequest.MaxEpisodes = MediaCenter.Video.VideoXP.GlobalSettings.RecordingMaxEpisodes

			'// True == "Any Channel"
			mRequest.AnyChannel = MediaCenter.Video.VideoXP.GlobalSettings.RecordingSeriesOnAnyChannel
			mRequest.OncePerDay = MediaCenter.Video.VideoXP.GlobalSettings.RecordingOncePerDay
			mRequest.AnyLanguage = MediaCenter.Video.VideoXP.GlobalSettings.RecordingAnyLanguage

			' At -2, Recurrence stays unset; -1 or 0 set Recurrence but keep the request one-off;
			' a positive value is cast to a DAYOFWEEKMASK and marks it recurring, e.g. frequency 0
			' sets Recurrence 0 and IsRecurring False.
			If frequency > -2 Then
                mRequest.Recurrence = CType(frequency, DAYOFWEEKMASK)
				If frequency > 0 Then
					mRequest.IsRecurring = True
				End If
			End If
			If quality > -2 Then mRequest.Quality = quality
			If keep_until > -2 Then mRequest.KeepUntil = keep_until
			If keep_up_to > -2 Then mRequest.MaxEpisodes = keep_up_to


			mRequest.ChannelNum = channel
			mRequest.CreationTime = Now
			mRequest.PrototypicalLanguage = ""
			mRequest.ManualDuration = duration
			Dim dt As DateTime = starttime
			' Seconds are dropped from the time of day: 19:45:30 becomes 19:45:00, or
			' 711,000,000,000 ticks, while ManualStartDate keeps the full value.
			Dim ts As New TimeSpan(dt.Hour, dt.Minute, 0)
			Dim tst As TimeSpan = ts
			mRequest.ManualStartDate = dt
			mRequest.ManualStartTime = tst.Ticks

			Dim isConflict As Boolean = False
			Dim ids() As Integer
			Dim scheduleresult As Boolean = False

			scheduleresult = mRequest.ScheduleRequest(isConflict, ids)

			' Same ordering as the one-time path: conflicts are committed with a False result, and
			' plain failures are rolled back.
			If isConflict Then
				lastError &= "Didn't schedule due to conflict"
				result = False
				mRequest.CommitRequest()
			ElseIf Not scheduleresult Then
				lastError &= "Didn't schedule for unknown reason."
				result = False
				rec.CompleteRollback()
			Else
				result = True
				mRequest.CommitRequest()
			End If


			mRequest = Nothing

		Catch ex As Exception
			lastError = ex.ToString
			result = False
		End Try
		Return result

	End Function

    ''' <summary>
    ''' Works on a schedule item ID. If no item or no request is found, the method returns False
    ''' with lastError still empty.
    ''' </summary>
    Public Function cancelRecording(ByVal id As Integer) As Boolean
        Dim result As Boolean = False
        Try
            lastError = ""

            If rec Is Nothing Then
                loadRec()
            End If

            Dim recSchItem As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithID(id)

            If Not recSchItem Is Nothing Then
                If Not recSchItem.RecordingRequest Is Nothing Then
                    Dim resMgr As New ehiProxy.ResourceMgrClass
                    ' An item that is recording or ending is stopped through the resource manager;
                    ' any other item is removed from the schedule list instead.
                    If recSchItem.State = ehiProxy.DVRSTATE.Recording_DVRSTATE Or recSchItem.State = ehiProxy.DVRSTATE.Ending_DVRSTATE Then
                        resMgr.StopRecording(recSchItem.Id)
                    Else
                        ' Not recording.  Just remove it from the list.
                        rec.RecordingScheduleItems.RemoveWithID(id)
                    End If
                    ' Set before the request check, so a recurring request returns True after only
                    ' this one occurrence is stopped or removed.
                    result = True

                    ' Only one-time and non-recurring manual requests have their whole request
                    ' removed as well; a failed removal turns the result to False.
                    If isSingleRequest(recSchItem.RecordingRequest) Then
                        Dim didRemove As Boolean = recSchItem.RecordingRequest.RemoveRequest()
                        If Not didRemove Then
                            result = False
                            lastError = "Error removing request"
                        End If
                    End If

                    resMgr = Nothing
                    recSchItem = Nothing
				End If
            End If
        Catch ex As Exception
            lastError = ex.ToString
            result = False
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Unlike the other create methods, quality, keep-until and padding come from application
    ''' configuration keys, and the values are converted implicitly from strings.
    ''' </summary>
    Public Function createWishListRecording(ByVal title As String, ByVal exactKeywordMatch As Boolean, ByVal scheduleLimit As Integer, ByVal channel As Integer) As Boolean
        Dim result As Boolean = False
        Try
            lastError = ""

            If rec Is Nothing Then
                loadRec()
            End If

            Dim wlRequest As ehiProxy.IWishListRequest = rec.CreateWishListRequest
            wlRequest.ServiceID = ""
            wlRequest.TitleTemplate = "{0}"
            wlRequest.Keywords = title
			wlRequest.CategoryName = ""
			wlRequest.SubCategoryName = ""
			wlRequest.ExactKeywordMatch = exactKeywordMatch
			wlRequest.ScheduleLimit = scheduleLimit
            ' Show types are left at 0, and the keyword text is also used as the title.
            wlRequest.AllowedShowTypes = 0

            wlRequest.Title = title
            wlRequest.Quality = ConfigurationSettings.AppSettings("RecordingQuality")
            wlRequest.KeepUntil = ConfigurationSettings.AppSettings("RecordingKeepUntil")
            wlRequest.PrePadding = ConfigurationSettings.AppSettings("RecordingSoftPrePadding")
            wlRequest.PostPadding = ConfigurationSettings.AppSettings("RecordingSoftPostPadding")
            ' Any channel is allowed, although a channel number is still passed in.
            wlRequest.AnyChannel = True
            wlRequest.OncePerDay = False
            wlRequest.AnyLanguage = True
            wlRequest.ChannelNum = channel
            wlRequest.CreationTime = Now
            wlRequest.PrototypicalLanguage = ""

            Dim isConflict As Boolean = False
            Dim ids() As Integer
			Dim scheduleresult As Boolean = False
			scheduleresult = wlRequest.ScheduleRequest(isConflict, ids)
			If isConflict Then
				lastError &= "Didn't schedule due to conflict"
				result = False
				wlRequest.CommitRequest()
			ElseIf Not scheduleresult Then
				lastError &= "Didn't schedule for unknown reason."
				result = False
				rec.CompleteRollback()
			Else
                ' Even a successful schedule is rolled back when more than the limit would be
                ' scheduled, e.g. scheduleLimit 5 gives "Too many recordings (5 max)".
                If wlRequest.TooManyScheduled Then
                    lastError &= ("Too many recordings (" & wlRequest.ScheduleLimit & " max)")
                    result = False
                    rec.CompleteRollback()
                Else
                    wlRequest.CommitRequest()
				result = True
                End If
            End If

            wlRequest = Nothing


        Catch ex As Exception
            lastError = ex.ToString
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Stops the item if it is recording or ending, then removes its whole request whatever its
    ''' kind, so every occurrence of a series goes. A missing item or request returns False with an
    ''' empty lastError.
    ''' </summary>
    Public Function cancelSeries(ByVal id As Integer) As Boolean
        Dim result As Boolean = False
        Try
            lastError = ""

            If rec Is Nothing Then
                loadRec()
            End If

            Dim recSchItem As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithID(id)

            If Not recSchItem Is Nothing Then
                If Not recSchItem.RecordingRequest Is Nothing Then
                    Dim resMgr As New ehiProxy.ResourceMgrClass
                    If recSchItem.State = ehiProxy.DVRSTATE.Recording_DVRSTATE Or recSchItem.State = ehiProxy.DVRSTATE.Ending_DVRSTATE Then
                        resMgr.StopRecording(recSchItem.Id)
                    End If
                    resMgr = Nothing
                    ' The return value of RemoveRequest becomes the result of this method.
                    Dim didRemove As Boolean = recSchItem.RecordingRequest.RemoveRequest()

                    recSchItem = Nothing
                    result = didRemove
                    If Not didRemove Then lastError = "Error removing request"

                End If
            End If
        Catch ex As Exception
            ' The message contains an HTML line break because it is meant for display in a page.
            lastError = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Looks up by request ID in RecordingRequests, not by schedule item as the cancel methods do.
    ''' </summary>
    Public Function updateRequest(ByVal id As Integer,
                                    ByVal quality As Integer,
                                    ByVal keepuntil As Integer,
                                    ByVal pre_padding As Integer,
                                    ByVal post_padding As Integer,
                                    ByVal any_channel As Boolean,
                                    ByVal keepupto As Integer) As Boolean
        Dim result As Boolean = False
        lastError = ""
        Try
            If rec Is Nothing Then
                loadRec()
            End If

            Dim existing As ehiProxy.IRecordingRequest = rec.RecordingRequests.ItemWithID(id)

            Dim isConflict As Boolean = False

			Dim ids() As Integer
			Dim scheduleresult As Boolean = False

            ' Edits are made on a clone and handed to Update, so existing only changes through
            ' that call. Padding here is written as hard padding, while the create methods use
            ' soft padding.
            Dim new_request As ehiProxy.IRecordingRequest = existing.Clone()
            new_request.Quality = quality
            new_request.HardPrePadding = pre_padding
            new_request.HardPostPadding = post_padding
            new_request.KeepUntil = keepuntil
            ' Channel and episode limits exist only on series requests, so they are applied only
            ' after the type test confirms the cast.
            If isSeriesRequest(existing) Then
                Dim sr As ehiProxy.ISeriesRequest = CType(new_request, ehiProxy.ISeriesRequest)
                sr.AnyChannel = any_channel
                sr.MaxEpisodes = keepupto
            End If

            ' The return value of Update is not read; the result depends only on the conflict
            ' flag, and the request is committed either way.
            existing.Update(new_request, isConflict, ids)


            If isConflict Then
                lastError &= "Didn't schedule due to conflict"
                result = False
                existing.CommitRequest()
            Else
                result = True
                existing.CommitRequest()
            End If

        Catch ex As Exception
            lastError = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            result = False
        End Try


        Return result

    End Function

	''' <summary>
	''' One-time requests count as single, manual requests only when not recurring, and every other
	''' kind as not single.
	''' </summary>
	Public Shared Function isSingleRequest(ByVal recitem As IRecordingRequest) As Boolean
		Dim result As Boolean = False

		If isOneTimeRequest(recitem) Then
			result = True
		ElseIf isManualRequest(recitem) Then
			Dim tmp As IManualRequest = CType(recitem, IManualRequest)
			If tmp.IsRecurring Then
				result = False
			Else
				result = True
			End If
		Else
			result = False
		End If
		Return result

	End Function


    ''' <summary>
    ''' A request of another kind makes the cast throw, and any exception maps to False; casting
    ''' Nothing to an interface succeeds, so Nothing yields True.
    ''' </summary>
    Public Shared Function isSeriesRequest(ByVal recitem As IRecordingRequest) As Boolean
        Dim result As Boolean
        Try
            Dim tmp2 As ISeriesRequest = CType(recitem, ISeriesRequest)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the same cast test as isSeriesRequest, against IManualRequest.
    ''' </summary>
    Public Shared Function isManualRequest(ByVal recitem As IRecordingRequest) As Boolean
        Dim result As Boolean
        Try
            Dim tmp As IManualRequest = CType(recitem, IManualRequest)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the same cast test, against IOneTimeRequest.
    ''' </summary>
    Public Shared Function isOneTimeRequest(ByVal recitem As IRecordingRequest) As Boolean
        Dim result As Boolean
        Try
            Dim tmp As IOneTimeRequest = CType(recitem, IOneTimeRequest)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the same cast test, against IRecurringRequest, so it can be True for more than one
    ''' request kind.
    ''' </summary>
    Public Shared Function isRecurringRequest(ByVal recitem As IRecordingRequest) As Boolean
        Dim result As Boolean
        Try
            Dim tmp2 As IRecurringRequest = CType(recitem, IRecurringRequest)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the same cast test, against IWishListRequest.
    ''' </summary>
    Public Shared Function isWishListRequest(ByVal recitem As IRecordingRequest) As Boolean
        Dim result As Boolean
        Try
            Dim tmp2 As IWishListRequest = CType(recitem, IWishListRequest)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function


End Class
