' Lets a viewer change an existing recording request, named by the numeric req_id attribute on the
' control's tag, and lists its upcoming scheduled episodes. Page_Load fills the shared rec field
' through loadRec, and on first display fills the option lists before showProgramDetails
' preselects the request's current settings, because selection needs the items to exist.
' showProgramDetails then fills the channel list and calls showPrograms to write the episode rows.
' Each button handler passes the choices to recording_utils, redirects to "./" on success, or
' appends the returned error text to error_text.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Ehome.Epg
Imports System.IO
Public Class edit_request
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents program_title As System.Web.UI.WebControls.Label
    Protected WithEvents program_description As System.Web.UI.WebControls.Label
    Protected WithEvents program_time As System.Web.UI.WebControls.Label
    Protected WithEvents program_genre As System.Web.UI.WebControls.Label
    Protected WithEvents program_rating As System.Web.UI.WebControls.Label
    Protected WithEvents program_rating_reasons As System.Web.UI.WebControls.Label
    Protected WithEvents credits As System.Web.UI.WebControls.Label
    Protected WithEvents error_text As System.Web.UI.WebControls.Label
    Protected WithEvents program_info_holder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents keepuntil_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents quality_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents pre_padding_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents post_padding_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents save_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents list_holder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents cancel_series_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents dont_record_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dont_record_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents record_series_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cancel_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents header_label As System.Web.UI.WebControls.Label
    Protected WithEvents channel_list As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents keepupto_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Dropdownlist1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Dropdownlist2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents series_table As System.Web.UI.HtmlControls.HtmlTableCell

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Recording store read by showProgramDetails and showPrograms. It is an instance field, so it
    ''' starts empty on every request and Page_Load reloads it.
    ''' </summary>
    Dim rec As ehiProxy.RecordingML
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' rec is loaded before anything else. The lists and details are built only on first display.
    ''' On a postback, the list items and selections that were already rendered are what the
    ''' handlers read. The header and save labels are set again on every load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If rec Is Nothing Then loadRec()
        If (Not IsPostBack) Then
            fill_dropdowns()
            ' The IsNumeric check keeps the CInt inside showProgramDetails from throwing on a
            ' missing or non-numeric attribute. With such a value, no request details are shown.
            If IsNumeric(Me.Attributes.Item("req_id")) Then
                showProgramDetails(Me.Attributes.Item("req_id"))
            End If
        End If
        record_series_row.Visible = False
        save_button.Text = GetString(Application, "request_edit_save_button")
        header_label.Text = utility.GetString(Application, "request_edit_title")

    End Sub

    ''' <summary>
    ''' The resource manager fills disp through its argument, and the dispatcher then fills rec the
    ''' same way. Only rec is kept once the local references are cleared.
    ''' </summary>
    Public Sub loadRec()
        Dim disp As ehiProxy.RecordingDispatcher
        Dim dispman As New ehiProxy.ResourceMgr
        dispman.GetRecordingDispatcher(disp)
        disp.GetRecordingML(rec)
        disp = Nothing
        dispman = Nothing
    End Sub

    ''' <summary>
    ''' The item values are the codes handed to updateRequest on save. Padding values are minutes,
    ''' negative before the start and positive after the end, and are converted to seconds on save.
    ''' The keep-up-to entry for as many as possible carries 0. This runs only on first display, so
    ''' calling it again would duplicate every item.
    ''' </summary>
    Public Sub fill_dropdowns()
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_edit_keep_until_space_needed"), -1))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_edit_keep_latest_recordings"), -3))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_edit_keep_until_i_watch"), -2))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_edit_keep_until_i_delete"), 0))

        quality_list.Items.Add(New ListItem(GetString(Application, "request_edit_quality_best"), 3))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_edit_quality_better"), 2))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_edit_quality_good"), 1))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_edit_quality_fair"), 0))

        pre_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_start_on_time"), 0))
        ' Round trip example: a stored HardPrePadding of -600 seconds becomes -600 / 60 = -10,
        ' which selects this entry, and saving sends -10 * 60 = -600 back.
        pre_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_start_5_before"), -5))
        pre_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_start_10_before"), -10))
        pre_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_start_15_before"), -15))

        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_on_time"), 0))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_5_after"), 5))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_10_after"), 10))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_15_after"), 15))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_30_after"), 30))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_1_hour_after"), 60))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_90_after"), 90))
        post_padding_list.Items.Add(New ListItem(GetString(Application, "request_edit_stop_2_hours_after"), 120))

        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_1"), 1))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_2"), 2))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_3"), 3))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_5"), 5))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_7"), 7))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_10"), 10))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_as_many"), 0))
    End Sub

    ''' <summary>
    ''' Item 0, Any Channel, is always added first. After it, only guide channels whose number
    ''' equals selected are added, so the list normally holds Any Channel plus the request's own
    ''' channel. Setting Environment.CurrentDirectory changes the working directory for the whole
    ''' process, not just this request, before the guide is initialized.
    ''' </summary>
    Public Sub fillChannels(ByVal selected As Integer)
        channel_list.Items.Add(New ListItem("Any Channel", 0))

        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"

        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim ta As New Microsoft.Ehome.Epg.Ehepgdat

        Dim epgGuide As Microsoft.Ehome.Epg.Guide = Microsoft.Ehome.Epg.Guide.CurrentEPG
        For Each ch As ehiProxy.Channel In epgGuide.Channels
            Dim foundone As Boolean = False

            If Not (ch Is Nothing) Then

                If (ch.Number = selected) Then

                    Dim cp As ListItem
                    ' If the channel's default service or its name cannot be read, the entry falls
                    ' back to the channel number alone.
                    Try
                        cp = New ListItem(ch.Number & " - " & Server.HtmlEncode(ch.DefaultService.Name), ch.Number)
                    Catch ex As Exception
                        cp = New ListItem(ch.Number, ch.Number)
                    End Try
                    channel_list.Items.Add(cp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every item is set explicitly, so exactly the matching items end up selected. The String
    ''' value is compared numerically against the Integer, so "-10" matches -10. If no item matches,
    ''' none is selected and the drop-down shows its first item.
    ''' </summary>
    Public Sub selectDropDown(ByVal dd As DropDownList, ByVal value As Integer)
        For Each i As ListItem In dd.Items
            If (i.Value = value) Then
                i.Selected = True
            Else
                i.Selected = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' This is the same exact-match selection as selectDropDown, applied to the channel radio list.
    ''' Value 0 picks Any Channel.
    ''' </summary>
    Public Sub selectListbox(ByVal dd As RadioButtonList, ByVal value As Integer)
        For Each i As ListItem In dd.Items
            If (i.Value = value) Then
                i.Selected = True
            Else
                i.Selected = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' An unknown id turns smart navigation off and redirects to "./". The id is stored in
    ''' ViewState because cancel_series_button_Click reads it there on a later postback. Padding is
    ''' stored in seconds and the lists hold minutes, hence the division by 60.
    ''' </summary>
    Public Sub showProgramDetails(ByVal id As String)
        If rec Is Nothing Then loadRec()
        Dim test As ehiProxy.IRecordingRequest
        test = rec.RecordingRequests.ItemWithID(CInt(id))
        If test Is Nothing Then
            Page.SmartNavigation = False
            Response.Redirect("./")
        End If
        Me.ViewState.Add("id", id)
        Me.program_title.Text = Server.HtmlEncode(test.Title)
        selectDropDown(keepuntil_list, test.KeepUntil)
        selectDropDown(quality_list, test.Quality)
        ' The quotient is converted to Integer when it is passed in. A stored value that is not
        ' one of the listed whole-minute amounts, such as 90 seconds, leaves no entry selected.
        selectDropDown(pre_padding_list, test.HardPrePadding / 60)
        selectDropDown(post_padding_list, test.HardPostPadding / 60)
        fillChannels(test.ChannelNum)
        selectListbox(channel_list, test.ChannelNum)
        ' Both branches hide the cancel-series and don't-record rows. Only the single-request
        ' branch also hides the series settings cell.
        If (recording_utils.isSingleRequest(test)) Then
            'This is a single request
            cancel_series_row.Visible = False
            series_table.Visible = False
            dont_record_row.Visible = False
            If (test.Programs.Count > 1) Then
                cancel_series_row.Visible = False
                dont_record_row.Visible = False
            End If
        Else
            ' Series-only settings are read through ISeriesRequest. If the cast or a property read
            ' throws, the error is swallowed and the selections already made stay in place.
            Try
                selectDropDown(keepupto_list, CType(test, ehiProxy.ISeriesRequest).MaxEpisodes)

                ' Choosing Any Channel (value 0) here is what makes save_button_Click send the
                ' any-channel flag as True.
                If (CType(test, ehiProxy.ISeriesRequest).AnyChannel = True) Then
                    selectListbox(channel_list, 0)
                Else
                    selectListbox(channel_list, test.ChannelNum)
                End If
            Catch ex As Exception
            End Try
            'this is a series request
            cancel_series_row.Visible = False
            dont_record_row.Visible = False
        End If
        showPrograms(CType(id, Integer))
    End Sub

    ''' <summary>
    ''' Collects the schedule items in the scheduled-to-record state whose RecordingRequestID equals
    ''' the request's Id. It sorts them with programRecDateCompareClass and writes one HTML table
    ''' row per item into list_holder.
    ''' </summary>
    Public Sub showPrograms(ByVal id As Integer)
        Dim req As ehiProxy.IRecordingRequest = rec.RecordingRequests.ItemWithID(id)
        Dim upcoming As New ArrayList
        Dim recordloop As Integer = 0
        For Each i As ehiProxy.IRecordingScheduleItem In rec.RecordingScheduleItems.ItemsWithState(ehiProxy.DVRSTATE.DVRSTATE_SCHEDULED_TO_RECORD)
            If i.RecordingRequestID = req.Id Then
                upcoming.Add(i)
            End If
        Next

        If Not upcoming Is Nothing Then
            Dim rdc As New programRecDateCompareClass(Response)
            upcoming.Sort(rdc)
            Dim mylabel As New Label
            mylabel.Text = "Schedule to record"
            Dim oldseriesname As String = ""
            Dim i As Integer = 0
            For Each element As ehiProxy.IRecordingScheduleItem In upcoming
                If Not element Is Nothing Then
                    ' Both button arguments are overwritten on each pass, so they end up holding
                    ' the ScheduleEntryID of the last item in sorted order. LinkButton keeps
                    ' CommandArgument across postbacks, so dont_record_button_Click still sees
                    ' that value.
                    Me.dont_record_button.CommandArgument = element.ScheduleEntryID
                    Me.cancel_series_button.CommandArgument = element.ScheduleEntryID

                    i += 1
                    Dim ihyp As New HyperLink
                    ihyp.NavigateUrl = "javascript:;"
                    ihyp.Attributes.Add("onclick", "getInfo('" & element.ScheduleEntryID & "');")
                    ' Text is rendered as raw HTML, so the episode title and description are
                    ' HTML-encoded here. The title is wrapped in quotes with two spaces after it,
                    ' and the description follows. If both are empty, the text becomes "Unknown
                    ' episode."
                    If Not element.EpisodeTitle = "" Then ihyp.Text = """" + Server.HtmlEncode(element.EpisodeTitle) + """" & "&nbsp;&nbsp;"
                    If Not element.Description = "" Then ihyp.Text = ihyp.Text + Server.HtmlEncode(element.Description)

                    If ihyp.Text = "" Then ihyp.Text = "Unknown episode."
                    Dim sdate As String
                    Try
                        Dim entryDateAndTime As Date
                        entryDateAndTime = element.StartTime
                        Dim entryDate As Date = entryDateAndTime.ToLocalTime
                        ' Comparing the short date strings compares local calendar days. A start
                        ' later today shows only the time, and any other day shows the weekday,
                        ' month and day in the "ddd, MMM d" pattern. If conversion throws, sdate
                        ' stays Nothing and the cell is left empty.
                        If entryDate.ToShortDateString = Date.Now.ToShortDateString() Then
                            sdate = entryDateAndTime.ToLocalTime.ToShortTimeString
                        Else
                            sdate = Format(entryDateAndTime.ToLocalTime, "ddd, MMM d")
                        End If
                    Catch ex As Exception
                    End Try
                    Dim progtext As String = ""
                    Try
                    Catch ex As Exception

                    End Try
                    ' Each row has two cells: the clickable episode text at 80% width, and the
                    ' right-aligned start text at 15% width.
                    list_holder.Controls.Add(New LiteralControl("<tr title=""" & progtext & """><td width=80% class=""search_row"">"))
                    list_holder.Controls.Add(ihyp)
                    list_holder.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
                    list_holder.Controls.Add(New LiteralControl(sdate & "</td></tr>"))

                End If
            Next
            ' A filler row is appended after the loop, so it is present even when nothing is
            ' scheduled.
            list_holder.Controls.Add(New LiteralControl("<tr height=""100%""><td width=80%>&nbsp;"))
            list_holder.Controls.Add(New LiteralControl("</td><td  width=15% nowrap align=right style=""cursor:default""></td></tr>"))
        End If
    End Sub

    ''' <summary>
    ''' The request id is read again from the tag attribute rather than ViewState. Padding minutes
    ''' are converted back to seconds, and a selected channel value of 0 becomes the any-channel
    ''' flag. An empty selection makes CDbl or CInt throw, and the Catch below shows the exception
    ''' text.
    ''' </summary>
    Private Sub save_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles save_button.Click
        Try
            Dim ru As New recording_utils
            If Not ru.updateRequest(CInt(Attributes.Item("req_id")), CInt(quality_list.SelectedValue), CInt(keepuntil_list.SelectedValue), CDbl(pre_padding_list.SelectedValue) * 60, CDbl(post_padding_list.SelectedValue) * 60, (CDbl(channel_list.SelectedValue) = 0), CInt(keepupto_list.SelectedValue)) Then
                error_text.Text = error_text.Text & ru.lastError
                error_text.Visible = True
            Else
                Response.Redirect("./")
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' The id comes from the ViewState entry written by showProgramDetails. If that entry is
    ''' missing or not numeric, -1 is passed and cancelSeries's result decides what is shown.
    ''' </summary>
    Private Sub cancel_series_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancel_series_button.Click
        Try
            Dim ru As New recording_utils
            Dim id As Integer = -1
            If IsNumeric(Me.ViewState("id")) Then
                id = CType(Me.ViewState("id"), Integer)
            End If
            If Not ru.cancelSeries(id) Then
                error_text.Text = error_text.Text & ru.lastError
                error_text.Visible = True
            Else
                Response.Redirect("./")
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Uses the ScheduleEntryID that showPrograms left in CommandArgument. If no items were
    ''' scheduled, the argument is empty, CInt throws, and the error message is shown.
    ''' </summary>
    Private Sub dont_record_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles dont_record_button.Click
        Try
            Dim ru As New recording_utils
            If Not ru.cancelRecording(CInt(dont_record_button.CommandArgument)) Then
                error_text.Text = error_text.Text & ru.lastError
                error_text.Visible = True
            Else
                Response.Redirect("./")
            End If
        Catch ex As Exception
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString
            error_text.Visible = True
        End Try
    End Sub
End Class
