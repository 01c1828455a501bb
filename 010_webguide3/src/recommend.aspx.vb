Imports System
Imports System.Collections
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.io

''' <summary>
''' Page that lists recommended programs. A region-based list from TopList is matched against the
''' local program guide, sorted by title or by date, and written out as table rows with a
''' recording-state icon and an airing time.
''' </summary>
Public Class recommend
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Recording object used to look up schedule items per airing; filled lazily by loadRec and,
    ''' like any page field, lives only for the current request.
    ''' </summary>
    Dim rec As ehiProxy.RecordingML

    Protected WithEvents error_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents items_placeholder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents group_by As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents reload As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents new_channel As System.Web.UI.HtmlControls.HtmlInputHidden

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents program_list As System.Web.UI.WebControls.DataList
    Protected WithEvents header_label As System.Web.UI.WebControls.Label
    Protected WithEvents channel_back As System.Web.UI.WebControls.LinkButton
    Protected WithEvents channel_forward As System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Shared by Page_Load, which calls sendList, and loadData, which calls getListByRegion to
    ''' fetch the XML list of program ids.
    ''' </summary>
    Dim tl As New TopList

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not CBool(ConfigurationSettings.AppSettings("schedule_exchange")) Then
        End If

        ' Not applies to the whole comparison, so the redirect happens only when the session is
        ' not marked logged in, the client address is not excluded, and a password is configured.
        ' Response.Redirect ends the request, so the list is never built for such a user.
        If Not Session.Item("logged_in") = 1 And Not isExcludedAddress(Request.UserHostAddress) And Not (CStr(ConfigurationSettings.AppSettings("password")) = "") Then
            Me.SmartNavigation = False
            Response.Redirect("password.aspx")
        End If

        ' Item 0 is the title choice and item 1 the date choice; only the display text is
        ' localized here, because loadData tests SelectedValue against "title".
        group_by.Items(0).Text = GetString(Application, "recommend_group_by_title")
        group_by.Items(1).Text = GetString(Application, "recommend_group_by_date")

        Me.ViewState.Item("me") = "me"

        ' The list is built here only on the first request. On postbacks the dynamically added
        ' rows are not recreated unless a handler (group_by or new_channel) calls loadData again.
        If Not IsPostBack Then
            Try
                ' A non-empty return is treated as failure: the text goes into an HTML comment and
                ' the error row is shown, but the list is still loaded.
                Dim error_message As String = tl.sendList(False, Nothing)
                If Not error_message = "" Then
                    Response.Write("<!-- " & error_message & "-->")
                    error_row.Visible = True
                End If
                Me.loadData()
            Catch ex As Exception
                Response.Write("<!-- " & ex.ToString & "-->")
                error_row.Visible = True
            End Try
        End If

        ' 1.1c HACK: Configure smart nav-- disabled for this page in release version to create guide cafe compatibility.
        ' for full information and full processing, set Smart Navigation to TRUE
        ' for performance and full nav history, set use_smart_nav to true in the config file.
        If ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            ' Decided after any password redirect, so it only affects pages that are actually
            ' rendered.
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If

    End Sub

    ''' <summary>
    ''' Asks the resource manager for a recording dispatcher, then asks that for the recording
    ''' object through a ByRef argument. On any exception rec stays Nothing and the error is only
    ''' emitted as an HTML comment; loadData then finds no schedule items and shows no state icons.
    ''' </summary>
    Public Sub loadRec()
        Try
            Dim obj As Object
            Dim rmc As New ehiProxy.ResourceMgrClass
            Dim rdc As ehiProxy.RecordingDispatcher
            rmc.GetRecordingDispatcher(rdc)
            rdc.GetRecordingML(obj)
            rec = obj
            rdc = Nothing
            rmc = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
    End Sub

    Public Sub loadData()

        ' Reuses an already loaded recording object within the same request, so calling loadData
        ' twice does not repeat the lookup.
        If rec Is Nothing Then
            Me.loadRec()
        End If

        'initialize MCE
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(System.Environment.SpecialFolder.System)).Parent.FullName & "\ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim db As New Microsoft.Ehome.Epg.Ehepgdat
        Dim g As Microsoft.Ehome.Epg.Guide = Microsoft.Ehome.Epg.Guide.CurrentEPG

        header_label.Text = GetString(Application, "recommend_page_title")
        header_label.ToolTip = GetString(Application, "recommend_page_title_tooltip")

        Dim STR_xml_data As String
        ' The XML list is fetched once per page and kept in view state, so a regroup or channel
        ' postback re-sorts the same list without fetching it again. The region is the server's
        ' two-letter code, such as "US".
        If Me.ViewState("data") Is Nothing Then
            STR_xml_data = tl.getListByRegion(System.Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName, Nothing)
            Me.ViewState("data") = STR_xml_data
        Else
            STR_xml_data = Me.ViewState("data")
        End If

        Dim xml_reader As StringReader
        xml_reader = New System.IO.StringReader(STR_xml_data)

        Dim data_set As DataSet
        data_set = New DataSet()

        ' ReadXml infers the schema, so the first table must carry a "prid" column for the loop
        ' below.
        data_set.ReadXml(xml_reader)

        'get programs from MCI
        Dim progs As New ArrayList

        Dim r As DataRow
        For Each r In data_set.Tables(0).Rows
            ' An id containing "<" is looked up directly as a schedule entry. Any other id is
            ' treated as a program, and its next schedule entry is used. Ids the guide cannot
            ' resolve, or programs with no upcoming airing, are silently dropped.
            If r("prid").indexOf("<") > -1 Then
                Dim se As ehiProxy.ScheduleEntry = g.GetScheduleEntry(r("prid"))
                If Not (se Is Nothing) Then progs.Add(se)
            Else
                Dim p As ehiProxy.Program = g.GetProgram(r("prid"))
                If Not (p Is Nothing) Then
                    If Not (p.GetNextScheduleEntry Is Nothing) Then
                        progs.Add(p.GetNextScheduleEntry)
                    End If
                End If
            End If
        Next

        Dim ptc As New programTitleCompareClass
        Dim pdc As New programDateCompareClass

        ' Any value other than "title", including no selection, sorts by start time.
        If group_by.SelectedValue = "title" Then
            progs.Sort(ptc)
        Else
            progs.Sort(pdc)
        End If

        ' Holds the previous row's title, so a header row is emitted each time the title changes.
        ' Under date sorting the titles interleave; a sequence A, B, A yields three headers, with
        ' A appearing twice.
        Dim lastTitle As String = ""

        Dim prog As ehiProxy.ScheduleEntry
        For Each prog In progs
            If Not prog Is Nothing AndAlso Not prog.Program Is Nothing Then

                Dim label As New Label
                label.Text = prog.Program.Title

                If Not prog.Program.Title = lastTitle Then
                    ' A spacer row separates groups but is skipped before the first header, while
                    ' lastTitle is still empty.
                    If Not lastTitle = "" Then ' don't put in the break for the 1st record
                        items_placeholder.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 6pt;"">&nbsp;&nbsp;</td></tr>"))
                    End If
                    items_placeholder.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
                    items_placeholder.Controls.Add(label)
                    items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
                    lastTitle = prog.Program.Title
                End If

                ' The link runs no navigation of its own; the onclick passes the schedule entry id
                ' to the client-side getInfo function.
                Dim LinkButton1 As New HyperLink
                LinkButton1.NavigateUrl = "javascript:;"
                LinkButton1.Attributes.Add("onclick", "getInfo('" & prog.Id & "',false);")
                ' With episode title "Pilot" and description "Lost" the text becomes "Pilot" in
                ' quotes, two non-breaking spaces, then "Lost". If both are empty, the localized
                ' unknown-episode string is used instead.
                If Not prog.Program.EpisodeTitle = "" Then LinkButton1.Text = """" & prog.Program.EpisodeTitle & """&nbsp;&nbsp;"
                If Not prog.Program.Description = "" Then LinkButton1.Text += prog.Program.Description
                If LinkButton1.Text = "" Then LinkButton1.Text = GetString(Application, "global_unknown_episode")

                Dim state_string As String = ""
                'check if this prog/ep has a scheduleitem
                Dim sched_item As ehiProxy.IRecordingScheduleItem = Nothing
                ' A failed lookup, including one where rec is Nothing, leaves sched_item Nothing,
                ' so the row gets no state icon.
                Try
                    sched_item = rec.RecordingScheduleItems.ItemWithScheduleEntry(prog.Id)
                Catch ex As Exception
                    ' do nothing.
                End Try
                If Not IsNothing(sched_item) Then

                    ' Each branch builds an img tag with the placeholder "xxxxx". The placeholder
                    ' is then replaced with a single-recording image for manual or one-time
                    ' requests, and a series image otherwise. States matching none of the three
                    ' branches get no icon.
                    If sched_item.State = 512 Then
                        Dim conflict_description As String = ""
                        Dim conflict_item As ehiProxy.IRecordingScheduleItem
                        For Each conflict_item In sched_item.Conflicts()
                            conflict_description += ControlChars.CrLf + conflict_item.Title + " - "
                            If Not conflict_item.EpisodeTitle = "" Then
                                conflict_description += """" + conflict_item.EpisodeTitle + """ "
                            End If
                            ' Each conflicting item adds a line with its title and quoted episode
                            ' title. A second line follows with its start time adjusted by the
                            ' pre-padding, its end time adjusted by the post-padding, and the call
                            ' sign and channel number.
                            conflict_description += ControlChars.CrLf _
                                    + CStr(Format(conflict_item.StartTime.ToLocalTime.AddSeconds(-conflict_item.HardPrePadding), "ddd, MMM d  h:mm tt")) _
                                    + " - " _
                                    + CStr(Format(conflict_item.EndTime.ToLocalTime.AddSeconds(-conflict_item.HardPostPadding), "h:mm tt")) _
                                    + " (" + conflict_item.CallSign + " " + CStr(conflict_item.ChannelNum) + ")"
                        Next
                        ' Apostrophes are encoded so a conflicting title cannot end the
                        ' single-quoted title attribute early.
                        state_string = "<img src='images/xxxxx.gif' align=middle title='Schedule conflicts with:" + conflict_description.Replace("'", "&#39;") + "'>"
                        If isManualRequest(sched_item.RecordingRequest) = True Or isOneTimeRequest(sched_item.RecordingRequest) = True Then
                            state_string = state_string.Replace("xxxxx", "warning_single")
                        Else
                            state_string = state_string.Replace("xxxxx", "warning_series")
                        End If
                    ElseIf sched_item.State = ehiProxy.DVRSTATE.SCHED_ACTIVE Or sched_item.State = ehiProxy.DVRSTATE.SCHED_TUNERPENDING Then
                        state_string = "<img src='images/xxxxx.gif'>"
                        If isManualRequest(sched_item.RecordingRequest) = True Or isOneTimeRequest(sched_item.RecordingRequest) = True Then
                            state_string = state_string.Replace("xxxxx", "recordsingle")
                        Else
                            state_string = state_string.Replace("xxxxx", "recordseries")
                        End If
                    ElseIf sched_item.State = 4096 Then
                        state_string = "<img src='images/xxxxx.gif' title='Another airing was already recorded.'>"
                        If isManualRequest(sched_item.RecordingRequest) = True Or isOneTimeRequest(sched_item.RecordingRequest) = True Then
                            state_string = state_string.Replace("xxxxx", "recordsingle_skip")
                        Else
                            state_string = state_string.Replace("xxxxx", "recordseries_skip")
                        End If
                    End If

                End If

                ' Shows only the time for airings on today's local date; otherwise it uses the
                ' localized day-and-date format. If formatting throws, time stays Nothing and the
                ' cell shows no time.
                Dim time As String
                Try
                    If prog.StartTime.ToLocalTime.ToShortDateString = Now.ToShortDateString Then
                        time = CStr(prog.StartTime.ToLocalTime.ToShortTimeString)
                    Else
                        time = CStr(Format(prog.StartTime.ToLocalTime, GetString(Application, "global_day_date_short")))
                    End If

                Catch ex As Exception
                    'do nothing
                End Try

                Dim titleString As String = ""

                Try
                    ' Tooltip for the whole row; left empty when the entry has no channel or
                    ' service to read.
                    titleString = utility.FormatTooltip(prog.StartTime, prog.EndTime, prog.Channel.PrimaryService.CallSign, CStr(prog.Channel.Number))
                Catch ex As Exception
                    ' does not have channel numbers (non-essential).
                End Try

                ' Each entry is one row: the link in an 80% cell, then a right-aligned cell
                ' holding the optional state icon followed by the time.
                items_placeholder.Controls.Add(New LiteralControl("<tr title=""" & titleString & """><td width=80% class=""search_row"">"))
                items_placeholder.Controls.Add(LinkButton1)
                items_placeholder.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
                If Not state_string = "" Then items_placeholder.Controls.Add(New LiteralControl(state_string & "&nbsp;"))
                items_placeholder.Controls.Add(New LiteralControl(time & "</td></tr>"))

            End If
        Next

    End Sub

    ''' <summary>
    ''' Re-sorts and rebuilds the rows from the view-state copy of the list after the grouping
    ''' choice changes.
    ''' </summary>
    Private Sub group_by_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles group_by.SelectedIndexChanged
        Me.loadData()
    End Sub

    Sub databind_link(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CType(sender, HyperLink).Attributes.Add("onclick", "getInfo('" & CType(sender, HyperLink).Attributes.Item("sched_id") & "',false);")
    End Sub

    ''' <summary>
    ''' Orders schedule entries by StartTime through late binding. Any exception, such as a Nothing
    ''' argument, makes x sort before y.
    ''' </summary>
    Public Class programDateCompareClass
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                Return Comparer.Default.Compare(x.StartTime, y.StartTime)
            Catch e As Exception
                Return -1
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Compares by program title first, then by episode title, both case-insensitively, and finally
    ''' by start time. Any exception during late binding returns -1.
    ''' </summary>
    Public Class programTitleCompareClass
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                If x.program.Title = y.program.Title Then
                    If x.program.EpisodeTitle = y.program.EpisodeTitle Then
                        Return Comparer.Default.Compare(x.StartTime, y.StartTime)
                    Else
                        Return (New CaseInsensitiveComparer).Compare(x.program.EpisodeTitle, y.program.EpisodeTitle)
                    End If
                Else
                    Return (New CaseInsensitiveComparer).Compare(x.program.Title, y.program.Title)
                End If
            Catch e As Exception
                Return -1
            End Try
        End Function
    End Class

    Private Sub reload_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles reload.ServerChange

    End Sub

    ''' <summary>
    ''' A change to the hidden new_channel field on postback rebuilds the list, which also restores
    ''' the rows that Page_Load does not recreate on postbacks.
    ''' </summary>
    Private Sub new_channel_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles new_channel.ServerChange
        Me.loadData()
    End Sub

End Class
