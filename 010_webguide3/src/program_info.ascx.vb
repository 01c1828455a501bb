' Shows the details of one guide schedule entry and offers links to record it once, record its
' series, or cancel either. showProgramDetailsMCE is the entry point: it loads the guide (g) and
' the recording list (rec) on first use, fills the labels from the entry, then calls
' showRecordingDetailsMCE to pick which action rows are visible from the entry's recording state.
' The click handlers pass the ids stored in each button's CommandArgument to recording_utils and
' raise state_change on success so the host can refresh; on failure they show lastError in
' error_text. Display errors are written into HTML comments instead of stopping the page, and rec
' is cleared at unload.
Imports Microsoft.Ehome.Epg
Imports System.IO

Public Class program_info
    Inherits System.Web.UI.UserControl

    Public Delegate Sub state_changeEventHandler()
    ''' <summary>
    ''' Raised only after a record or cancel command succeeds; it carries no arguments, so listeners
    ''' must read the new state themselves.
    ''' </summary>
    Public Event state_change As state_changeEventHandler

    ''' <summary>
    ''' Filled by loadGuide on first use. Inside the genre loop of showProgramDetailsMCE the name g
    ''' means that loop's variable, not this field.
    ''' </summary>
    Private g As Microsoft.Ehome.Epg.Guide

    ''' <summary>
    ''' Recording list from the recording dispatcher, filled by loadRec when needed and set back to
    ''' Nothing in Page_Unload.
    ''' </summary>
    Private rec As ehiProxy.RecordingML

    ''' <summary>
    ''' The record buttons carry a schedule entry id in CommandArgument, the cancel buttons a
    ''' recording item id; ASP.NET restores these from view state on postback.
    ''' </summary>
    Protected WithEvents button_record As System.Web.UI.WebControls.LinkButton
    Protected WithEvents button_dont_record As System.Web.UI.WebControls.LinkButton
    Protected WithEvents button_record_series As System.Web.UI.WebControls.LinkButton
    Protected WithEvents button_cancel_series As System.Web.UI.WebControls.LinkButton

    Protected WithEvents error_text As System.Web.UI.WebControls.Label
    Protected WithEvents program_rating_reasons As System.Web.UI.WebControls.Label
    Protected WithEvents imdb_link As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents IMG1 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents credits As System.Web.UI.WebControls.Label
    Protected WithEvents entry_id As System.Web.UI.WebControls.Label
    Protected WithEvents search As System.Web.UI.WebControls.HyperLink
    Protected WithEvents edit_link As System.Web.UI.WebControls.HyperLink
    Protected WithEvents record_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents edit_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td1 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td2 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td4 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td3 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents air_date As System.Web.UI.WebControls.Label
    Protected WithEvents dont_record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents conflicts As System.Web.UI.WebControls.Label


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
    End Sub

    Protected WithEvents program_title As System.Web.UI.WebControls.Label
    Protected WithEvents program_description As System.Web.UI.WebControls.Label
    Protected WithEvents program_time As System.Web.UI.WebControls.Label
    Protected WithEvents program_genre As System.Web.UI.WebControls.Label
    Protected WithEvents program_rating As System.Web.UI.WebControls.Label
    Public Sub New()

    End Sub
    Protected WithEvents dont_record_row As System.Web.UI.HtmlControls.HtmlTableRow

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Response.Expires = -1

        ' Captions come from GetString, looked up by key in the Application state.
        button_record.Text = GetString(Application, "program_info_record_button")
        button_dont_record.Text = GetString(Application, "program_info_dont_record_button")
        button_record_series.Text = GetString(Application, "program_info_record_series_button")
        button_cancel_series.Text = GetString(Application, "program_info_cancel_series_button")
        edit_link.Text = GetString(Application, "program_info_edit_settings_button")
    End Sub

    Public Sub loadGuide()

        ' The working directory becomes the "ehome" folder beside the system folder: for a system
        ' folder of C:\Windows\System32 the parent is C:\Windows, giving C:\Windows\ehome. The
        ' current directory belongs to the whole process, not this request.
        Environment.CurrentDirectory = New DirectoryInfo( _
            utility.GetFolderPath(Environment.SpecialFolder.System) _
            ).Parent.FullName & "\" & "ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim dat As New Microsoft.Ehome.Epg.Ehepgdat
        ' g is set only after Initialize has run.
        g = Microsoft.Ehome.Epg.Guide.CurrentEPG
    End Sub

    ''' <summary>
    ''' On failure rec stays Nothing and the error goes only into an HTML comment. Later calls that
    ''' find rec still Nothing treat the entry as not scheduled.
    ''' </summary>
    Public Sub loadRec()

        Try

            Dim pAck As ehiProxy.RecordingDispatcher
            Dim rm As New ehiProxy.ResourceMgrClass

            ' Both calls fill their argument by reference; rec receives the recording list from
            ' the dispatcher.
            rm.GetRecordingDispatcher(pAck)

            pAck.GetRecordingML(rec)

            pAck = Nothing
            rm = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try

    End Sub

    ''' <summary>
    ''' Fills the control for one schedule entry id, or hides it when the id is empty or the guide
    ''' has no entry for it.
    ''' </summary>
    Public Sub showProgramDetailsMCE(ByVal id As String)

        If id = "" Then
            Me.Visible = False
            Exit Sub
        End If

        ' The ids are stored before the guide lookup, so the record buttons keep their argument
        ' even if a later step fails.
        entry_id.Text = id
        button_record.CommandArgument = id
        button_record_series.CommandArgument = id
        program_description.Text = ""

        Try

            If g Is Nothing Then loadGuide()
            If rec Is Nothing Then loadRec()

            ' A missing entry hides the whole control; nothing below runs.
            Dim sched As ehiProxy.ScheduleEntry = g.GetScheduleEntry(id) 'eventually need to deal with expired schedule entries
            If sched Is Nothing Then
                Me.Visible = False
                Exit Sub
            End If
            Me.Visible = True

            program_title.Text = Server.HtmlEncode(sched.Program.Title)
            search.ToolTip = GetString(Application, "program_info_search_tooltip")
            ' The title is URL-encoded, so "A & B" becomes "keyword=A+%26+B". The Replace drops
            ' any "modules/" segment from the resolved path.
            Dim url As String = Page.ResolveUrl("epg_search.aspx?keyword=" & Server.UrlEncode(sched.Program.Title))
            url = url.Replace("modules/", "")
            search.NavigateUrl = url
            program_description.Text = ""
            ' An episode title is shown in quotes, followed by two non-breaking spaces before the
            ' description.
            If sched.Program.EpisodeTitle <> "" Then program_description.Text = program_description.Text & """" & Server.HtmlEncode(sched.Program.EpisodeTitle) & """&nbsp;&nbsp;"
            program_description.Text = program_description.Text & Server.HtmlEncode(sched.Program.Description)
            Dim n As Integer
            Try
            Catch ex As Exception
            End Try
            air_date.Text = ""
            program_time.Text = ""
            program_genre.Text = ""
            Dim genre As String = ""
            program_genre.Text = ""
            program_rating.Text = ""
            program_rating_reasons.Text = ""
            credits.Text = ""
            ' This inner Try lets a failing field be skipped while showRecordingDetailsMCE below
            ' still sets the action rows.
            Try

                ' Skips the year-1 default date, recognised by its date value.
                If sched.Program.OriginalAirDate.Date <> Date.MinValue Then air_date.Text &= " (" & sched.Program.OriginalAirDate.ToShortDateString & ")"

                ' The date prefix ("ddd, MMM d") is added only when the local start day differs
                ' from today's. The start and end times come from the recording item when the
                ' entry is scheduled, otherwise from the guide.
                If getStartTime(sched).ToLocalTime.ToShortDateString <> Now.ToShortDateString Then program_time.Text = Format(getStartTime(sched).ToLocalTime, "ddd, MMM d") & "&nbsp;&nbsp;"

                program_time.Text &= getStartTime(sched).ToLocalTime.ToShortTimeString & " - " & getEndTime(sched).ToLocalTime.ToShortTimeString & " (" & Server.HtmlEncode(sched.Service.CallSign & " " & sched.Channel.Number) & ")"
                n = 0

                For Each g As ehiProxy.Genre In sched.Program.Genres
                    If Not g Is Nothing Then
                        ' Each genre appears as "parent/name", with any dot turned into a slash;
                        ' "Sports" and "Soccer" give "Sports/Soccer, ".
                        program_genre.Text &= Server.HtmlEncode(Replace(g.Parent.Name & "/" & g.Name, ".", "/")) & ", "
                    End If
                Next
                ' Removes the trailing ", " left by the loop; an empty genre list leaves an empty
                ' string.
                program_genre.Text = program_genre.Text.TrimEnd(New Char() {Chr(44), Chr(32)})

                For Each r As String In sched.Program.RatingStrs
                    If r <> "" Then program_rating.Text &= Server.HtmlEncode(Replace(r, ".", "/")) & ", "
                Next
                ' Besides the trailing ", ", this also strips trailing slashes and NUL characters,
                ' so a last rating that ended in a dot loses the slash it became.
                program_rating.Text = program_rating.Text.TrimEnd(New Char() {Chr(47), Chr(0), Chr(44), Chr(32)})

                For Each r As String In sched.Program.RatingReasonStrs
                    If Not r Is Nothing Then program_rating_reasons.Text &= Server.HtmlEncode(Replace(r, ".", "/")) & ", "
                Next
                program_rating_reasons.Text = program_rating_reasons.Text.TrimEnd(New Char() {Chr(47), Chr(0), Chr(44), Chr(32)})
                ' Brackets are added only when at least one reason was written.
                If program_rating_reasons.Text <> "" Then program_rating_reasons.Text = "(" & program_rating_reasons.Text & ")"

                For Each c As String In sched.Program.CreditStrs
                    credits.Text &= Server.HtmlEncode(c) & "/"
                Next
                ' Credits are joined with "/" and the final separator is trimmed.
                credits.Text = credits.Text.TrimEnd(New Char() {Chr(47)})
            Catch ex As Exception
                Response.Write("<!-- Error: " & ex.ToString & " -->")
            End Try

            ' A separate Try, so a failure while reading the recording state leaves the program
            ' text already filled in.
            Try
                showRecordingDetailsMCE(sched.Id)
            Catch ex As Exception
                Response.Write("<!-- Error: " & ex.ToString & " -->")
            End Try

            Me.Visible = True
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
    End Sub


    ''' <summary>
    ''' True only when rec holds an item for this schedule entry id; one more load is tried when rec
    ''' is missing, and False is returned if it is still unavailable.
    ''' </summary>
    Private Function isScheduled(ByVal se As String) As Boolean
        If rec Is Nothing Then loadRec()
        If rec Is Nothing Then Return False
        Dim r As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(se)
        If r Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' When scheduled, the recording item's start time is used instead of the guide's; each call
    ''' looks the item up twice, once in isScheduled and once here.
    ''' </summary>
    Public Function getStartTime(ByVal sched As ehiProxy.ScheduleEntry) As Date
        If isScheduled(sched.Id) Then
            Dim r As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(sched.Id)
            Return r.StartTime
        Else
            Return sched.StartTime
        End If
    End Function
    Public Function getEndTime(ByVal sched As ehiProxy.ScheduleEntry) As Date
        If isScheduled(sched.Id) Then
            Dim r As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(sched.Id)
            Return r.EndTime
        Else
            Return sched.EndTime
        End If
    End Function
    ''' <summary>
    ''' Begins with the unscheduled layout (record and record-series shown, the other rows hidden)
    ''' and changes it only when rec has an item for se. When rec cannot be loaded, that default
    ''' layout stays.
    ''' </summary>
    Public Sub showRecordingDetailsMCE(ByVal se As String)

        ' The schedule entry id is kept in session state under "info_se".
        Session("info_se") = se

        record_row.Visible = True
        dont_record_row.Visible = False
        record_series_row.Visible = True
        dont_record_series_row.Visible = False
        edit_row.Visible = False

        If rec Is Nothing Then loadRec()
        If rec Is Nothing Then Exit Sub
        Dim ri As ehiProxy.IRecordingScheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(se)
        If Not ri Is Nothing Then

            ' "(Recording)" is appended for both the in-progress and recording states.
            If ri.State = ehiProxy.DVRSTATE.rsInProgress Or ri.State = ehiProxy.DVRSTATE.rsRecording Then
                program_title.Text &= "&nbsp;(Recording)"
            End If

            button_dont_record.CommandArgument = ri.Id
            button_cancel_series.CommandArgument = ri.Id

            ' The entry counts as scheduled only when the item has a recording request. The edit
            ' link opens request_edit.aspx in the parent frame with that request's id.
            If Not ri.RecordingRequest Is Nothing Then  'it's scheduled for recording
                edit_link.NavigateUrl = "../request_edit.aspx?req_id=" & ri.RecordingRequestID
                edit_link.Target = "_parent"

                ' Any non-empty "hide_edit" value in the request keeps the edit row hidden.
                If Request("hide_edit") = "" Then
                    edit_row.Visible = True
                End If
                record_row.Visible = False
                record_series_row.Visible = False

                Dim warning As String = ""
                ' Two outputs are built for a conflict: s is plain text for the icon's tooltip,
                ' and error_text gets one popup link per conflicting item.
                If ri.State = ehiProxy.DVRSTATE.rsConflicted Then
                    Dim s As String = ""
                    error_text.Text &= "<br>Conflicts:"
                    For Each i As ehiProxy.IRecordingScheduleItem In ri.Conflicts
                        s &= vbCrLf & i.Title & " - "
                        If i.EpisodeTitle <> "" Then s &= """" & i.EpisodeTitle.Replace("'", "") & """ "
                        ' Both times are moved back by the item's hard padding in seconds: a start
                        ' of 8:00 PM with HardPrePadding 60 shows as 7:59 PM, and an end of 9:00
                        ' PM with HardPostPadding 120 shows as 8:58 PM.
                        s &= vbCrLf & Format(i.StartTime.ToLocalTime.AddSeconds(-i.HardPrePadding), "ddd, MMM d  h:mm tt") & " - " & Format(i.EndTime.ToLocalTime.AddSeconds(-i.HardPostPadding), "h:mm tt") & " (" & i.CallSign & " " & i.ChannelNum & ")"

                        ' The schedule entry id is URL-encoded for the link and the titles are
                        ' HTML-encoded for the text.
                        error_text.Text &= "<br> - <a href='program_info_popup.aspx?guid=" & Server.UrlEncode(i.ScheduleEntryID) & "'>" & Server.HtmlEncode(i.Title)
                        If i.EpisodeTitle <> "" Then error_text.Text &= " - """ & Server.HtmlEncode(i.EpisodeTitle) & """ "
                        error_text.Text &= "</a>"

                    Next
                    error_text.Visible = True
                    ' HtmlEncode leaves apostrophes as they are, so they are escaped to &#39;
                    ' here. "xxxxx" is replaced below with the single or series icon name.
                    warning = "<img src='images/xxxxx.gif' align=middle title=""" & Server.HtmlEncode("Schedule conflicts with:" & s).Replace("'", "&#39;") & """>"
                    ' The icon name follows the request kind, as in the title icons below.
                    If recording_utils.isSingleRequest(ri.RecordingRequest) Then
                        warning = warning.Replace("xxxxx", "warning_single")
                    Else
                        warning = warning.Replace("xxxxx", "warning_series")
                    End If

                End If

                ' A single request always offers "don't record"; a series offers it only while
                ' scheduled or recording, and also shows cancel-series unless "hide_cancel_series"
                ' is set in the request.
                If recording_utils.isSingleRequest(ri.RecordingRequest) Then

                    If ri.State = ehiProxy.DVRSTATE.rsConflicted Then
                        program_title.Text &= "&nbsp;" & warning
                    ElseIf ri.State = ehiProxy.DVRSTATE.rsScheduled Or ri.State = ehiProxy.DVRSTATE.rsRecording Then
                        program_title.Text &= "&nbsp;<img src='images/recordsingle.gif'>"
                    ElseIf ri.State = ehiProxy.DVRSTATE.rsRecorded Then
                        program_title.Text &= "&nbsp;<img src='images/recordsingle_skip.gif' title='Another airing was already recorded.'>"
                    End If
                    dont_record_row.Visible = True
                Else
                    If ri.State = ehiProxy.DVRSTATE.rsConflicted Then
                        program_title.Text &= "&nbsp;" & warning
                    ElseIf ri.State = ehiProxy.DVRSTATE.rsScheduled Or ri.State = ehiProxy.DVRSTATE.rsRecording Then
                        dont_record_row.Visible = True
                        program_title.Text &= "&nbsp;<img src='images/recordseries.gif'>"
                    ElseIf ri.State = ehiProxy.DVRSTATE.rsRecorded Then
                        program_title.Text &= "&nbsp;<img src='images/recordseries_skip.gif' title='Another airing was already recorded.'>"
                    End If
                    If Request("hide_cancel_series") = "" Then dont_record_series_row.Visible = True
                End If
            End If
        End If
        ri = Nothing
    End Sub
    ''' <summary>
    ''' On failure the details are shown again for the same entry, so the control stays filled in
    ''' under the error; on success the host is told through state_change. An exception replaces
    ''' error_text with its full text.
    ''' </summary>
    Private Sub button_record_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_record.Click
        Try
            If g Is Nothing Then loadGuide()

            Dim sched As ehiProxy.ScheduleEntry = g.GetScheduleEntry(button_record.CommandArgument)


            Dim ru As New recording_utils
            ' recording_utils gets the id read back from the guide entry, not the raw
            ' CommandArgument.
            If Not ru.createOneTimeRecording(sched.Id) Then
                error_text.Text &= "<br>" & ru.lastError
                error_text.Visible = True
                showProgramDetailsMCE(button_record.CommandArgument)
                Exit Sub
            Else
                RaiseEvent state_change()
            End If

        Catch ex As Exception
            error_text.Text = ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Clearing rec makes the next request fetch the recording list again.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Cancels by recording item id. Unlike the record handlers, a failure does not redraw the
    ''' details.
    ''' </summary>
    Private Sub button_dont_record_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_dont_record.Click
        Try
            Dim ru As New recording_utils
            If Not ru.cancelRecording(button_dont_record.CommandArgument) Then
                error_text.Text &= "<br>" & ru.lastError
                error_text.Visible = True
                Exit Sub
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command." & "<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' createSeriesRecording receives the whole schedule entry and the Response object; failure
    ''' redraws the details, as for a single recording.
    ''' </summary>
    Private Sub button_record_series_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_record_series.Click
        Try
            If g Is Nothing Then loadGuide()

            Dim sched As ehiProxy.ScheduleEntry = g.GetScheduleEntry(button_record_series.CommandArgument)
            Dim ru As New recording_utils
            If Not ru.createSeriesRecording(sched, Response) Then
                error_text.Text &= "<br>" & ru.lastError
                error_text.Visible = True
                showProgramDetailsMCE(button_record_series.CommandArgument)
                Exit Sub
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the series by recording item id; on success the host refreshes through state_change.
    ''' </summary>
    Private Sub button_cancel_series_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_cancel_series.Click
        Try
            Dim ru As New recording_utils
            If Not ru.cancelSeries(button_cancel_series.CommandArgument) Then
                error_text.Text &= "<br>" & ru.lastError
                error_text.Visible = True
                Exit Sub
            Else
                RaiseEvent state_change()
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command." & "<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub
End Class
