Imports HttpUtility = System.Web.HttpUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Home page code-behind. It shows the current time and date, turns optional menu rows on or off
''' from appSettings, and lists recently recorded and upcoming scheduled recordings read through the
''' ehiProxy recording API.
''' </summary>
Public Class _default
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents recommend_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents media_row As System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Details panel for scheduled programs; its state_change event makes the page rebuild both
    ''' recording lists.
    ''' </summary>
    Protected WithEvents program_info1 As webguide3.program_info
    Protected WithEvents Hyperlink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents keyword As System.Web.UI.WebControls.TextBox
    Protected WithEvents search_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents message_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents date_label As System.Web.UI.WebControls.Label
    Protected WithEvents message_label As System.Web.UI.WebControls.Label
    Protected WithEvents time_label As System.Web.UI.WebControls.Label
    Protected WithEvents program_info_recorded1 As webguide3.program_info_recorded1
    Protected WithEvents recent_plaecholder As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' Receives every row that loadEntries and Page_Load's error handler emit as raw &lt;tr&gt;
    ''' markup, so the markup around it must be an open table.
    ''' </summary>
    Protected WithEvents items_placeholder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents settings_row As System.Web.UI.HtmlControls.HtmlTableRow

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Filled lazily by loadRec on the first loadEntries call, then reused by every later call in
    ''' the same request, including the rebuild in program_info1_state_change.
    ''' </summary>
    Private rec As ehiProxy.RecordingML
    ''' <summary>
    ''' Read once when the page object is constructed; it caps how many rows each of the two lists
    ''' shows.
    ''' </summary>
    Dim row_count As Integer = CInt(Configuration.ConfigurationSettings.AppSettings("homepage_rows"))
    Private g As Microsoft.Ehome.Epg.Guide

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Redirects to the password page unless the session is logged in, the client address is
        ' excluded, or no password is configured; an empty password setting turns the check off.
        If Not (Session("logged_in") = 1) And Not isExcludedAddress(Request.UserHostAddress) And Not (Configuration.ConfigurationSettings.AppSettings("password") = "") Then
            Me.SmartNavigation = False
            Response.Redirect("password.aspx")
        End If

        ' Only the exact string "true" turns smart navigation on.
        If Configuration.ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If
        message_row.Visible = False
        If Not IsPostBack Then
            message_row.Visible = False
        End If

        ' CBool parses the appSettings string, so the value must be a Boolean literal such as True
        ' or False.
        If CBool(Configuration.ConfigurationSettings.AppSettings("schedule_exchange")) = True Then
            recommend_row.Visible = True
        Else
            recommend_row.Visible = False
        End If

        ' The media row is shown only when a video folder is configured.
        If Configuration.ConfigurationSettings.AppSettings("video_folder") <> "" Then
            media_row.Visible = True
        Else
            media_row.Visible = False
        End If

        If CBool(Configuration.ConfigurationSettings.AppSettings("disable_settings_page")) Then
            settings_row.Visible = False
        Else
            settings_row.Visible = True
        End If

        'Fix the time and date
        time_label.Text = Now.ToShortTimeString
        ' "D" is the long date pattern of the current culture.
        date_label.Text = Format(Now, "D")
        ' Recent recordings come first, then a spacer row, then scheduled ones. If either call
        ' throws, the full exception goes into an HTML comment and an error row is appended after
        ' any rows already added.
        Try
            loadEntries(row_count, True)
            items_placeholder.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 7pt;"">&nbsp;&nbsp;</td></tr>"))
            loadEntries(row_count, False)
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
            items_placeholder.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
            items_placeholder.Controls.Add(New LiteralControl("Error loading data from MCE"))
            items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
            items_placeholder.Controls.Add(New LiteralControl("<tr><td width=100% class=""search_row"" colspan=2 >"))
            items_placeholder.Controls.Add(New LiteralControl("View source for details"))
            items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
        End Try
    End Sub


    ''' <summary>
    ''' Returns True whenever it returns, because the Try block holds only that assignment.
    ''' </summary>
    Function checkWrite() As Boolean
        Dim s As New DataSet
        Try
            checkWrite = True
        Catch ex As Exception
            checkWrite = False
        End Try
    End Function

    ''' <summary>
    ''' Asks ResourceMgr for a RecordingDispatcher through a ByRef argument, then asks that
    ''' dispatcher for the RecordingML stored in rec. Access denial redirects to configure.htm.
    ''' Other errors are only written as an HTML comment and leave rec Nothing, so the rec access in
    ''' loadEntries then throws.
    ''' </summary>
    Sub loadRec()
        Try
            Dim rm As New ehiProxy.ResourceMgr
            Dim rd As ehiProxy.RecordingDispatcher

            rm.GetRecordingDispatcher(rd)
            rd.GetRecordingML(rec)
            rd = Nothing
            rm = Nothing
        Catch ex As UnauthorizedAccessException
            Response.Redirect("configure.htm")
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
    End Sub

    ''' <summary>
    ''' Renders one section: a header row, at most max_rows program rows, then a "more" link row.
    ''' recent=True lists completed recordings newest first. recent=False lists pending or recording
    ''' items earliest first, using the DVRSTATE flags OR'd together.
    ''' </summary>
    Sub loadEntries(ByVal max_rows As Integer, ByVal recent As Boolean)
        If rec Is Nothing Then
            Call loadRec()
        End If
        Dim items As ehiProxy.IRecordingScheduleItemsIDs
        If recent Then
            items = rec.RecordingScheduleItems.ItemsWithState(ehiProxy.DVRSTATE.s_COMPLETED)
        Else
            items = rec.RecordingScheduleItems.ItemsWithState(ehiProxy.DVRSTATE.s_PENDING_ACTIVE Or ehiProxy.DVRSTATE.s_PENDING_OK Or ehiProxy.DVRSTATE.s_RECORDING)
        End If
        Dim table1 As New System.Data.DataTable("entries")
        Dim row As System.Data.DataRow
        table1.Columns.Add("id", GetType(String))
        table1.Columns.Add("title", GetType(String))
        table1.Columns.Add("episodetitle", GetType(String))
        table1.Columns.Add("starttime", GetType(DateTime))
        table1.Columns.Add("endtime", GetType(DateTime))
        table1.Columns.Add("callsign", GetType(String))
        table1.Columns.Add("channelnum", GetType(String))
        table1.Columns.Add("extras", GetType(String))
        Dim conflict_string As String
        Dim warning As String
        ' Copies each schedule item into a DataTable so the DataView below can sort by start time.
        For Each i As ehiProxy.IRecordingScheduleItem In items
            row = table1.NewRow
            If recent Then
                row("id") = i.Id
            Else
                ' Scheduled items without a schedule entry ID fall back to their recording request
                ' ID, so every row gets an ID for getInfo.
                If i.ScheduleEntryID = "" Then
                    row("id") = i.RecordingRequestID
                Else
                    row("id") = i.ScheduleEntryID
                End If
            End If
            row("title") = i.Title
            ' DataRow column lookup ignores case, so "EpisodeTitle" writes the "episodetitle"
            ' column.
            row("EpisodeTitle") = i.EpisodeTitle
            row("starttime") = i.StartTime
            row("endtime") = i.EndTime
            row("callsign") = i.CallSign
            row("channelnum") = i.ChannelNum
            ' Only items in the conflict state get an extras value; all other rows keep DBNull
            ' there, which the render loop checks.
            If i.State = ehiProxy.DVRSTATE.s_FAILED_PENDING_CONFLICTS Then
                conflict_string = ""
                warning = ""
                For Each j As ehiProxy.IRecordingScheduleItem In i.Conflicts
                    ' Each conflicting item adds two lines to the tooltip: its title with any
                    ' quoted episode title, then its local start and end times with call sign and
                    ' channel.
                    conflict_string &= vbCrLf & j.Title & " - "
                    If j.EpisodeTitle <> "" Then
                        ' Apostrophes are removed from the episode title because the tooltip ends
                        ' up in a single-quoted title attribute.
                        conflict_string &= """" & j.EpisodeTitle.Replace("'", "") & """ "
                    End If
                    conflict_string &= vbCrLf & Format(j.StartTime.ToLocalTime, "ddd, MMM d  h:mm tt") & " - " & Format(j.EndTime.ToLocalTime, "h:mm tt") & " (" & j.CallSign & " " & j.ChannelNum & ")"
                Next
                ' The xxxxx placeholder in the image name is replaced below with the icon that
                ' matches the request type.
                warning = "<img src='images/xxxxx.gif' align=middle title='Schedule conflicts with:" & HttpUtility.HtmlEncode(conflict_string) & "'>"

                ' Manual or one-time requests get the single-warning icon; any other request type
                ' gets the series icon.
                If recording_utils.isManualRequest(i.RecordingRequest) Or recording_utils.isOneTimeRequest(i.RecordingRequest) Then
                    warning = warning.Replace("xxxxx", "warning_single")
                Else
                    warning = warning.Replace("xxxxx", "warning_series")
                End If
                row("extras") = warning
            End If
            table1.Rows.Add(row)
        Next
        Dim view As New DataView(table1)
        Dim header As String = ""
        If recent Then
            header = utility.GetString(Application, "home_recently_recorded")
            view.Sort = "starttime desc"
        Else
            header = utility.GetString(Application, "home_scheduled_recordings")
            view.Sort = "starttime asc"
        End If
        items_placeholder.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
        items_placeholder.Controls.Add(New LiteralControl(header))
        items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
        Dim count As Integer = 0
        For Each i As DataRowView In view
            ' Because the view is already sorted, stopping at max_rows keeps the newest or the
            ' soonest items. With max_rows = 0, only the header and the "more" row appear.
            If count < max_rows Then
                count = count + 1
                Dim new_link2 As HyperLink
                new_link2 = New HyperLink
                ' "javascript:;" keeps the link from navigating, so the click only runs the
                ' client-side getInfo call with the ID and the recent flag.
                new_link2.NavigateUrl = "javascript:;"
                If recent Then
                    new_link2.Attributes.Add("onclick", "getInfo('" & i("id") & "',true);")
                Else
                    new_link2.Attributes.Add("onclick", "getInfo('" & i("id") & "',false);")
                End If

                new_link2.Text = HttpUtility.HtmlEncode(i("title"))
                If i("episodetitle") <> "" Then
                    new_link2.Text &= ": """ & HttpUtility.HtmlEncode(i("episodetitle")) & """"
                End If
                Dim day_date As String
                Dim tooltip As String
                Try
                    ' A start time that falls on today, after ToLocalTime, shows only the time.
                    ' Any other day is formatted with the localized global_day_date_short pattern.
                    If i("starttime").ToLocalTime.ToShortDateString = Now.ToShortDateString Then
                        day_date = i("starttime").ToLocalTime.ToShortTimeString
                    Else
                        day_date = Format(i("starttime").ToLocalTime, utility.GetString(Application, "global_day_date_short"))
                    End If
                    tooltip = utility.FormatTooltip(CDate(i("starttime")), CDate(i("endtime")), CStr(i("callsign")), CStr(i("channelnum")))
                Catch ex As Exception
                    Response.Write("<!-- Error: " & ex.ToString & " -->")
                End Try
                items_placeholder.Controls.Add(New LiteralControl("<tr title=""" & HttpUtility.HtmlEncode(tooltip) & """><td width=80% class=""search_row"">"))
                items_placeholder.Controls.Add(new_link2)
                items_placeholder.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
                ' Extras are added unencoded because they are image markup built above, whose
                ' tooltip text was already HTML-encoded.
                If i("extras") IsNot System.DBNull.Value Then
                    items_placeholder.Controls.Add(New LiteralControl(i("extras") & "&nbsp;"))
                End If
                items_placeholder.Controls.Add(New LiteralControl(day_date & "</td></tr>"))
            Else
                Exit For
            End If
        Next
        items_placeholder.Controls.Add(New LiteralControl("<tr title=""More Programs...""><td width=80% class=""search_row"" colspan=2>"))
        Dim more_link As New Hyperlink
        more_link.Text = utility.GetString(Application, "home_more_link")
        If recent Then
            ' Recent and scheduled lists link to the same recordings page; the scheduled=1 query
            ' parameter selects the scheduled view.
            more_link.NavigateUrl = "recordings.aspx"
        Else
            more_link.NavigateUrl = "recordings.aspx?scheduled=1"
        End If
        items_placeholder.Controls.Add(more_link)
        items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
    End Sub

    ''' <summary>
    ''' Catches commands bubbled up from child LinkButtons. The type-name test matches only
    ''' LinkButton itself, not derived types. "program" and "recorded" commands each fill one
    ''' details panel and hide the other. The return value is never assigned, so the function
    ''' returns False.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, _
                                               ByVal args As EventArgs) As Boolean
        MyBase.OnBubbleEvent(source, args)
        Dim button_arg As Web.UI.WebControls.LinkButton
        If source.GetType.ToString = "System.Web.UI.WebControls.LinkButton" Then
            button_arg = CType(source, System.Web.UI.WebControls.LinkButton)
            If button_arg.CommandName = "program" And button_arg.CommandArgument <> "" Then
                program_info1.showProgramDetailsMCE(button_arg.CommandArgument)

                program_info1.Visible = True
                program_info_recorded1.Visible = False
            ElseIf button_arg.CommandName = "recorded" And button_arg.CommandArgument <> "" Then
                program_info_recorded1.showProgramDetails(button_arg.CommandArgument)
                program_info1.Visible = False
                program_info_recorded1.Visible = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs when the details panel reports a change. It clears the placeholder so Page_Load's rows
    ''' are not duplicated, rebuilds both lists from the same rec object without a Try, so errors
    ''' here propagate, and then hides the panel.
    ''' </summary>
    Private Sub program_info1_state_change() Handles program_info1.state_change
        items_placeholder.Controls.Clear()
        loadEntries(row_count, True)
        items_placeholder.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 7pt;"">&nbsp;&nbsp;</td></tr>"))
        loadEntries(row_count, False)
        program_info1.Visible = False
    End Sub

End Class
