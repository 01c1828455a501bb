' Shows one program guide entry's details (title, episode title, description, air time, channel)
' along with its recording state, and offers buttons to record it once, record the series, or
' cancel either. A caller passes an entry id to showProgramDetailsMCE. That method loads the guide
' and recording data when they are missing, fills the labels, and hands off to
' showRecordingDetailsMCE, which picks the visible button rows and state icons. The entry id and
' the schedule item id are kept in ViewState so the click handlers can act on the same entry after
' a postback. Recording data is dropped on unload, so each request reads it again.
Imports System.Web.UI

Public Class mobile_program_info
    Inherits System.Web.UI.UserControl

    Protected WithEvents program_rating As System.Web.UI.WebControls.Label
    Protected WithEvents program_genre As System.Web.UI.WebControls.Label
    Protected WithEvents button_record As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents program_time As System.Web.UI.WebControls.Label
    Protected WithEvents program_description As System.Web.UI.WebControls.Label
    Protected WithEvents button_dont_record As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents button_record_series As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents program_title As System.Web.UI.WebControls.Label
    Protected WithEvents button_cancel_series As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents back_button As System.Web.UI.WebControls.Button
    Protected WithEvents dont_record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents error_text As System.Web.UI.WebControls.Label
    Protected WithEvents air_date As System.Web.UI.WebControls.Label
    Protected WithEvents program_rating_reasons As System.Web.UI.WebControls.Label
    Protected WithEvents imdb_link As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents IMG1 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents credits As System.Web.UI.WebControls.Label
    Protected WithEvents entry_id As System.Web.UI.WebControls.Label
    Protected WithEvents search As System.Web.UI.WebControls.HyperLink
    Protected WithEvents edit_link As System.Web.UI.WebControls.HyperLink
    Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td1 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td2 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td3 As System.Web.UI.HtmlControls.HtmlTableCell

    ''' <summary>
    ''' Raised only after a record or cancel command reports success, so a hosting page can refresh
    ''' what it shows.
    ''' </summary>
    Public Event state_change()

    Protected WithEvents record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents edit_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents record_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents dont_record_row As System.Web.UI.HtmlControls.HtmlTableRow

    ''' <summary>
    ''' Both fields start empty on each request and are filled on first use by loadGuide and
    ''' loadRec.
    ''' </summary>
    Dim g As Microsoft.Ehome.Epg.Guide
    Dim rec As ehiProxy.RecordingML

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A negative expiry makes the response stale at once, so recording state is fetched again
        ' instead of served from the browser cache.
        Response.Expires = -1
        ' Load runs before the click handlers, which show the label again only when a command
        ' fails.
        error_text.Visible = False
    End Sub

    ''' <summary>
    ''' Points the working directory at the ehome folder beside the system folder before
    ''' initializing the guide. For example, a system folder of C:\Windows\System32 gives
    ''' C:\Windows\ehome. Relative paths opened during Initialize then resolve from there, which is
    ''' why the directory change comes first.
    ''' </summary>
    Sub loadGuide()
        System.Environment.CurrentDirectory = _
            New System.IO.DirectoryInfo(utility.GetFolderPath(System.Environment.SpecialFolder.System)).Parent.FullName + "\ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim x As New Microsoft.Ehome.Epg.Ehepgdat
        g = Microsoft.Ehome.Epg.Guide.CurrentEPG

    End Sub

    ''' <summary>
    ''' Failures are only written as an HTML comment, and rec stays Nothing. Later uses of rec then
    ''' treat the entry as not scheduled.
    ''' </summary>
    Sub loadRec()
        Try
            Dim r As New ehiProxy.ResourceMgrClass
            Dim d As ehiProxy.RecordingDispatcher
            ' Both calls fill their argument by reference: first the dispatcher, then the rec
            ' field.
            r.GetRecordingDispatcher(d)
            d.GetRecordingML(rec, False)
            d = Nothing
            r = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString() & " -->")
        End Try
    End Sub

    Sub showProgramDetailsMCE(ByVal id As String)

        ' An empty id hides the whole control rather than showing blank labels.
        If id = "" Then
            Visible = False
            Exit Sub
        End If
        ' Kept so the record handlers can look the entry up again on postback.
        ViewState("id") = id
        entry_id.Text = id
        program_description.Text = ""
        Try
            If g Is Nothing Then loadGuide()
            If rec Is Nothing Then loadRec()
            Dim progInfo As ehiProxy.ScheduleEntry
            progInfo = g.GetScheduleEntry(id)
            ' An id the guide does not know also hides the control.
            If progInfo Is Nothing Then
                Visible = False
                Exit Sub
            Else
                Visible = True
            End If

            ' Label text is written out as raw HTML, so guide strings are encoded while the markup
            ' added here is not.
            program_title.Text = Server.HtmlEncode(progInfo.Program.Title)

            program_description.Text = ""
            If Not progInfo.Program.EpisodeTitle = "" Then
                ' The episode title is wrapped in quotes and followed by two non-breaking spaces,
                ' then the description.
                program_description.Text &= """" & Server.HtmlEncode(progInfo.Program.EpisodeTitle) & """&nbsp;&nbsp;"
            End If
            program_description.Text &= Server.HtmlEncode(progInfo.Program.Description)
            Try
            Catch ex As Exception

            End Try
            program_time.Text = ""
            Try
                ' getStartTime prefers the recording schedule item's times over the guide's, so
                ' the displayed span follows a scheduled recording when one exists.
                Dim progStartTime As DateTime = getStartTime(progInfo)
                Dim displayStartDate As String = progStartTime.ToLocalTime.ToShortDateString
                ' The "ddd, MMM d" prefix (abbreviated weekday, month and day) is added only when
                ' the local start date is not today.
                If displayStartDate <> Now.ToShortDateString Then
                    program_time.Text = Format(getStartTime(progInfo).ToLocalTime, "ddd, MMM d") & "&nbsp;&nbsp;"
                End If
                program_time.Text &= Me.getStartTime(progInfo).ToLocalTime.ToShortTimeString & " - " & Me.getEndTime(progInfo).ToLocalTime.ToShortTimeString & " (" & Server.HtmlEncode(progInfo.Service.CallSign & " " & progInfo.Channel.Number) & ")"
            Catch ex As Exception
                Response.Write("<!-- Error: " & ex.ToString() & " -->")
            End Try

            ' A separate handler keeps a failure here from undoing the details already filled in
            ' above.
            Try
                showRecordingDetailsMCE(progInfo.Id)
            Catch ex As Exception
                Response.Write("<!-- Error: " & ex.ToString() & " -->")
            End Try
            Visible = True
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString() & " -->")
        End Try
    End Sub

    ''' <summary>
    ''' Loads recording data if needed, and returns False when it is still unavailable or has no
    ''' item for this entry.
    ''' </summary>
    Private Function isScheduled(ByVal se As String) As Boolean
        If rec Is Nothing Then loadRec()
        If rec Is Nothing Then Return False
        Dim ri As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(se)
        If ri Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the recording item's start when the entry is scheduled, otherwise the guide's start,
    ''' both as stored. Callers convert to local time.
    ''' </summary>
    Function getStartTime(ByVal sched As ehiProxy.ScheduleEntry) As DateTime
        If isScheduled(sched.Id) Then
            Dim r As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(sched.Id)
            Return r.StartTime
        Else
            Return sched.StartTime
        End If
    End Function

    ''' <summary>
    ''' Same choice as getStartTime, for the end time.
    ''' </summary>
    Function getEndTime(ByVal sched As ehiProxy.ScheduleEntry) As DateTime
        If isScheduled(sched.Id) Then
            Dim r As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(sched.Id)
            Return r.EndTime
        Else
            Return sched.EndTime
        End If
    End Function

    Sub showRecordingDetailsMCE(ByVal se As String)
        Session("info_se") = se

        ' Defaults offer both record buttons and hide both cancel rows. These defaults stay when
        ' recording data cannot be loaded or the entry has no schedule item.
        record_row.Visible = True
        dont_record_row.Visible = False
        record_series_row.Visible = True
        dont_record_series_row.Visible = False

        If rec Is Nothing Then loadRec()
        If rec Is Nothing Then Exit Sub
        Dim sched As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(se)
        If Not sched Is Nothing Then
            If sched.State = ehiProxy.DVRSTATE.DVRSTATE_RECORDED Or sched.State = ehiProxy.DVRSTATE.DVRSTATE_RECORDING Then
                program_title.Text &= "&nbsp;(Recording)"
            End If

            ' Read by both cancel handlers, so it is set only when a schedule item exists for this
            ' entry.
            ViewState("sched_id") = sched.Id

            ' Any existing request hides both record rows. Which cancel rows appear depends on
            ' whether the request is single or recurring.
            If Not sched.RecordingRequest Is Nothing Then
                record_row.Visible = False
                record_series_row.Visible = False
                Dim warning As String = ""
                If sched.State = ehiProxy.DVRSTATE.DVRSTATE_CONFLICTED Then
                    Dim conflicts As String = ""
                    ' Builds the tooltip text listing each conflicting item's title, optional
                    ' episode title, time span and channel.
                    For Each conflict_item As ehiProxy.IRecordingScheduleItem In sched.Conflicts
                        conflicts &= vbCrLf & conflict_item.Title & " - "
                        If Not conflict_item.EpisodeTitle = "" Then
                            conflicts &= """" & conflict_item.EpisodeTitle & """ "
                        End If
                        ' Both times are moved earlier by their padding seconds. For example, a
                        ' HardPostPadding of 120 shows an end two minutes before EndTime.
                        conflicts &= vbCrLf & Format(conflict_item.StartTime.ToLocalTime.AddSeconds(-(conflict_item.HardPrePadding)), "ddd, MMM d  h:mm tt") & " - " & Format(conflict_item.EndTime.ToLocalTime.AddSeconds(-(conflict_item.HardPostPadding)), "h:mm tt") & " (" & conflict_item.CallSign & " " & conflict_item.ChannelNum & ")"
                    Next
                    ' The conflict text is HTML-encoded and its single quotes become &#39; because
                    ' the title attribute is single-quoted. The xxxxx placeholder in the image
                    ' name is then replaced by warning_single or warning_series.
                    warning = "<img src='../images/xxxxx.gif' align=middle title='Schedule conflicts with:" & Server.HtmlEncode(conflicts).Replace("'", "&#39;") & "'>"
                    If recording_utils.isSingleRequest(sched.RecordingRequest) Then
                        warning = warning.Replace("xxxxx", "warning_single")
                    Else
                        warning = warning.Replace("xxxxx", "warning_series")
                    End If
                End If
                ' For a single request the "don't record" row is always shown. For a recurring
                ' request it appears only when the state is scheduled or recording.
                If recording_utils.isSingleRequest(sched.RecordingRequest) Then
                    'this request is for a single showing
                    If sched.State = ehiProxy.DVRSTATE.DVRSTATE_CONFLICTED Then
                        program_title.Text &= "&nbsp;" & warning
                    ElseIf sched.State = ehiProxy.DVRSTATE.DVRSTATE_SCHEDULED Or sched.State = ehiProxy.DVRSTATE.DVRSTATE_RECORDING Then
                        program_title.Text &= "&nbsp;<img src='../images/recordsingle.gif'>"
                    ElseIf sched.State = ehiProxy.DVRSTATE.DVRSTATE_SKIPPED Then
                        program_title.Text &= "&nbsp;<img src='../images/recordsingle_skip.gif' title='Another airing was already recorded.'>"
                    End If
                    dont_record_row.Visible = True
                Else
                    'this request is a recurring request
                    If sched.State = ehiProxy.DVRSTATE.DVRSTATE_CONFLICTED Then
                        program_title.Text &= "&nbsp;" & warning
                    ElseIf sched.State = ehiProxy.DVRSTATE.DVRSTATE_SCHEDULED Or sched.State = ehiProxy.DVRSTATE.DVRSTATE_RECORDING Then
                        dont_record_row.Visible = True
                        program_title.Text &= "&nbsp;<img src='../images/recordseries.gif'>"
                    ElseIf sched.State = ehiProxy.DVRSTATE.DVRSTATE_SKIPPED Then
                        program_title.Text &= "&nbsp;<img src='../images/recordseries_skip.gif' title='Another airing was already recorded.'>"
                    End If
                    ' The cancel-series row appears unless the request carries a non-empty
                    ' hide_cancel_series value.
                    If Not Request("hide_cancel_series") = "" Then
                    Else
                        dont_record_series_row.Visible = True
                    End If
                End If

            End If
        End If
        sched = Nothing

    End Sub


    ''' <summary>
    ''' The guide is not kept across requests, so the entry is fetched again from the id saved in
    ''' ViewState.
    ''' </summary>
    Sub button_record_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If g Is Nothing Then loadGuide()
            Dim s As ehiProxy.ScheduleEntry
            s = g.GetScheduleEntry(ViewState("id"))
            Dim r As New recording_utils
            If Not r.createOneTimeRecording(s.Id) Then
                ' Failure text is appended to whatever the label already holds, while an exception
                ' replaces it.
                error_text.Text &= r.lastError
                error_text.Visible = True
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Clearing rec forces the next request to read recording data afresh through loadRec.
        rec = Nothing
    End Sub

    Sub button_dont_record_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim r As New recording_utils
            ' Uses the schedule item id from ViewState, not the guide entry id.
            If Not r.cancelRecording(ViewState("sched_id")) Then
                error_text.Text &= r.lastError
                error_text.Visible = True
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    Sub button_record_series_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If g Is Nothing Then loadGuide()
            Dim s As ehiProxy.ScheduleEntry
            s = g.GetScheduleEntry(ViewState("id"))
            Dim r As New recording_utils
            ' Unlike the one-time recording, the series call receives the whole entry plus the
            ' response object.
            If Not r.createSeriesRecording(s, Response) Then
                error_text.Text &= r.lastError
                error_text.Visible = True
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    Sub button_cancel_series_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim r As New recording_utils
            ' Cancels through the same saved schedule item id as the single cancel.
            If Not r.cancelSeries(ViewState("sched_id")) Then
                error_text.Text &= r.lastError
                error_text.Visible = True
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    Sub back_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles back_button.Click
        ' Leaves this view for the mobile guide grid page.
        Response.Redirect("epg_grid_mobile.aspx")
    End Sub


End Class
