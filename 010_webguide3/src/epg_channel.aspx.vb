' Shows one channel's guide listings for the next seven days, with links to the neighbouring
' channels and an icon for each show's recording state. Page_Load applies the password gate and,
' when an id is given, calls loadChannel. loadChannel fills the shared rec field through loadRec
' on first use, initialises the guide, and builds a DataTable with one row per scheduled program.
' It then binds that table to program_list. databind_link is public so the list's markup can
' attach it to each row's hyperlink.
Imports System
Imports ehiProxy
Imports Microsoft.Ehome.Epg
Imports System.Web
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.IO

Public Class epg_channel
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents program_list As System.Web.UI.WebControls.DataList
    Protected WithEvents header_label As System.Web.UI.WebControls.Label
    Protected WithEvents channel_forward As System.Web.UI.WebControls.HyperLink
    Protected WithEvents channel_back As System.Web.UI.WebControls.HyperLink

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object
    Private rec As RecordingML

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The gate applies only when all three hold: the session is not logged in, the client
        ' address is not listed as a whole entry in the exclude_ips setting, and a password is
        ' configured. An empty password turns the gate off.
        If (Not (Session("logged_in") = 1) And Not isExcludedAddress(Request.UserHostAddress) And Not ConfigurationSettings.AppSettings("password") = "") Then
            Me.SmartNavigation = False
            Response.Redirect("password.aspx")
        End If
        Me.ViewState("me") = "me"

        ' The page body is filled only when an id is present; without one, the header, links and
        ' list stay as declared in the markup.
        If Not Request("id") = "" Then
            loadChannel(CInt(CStr(Request("id"))))
        End If


        ' This runs after loadChannel, so the configured setting decides smart navigation for the
        ' rendered page.
        If ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If

    End Sub

    ''' <summary>
    ''' Fills rec from the recording dispatcher. On failure the exception text goes into an HTML
    ''' comment and rec stays Nothing; the lookup in loadChannel tolerates that.
    ''' </summary>
    Sub loadRec()
        Dim rd As RecordingDispatcher
        Try
            Dim recmgr As New ResourceMgrClass()
            recmgr.GetRecordingDispatcher(rd)
            rd.GetRecordingML(rec, False)
            rd = Nothing
            recmgr = Nothing
        Catch e As Exception
            Response.Write("<!-- Error: " & e.ToString() & " -->")
        End Try
    End Sub

    Sub loadChannel(ByVal channel_id As Integer)

        If rec Is Nothing Then loadRec()

        ' The working directory is set before Guide.Initialize to the ehome folder beside the
        ' system folder. For example, C:\Windows\system32 gives C:\Windows\ehome.
        ' Environment.CurrentDirectory is process-wide, so this affects the whole worker process.
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"
        Guide.Initialize() ' don't forget!

        Dim ehepg_data As New Ehepgdat

        Dim epg_guide As Guide = Guide.CurrentEPG

        Dim current_channel As ehiProxy.Channel = epg_guide.GetChannelByNumber(channel_id)
        ' An unknown channel number leaves the header, the links and the list unfilled.
        If current_channel Is Nothing Then Exit Sub

        header_label.Text = current_channel.Number & " - " & current_channel.DefaultService.Name
        If Not current_channel.DefaultService.Affiliation = "" Then
            header_label.Text &= " (" & current_channel.DefaultService.Affiliation & ")"
        End If

        ' The neighbours wrap around the channel list. With numbers 2, 4 and 7, id 2 gives prev 7
        ' and next 4, and id 7 gives prev 4 and next 2. A single channel points both links at
        ' itself. If the number isn't found in Channels, both stay 0.
        Dim prev_channel As Integer = 0
        Dim next_channel As Integer = 0

        Dim channel_item As ehiProxy.Channel
        Dim channel_count As Integer
        For channel_count = 0 To epg_guide.Channels.Length - 1
            channel_item = epg_guide.Channels(channel_count)
            If channel_item.Number = channel_id Then
                If channel_count = 0 Then
                    prev_channel = epg_guide.Channels(epg_guide.Channels.Length - 1).Number
                Else
                    prev_channel = epg_guide.Channels(channel_count - 1).Number
                End If
                If channel_count = epg_guide.Channels.Length - 1 Then
                    next_channel = epg_guide.Channels(0).Number
                Else
                    next_channel = epg_guide.Channels(channel_count + 1).Number
                End If
            End If
        Next

        channel_back.NavigateUrl = "epg_channel.aspx?id=" & prev_channel
        channel_forward.NavigateUrl = "epg_channel.aspx?id=" & next_channel

        ' The column names are the fields the program_list template binds to.
        Dim dt As New DataTable("entries")

        dt.Columns.Add("id", GetType(String))
        dt.Columns.Add("title", GetType(String))
        dt.Columns.Add("episodetitle", GetType(String))
        dt.Columns.Add("description", GetType(String))
        dt.Columns.Add("starttime", GetType(String))
        dt.Columns.Add("endtime", GetType(DateTime))
        dt.Columns.Add("callsign", GetType(String))
        dt.Columns.Add("channelnum", GetType(String))
        dt.Columns.Add("extras", GetType(String))
        dt.Columns.Add("tooltip", GetType(String))

        Dim sched_entry As ScheduleEntry
        ' ShowsAt takes UTC bounds, covering now to seven days ahead. Entries without a Program
        ' are skipped.
        For Each sched_entry In current_channel.ShowsAt(Now.ToUniversalTime, Now.ToUniversalTime.AddDays(7))
            If Not sched_entry.Program Is Nothing Then
                Dim sched_row As DataRow = dt.NewRow

                sched_row("id") = Server.HtmlEncode(sched_entry.Id)
                sched_row("title") = sched_entry.Program.Title
                ' For example, Title "News" with episode "Late" gives News: "Late".
                If Not sched_entry.Program.EpisodeTitle = "" Then
                    sched_row("title") &= ": """ & sched_entry.Program.EpisodeTitle & """"
                End If
                sched_row("tooltip") = ""
                ' The tooltip is the quoted episode title, then " - " and the description when
                ' both exist. For example: "Late" - Headlines.
                If Not sched_entry.Program.EpisodeTitle = "" Then
                    sched_row("tooltip") &= """" & sched_entry.Program.EpisodeTitle & """"
                End If
                If Not sched_entry.Program.Description = "" Then
                    If sched_row("tooltip") <> "" Then sched_row("tooltip") &= " - "
                    sched_row("tooltip") &= sched_entry.Program.Description
                End If
                sched_row("tooltip") = sched_row("tooltip").replace("'", "")
                sched_row("EpisodeTitle") = sched_entry.Program.EpisodeTitle
                sched_row("description") = sched_entry.Program.Description
                ' Shows airing on today's local date show only the time, such as 8:00 PM. Others
                ' get the weekday first, such as Tuesday 8:00 PM.
                If sched_entry.StartTime.ToLocalTime.ToShortDateString = Now.ToShortDateString Then
                    sched_row("starttime") = sched_entry.StartTime.ToLocalTime.ToShortTimeString
                Else
                    sched_row("starttime") = Format(sched_entry.StartTime.ToLocalTime, "dddd") & " " & sched_entry.StartTime.ToLocalTime.ToShortTimeString
                End If


                Dim rec_sched As String
                rec_sched = ""
                Dim i_rec As ehiProxy.IRecordingScheduleItem = Nothing
                ' Any exception leaves i_rec as Nothing, and the row then gets no icon. This
                ' includes rec being Nothing after a failed loadRec.
                Try
                    i_rec = rec.RecordingScheduleItems.ItemWithScheduleEntry(sched_entry.Id)
                Catch e As Exception
                End Try

                If Not i_rec Is Nothing Then
                    If i_rec.State = 512 Then
                        Dim conflict_info As String = ""
                        Dim conflict As IRecordingScheduleItem
                        For Each conflict In i_rec.Conflicts
                            conflict_info &= vbNewLine & conflict.Title & " - "
                            If Not conflict.EpisodeTitle = "" Then
                                conflict_info &= """" & conflict.EpisodeTitle & """ "
                            End If
                            ' Each conflict adds two lines: the title with its quoted episode,
                            ' then its start with HardPrePadding seconds subtracted, its end with
                            ' HardPostPadding seconds subtracted, and the call sign and channel
                            ' number.
                            conflict_info &= vbNewLine & Format(conflict.StartTime.ToLocalTime.AddSeconds(-(conflict.HardPrePadding)), "ddd, MMM d  h:mm tt") & " - " & Format(conflict.EndTime.ToLocalTime.AddSeconds(-(conflict.HardPostPadding)), "h:mm tt") & " (" & conflict.CallSign & " " & conflict.ChannelNum & ")"
                        Next
                        ' The text is HTML-encoded and apostrophes become &#39; because the title
                        ' attribute is single-quoted. The xxxxx placeholder is replaced with the
                        ' image name below.
                        rec_sched = "<img src='images/xxxxx.gif' align=middle title='Schedule conflicts with:" & Server.HtmlEncode(conflict_info).Replace("'", "&#39;") & "'>"
                        ' Manual or one-time requests get the single images; every other request
                        ' gets the series images. The same test is used for all three states.
                        If recording_utils.isManualRequest(i_rec.RecordingRequest) Or recording_utils.isOneTimeRequest(i_rec.RecordingRequest) Then
                            rec_sched = rec_sched.Replace("xxxxx", "warning_single")
                        Else
                            rec_sched = rec_sched.Replace("xxxxx", "warning_series")
                        End If

                    ElseIf i_rec.State = DVRSTATE.DVRSTATE_SCHEDULED Or i_rec.State = DVRSTATE.DVRSTATE_RECORDING Then
                        rec_sched = "<img src='images/xxxxx.gif'>"
                        If recording_utils.isManualRequest(i_rec.RecordingRequest) Or recording_utils.isOneTimeRequest(i_rec.RecordingRequest) Then
                            rec_sched = rec_sched.Replace("xxxxx", "recordsingle")
                        Else
                            rec_sched = rec_sched.Replace("xxxxx", "recordseries")
                        End If
                    ElseIf i_rec.State = 4096 Then
                        ' The skip icons carry a fixed tooltip instead of conflict details.
                        rec_sched = "<img src='images/xxxxx.gif' title='Another airing was already recorded.'>"
                        If recording_utils.isManualRequest(i_rec.RecordingRequest) Or recording_utils.isOneTimeRequest(i_rec.RecordingRequest) Then
                            rec_sched = rec_sched.Replace("xxxxx", "recordsingle_skip")
                        Else
                            rec_sched = rec_sched.Replace("xxxxx", "recordseries_skip")
                        End If

                    End If
                End If
                ' extras stays empty when there is no schedule item or its state matches none of
                ' the branches.
                sched_row("extras") = rec_sched

                dt.Rows.Add(sched_row)
            End If
        Next
        Dim entries_view As DataView = New DataView(dt)
        program_list.DataSource = entries_view
        program_list.DataBind()
    End Sub

    Public Sub databind_link(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Reads the schedule id from the link's sched_id attribute and makes a click call getInfo
        ' with that id and false. The sender must be a HyperLink, or CType throws.
        CType(sender, HyperLink).Attributes.Add("onclick", "getInfo('" & CType(sender, HyperLink).Attributes("sched_id") & "',false);")

    End Sub

End Class
