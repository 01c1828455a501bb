Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ehiProxy
Imports ehRecObj.ehRecObj


''' <summary>
''' Code-behind page that lists either finished recordings or scheduled recordings as HTML table
''' rows built from literal controls. Rows can be grouped by title or by date.
''' </summary>
Public Class recordings
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Recording data source for this page instance. It stays Nothing until loadRec fills it, and
    ''' loadEntries fetches it only when it is still Nothing.
    ''' </summary>
    Private rec As RecordingML
    ''' <summary>
    ''' Set by loadEntries to "recorded" or "scheduled" to match the list it renders. It stays empty
    ''' until loadEntries runs.
    ''' </summary>
    Public view_mode As String = ""

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Not binds looser than =, so the first test is "logged_in is not 1". All three tests are
        ' evaluated because And does not short-circuit. A blank "password" setting turns the login
        ' requirement off entirely.
        If Not Session("logged_in") = 1 And Not isExcludedAddress(Request.UserHostAddress) And Not (System.Configuration.ConfigurationSettings.AppSettings("password") = "") Then
            Me.SmartNavigation = False
            ' Redirect with its default arguments ends the response, so nothing below runs for a
            ' visitor who is not logged in.
            Response.Redirect("password.aspx")
        End If


        If System.Configuration.ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If
        ' Button and list captions are localized through getString on every request, postbacks
        ' included. group_by must therefore already contain at least two items.
        recorded_button.Text = getString(Application, "recordings_recordings_button")
        scheduled_button.Text = getString(Application, "recordings_scheduled_button")
        add_button.Text = getString(Application, "recordings_add_recording_button")
        group_by.Items(0).Text = getString(Application, "recordings_group_by_title")
        group_by.Items(1).Text = getString(Application, "recordings_group_by_date")


        ' Only the first request loads data here. On postbacks the button and list handlers call
        ' loadEntries themselves, so the list is rebuilt once per request.
        If Not IsPostBack Then
            Try

                ' The query string value scheduled=1 opens the scheduled view; any other value
                ' shows finished recordings.
                If Request("scheduled") = "1" Then
                    loadEntries(1000, False)
                Else : loadEntries(1000, True)
                End If
            Catch ex As Exception
                ' The full exception text goes into an HTML comment, so the visible page shows
                ' only a generic error row.
                header_label.Text = "Error"
                Response.Write("<!-- Error: " & ex.ToString & " -->")
                recorded_items_placeholder.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
                recorded_items_placeholder.Controls.Add(New LiteralControl("Error loading data from MCE"))
                recorded_items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
                recorded_items_placeholder.Controls.Add(New LiteralControl("<tr><td width=100% class=""search_row"" colspan=2 >"))
                recorded_items_placeholder.Controls.Add(New LiteralControl("View source for details"))
                recorded_items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))

            End Try
        End If


    End Sub
    ''' <summary>
    ''' Gets a dispatcher from a new ResourceMgr and has it fill the rec field through the call
    ''' argument. A failure is written as an HTML comment and rec stays Nothing, which loadEntries
    ''' checks for.
    ''' </summary>
    Public Sub loadRec()
        Try
            Dim rd As IRecordingDispatcher
            Dim rm As New ResourceMgr


            rm.GetRecordingDispatcher(rd)
            rd.GetRecordingML(rec)
            rd = Nothing
            rm = Nothing
        Catch e As Exception
            Response.Write("<!-- Error: " & e.ToString & " -->")
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the recordings, copies them into a DataTable, sorts them through a DataView, and
    ''' writes at most max_rows rows into the placeholder for the chosen view. recent = True selects
    ''' finished recordings and False selects scheduled ones.
    ''' </summary>
    Public Sub loadEntries(ByVal max_rows As Integer, ByVal recent As Boolean)
        ' Remembers the mode so that group_by_SelectedIndexChanged can redraw the same view on a
        ' later postback.
        ViewState("recent") = recent
        If rec Is Nothing Then
            loadRec()
        End If
        If rec Is Nothing Then
            header_label.Text = "Error"
            recorded_items_placeholder.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >Error loading data from MCE</td></tr>"))
            Exit Sub
        End If
        ' remove_all=1 in the query string deletes every schedule item before the list is read, so
        ' the list shown afterwards reflects the removal.
        If Request("remove_all") = "1" Then
            rec.RecordingScheduleItems.RemoveAll()
        End If


        Dim recording_items As IRecordingScheduleItemsIDs
        If recent = True Then
            view_mode = "recorded"
            ' The state value passed here decides which items are returned: 96 for finished
            ' recordings and 33311 for scheduled ones.
            recording_items = rec.RecordingScheduleItems.ItemsWithState(96)
        Else
            view_mode = "scheduled"
            recording_items = rec.RecordingScheduleItems.ItemsWithState(33311)

        End If

        Dim dt As DataTable = New DataTable("entries")
        dt.Columns.Add("id", GetType(System.String))
        dt.Columns.Add("title", GetType(System.String))
        dt.Columns.Add("episodetitle", GetType(System.String))
        dt.Columns.Add("description", GetType(System.String))
        dt.Columns.Add("starttime", GetType(System.DateTime))
        dt.Columns.Add("endtime", GetType(System.DateTime))
        dt.Columns.Add("callsign", GetType(System.String))
        dt.Columns.Add("channelnum", GetType(System.String))
        dt.Columns.Add("extras", GetType(System.String))


        For Each current As IRecordingScheduleItem In recording_items
            Dim dr As DataRow = dt.NewRow()
            If recent Then
                ' Recorded rows are keyed by Id and scheduled rows by ScheduleEntryID. This is the
                ' id that getInfo later receives.
                dr("id") = current.Id
            Else : dr("id") = current.ScheduleEntryID
            End If
            dr("title") = current.Title
            ' DataRow column lookup ignores case when the name is unique, so this writes to the
            ' "episodetitle" column.
            dr("EpisodeTitle") = current.EpisodeTitle
            dr("description") = current.Description
            ' Both times are moved earlier by their padding in seconds. For example, a 600-second
            ' pre-padding turns a 20:00 start into 19:50.
            dr("starttime") = current.StartTime.AddSeconds(0 - current.HardPrePadding)
            dr("endtime") = current.EndTime.AddSeconds(0 - current.HardPostPadding)
            dr("callsign") = current.CallSign
            dr("channelnum") = current.ChannelNum

            ' Only items whose State is 512 get a conflict icon. Its tooltip lists each
            ' conflicting item's title, episode, times and channel.
            If current.State() = 512 Then
                Dim tooltip As String = ""
                Dim image As String = ""
                For Each conflict_current As IRecordingScheduleItem In current.Conflicts

                    tooltip = tooltip & ControlChars.CrLf & conflict_current.Title.Replace("'", "") & " - "

                    If Not conflict_current.EpisodeTitle = "" Then tooltip = tooltip & """" & conflict_current.EpisodeTitle.Replace("'", "") & """ "

                    tooltip = tooltip & ControlChars.CrLf & Format(conflict_current.StartTime.ToLocalTime, "ddd, MMM d  h:mm tt") & " - " & _
                        Format(conflict_current.EndTime.ToLocalTime, "h:mm tt") & " (" & conflict_current.CallSign & " " & conflict_current.ChannelNum & ")"
                Next

                ' "xxxxx" is a placeholder that is replaced below with the single or series
                ' warning image name.
                image = "<img src='images/xxxxx.gif' align=middle title='Schedule conflicts with:" & tooltip & "'>"

                If isManualRequest(current.RecordingRequest) Or isOneTimeRequest(current.RecordingRequest) Then
                    image = image.Replace("xxxxx", "warning_single")
                Else
                    image = image.Replace("xxxxx", "warning_series")
                End If

                dr("extras") = image

            End If
            dt.Rows.Add(dr)

        Next
        Dim dv As DataView
        dv = New DataView(dt)
        Dim sort As String
        sort = "starttime,title DESC"


        ' Title grouping sorts by title and then by start time. Date mode shows the newest
        ' recordings first, or the soonest scheduled items first.
        If group_by.SelectedValue = "title" Then
            dv.Sort = "title, starttime ASC"
        Else
            If recent Then
                dv.Sort = "starttime desc"
            Else
                dv.Sort = "starttime ASC"
            End If

        End If
        If recent Then
            header_label.Text = getString(Application, "recordings_recordings_title")
            scheduled_button_holder.Style("BACKGROUND-IMAGE") = "url(images/button.gif)"
            recorded_button_holder.Style("BACKGROUND-IMAGE") = "url(images/button_on.gif)"
        Else
            recorded_button_holder.Style("BACKGROUND-IMAGE") = "url(images/button.gif)"
            scheduled_button_holder.Style("BACKGROUND-IMAGE") = "url(images/button_on.gif)"
            header_label.Text = getString(Application, "recordings_scheduled_button")
        End If


        Dim items As PlaceHolder
        If recent = True Then
            scheduled_items_placeholder.Visible = False
            recorded_items_placeholder.Visible = True
            items = recorded_items_placeholder
        Else
            scheduled_items_placeholder.Visible = True
            recorded_items_placeholder.Visible = False
            items = scheduled_items_placeholder
        End If
        Dim title As String = ""

        Dim counter As Integer = 0
        ' The loop stops, and the method returns, once max_rows rows have been written. The
        ' callers pass 1000.
        For Each row As DataRowView In dv
            If counter >= max_rows Then
                Exit Sub
            End If
            counter = counter + 1


            Dim Li2 As New Label
            Li2.Text = row("title")

            ' A header row is written whenever the title differs from the previous row. A spacer
            ' row comes before every header except the first, because title starts empty. For
            ' titles A, A, B the output is header A, two rows, spacer, header B, one row.
            If row("title") <> title Then
                If Not title = "" Then
                    items.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 6pt;"">&nbsp;&nbsp;</td></tr>"))
                End If
                items.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
                items.Controls.Add(Li2)

                items.Controls.Add(New LiteralControl("</td></tr>"))

                title = row("title")

            End If
            Dim Li As New HyperLink
            Li.NavigateUrl = "javascript:;"

            If recent Then
                Li.Attributes.Add("onclick", "getInfo('" & row("id") & "',true);")
            Else
                Li.Attributes.Add("onclick", "getInfo('" & row("id") & "',false);")
            End If


            ' The link text is the quoted episode title followed by the description. When both are
            ' empty, the localized "unknown episode" text is used.
            If Not row("episodetitle") = "" Then Li.Text = """" & row("episodetitle") & """&nbsp;&nbsp;"


            If Not row("description") = "" Then Li.Text &= row("description")


            If Li.Text = "" Then Li.Text = getString(Application, "global_unknown_episode")

            Dim showing_time As String


            Try
                ' Items that start today show only the time. Other items use the localized
                ' day-and-date format.
                If row("starttime").ToLocalTime.ToShortDateString = Now.ToShortDateString Then


                    showing_time = row("starttime").ToLocalTime.ToShortTimeString

                Else

                    showing_time = Format(row("starttime").ToLocalTime, getString(Application, "global_day_date_short"))


                End If

            Catch e As Exception
            End Try

            Dim tooltip As String = FormatTooltip(row("starttime"), row("endtime"), row("callsign"), row("channelnum"))
            items.Controls.Add(New LiteralControl("<tr title=""" & tooltip & """><td width=80% class=""search_row"">"))
            items.Controls.Add(Li)
            items.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
            ' extras is DBNull except on conflict rows, so only those rows get the warning image.
            If Not row("extras") Is DBNull.Value Then items.Controls.Add(New LiteralControl(row("extras") & "&nbsp;"))
            items.Controls.Add(New LiteralControl(showing_time & "</td></tr>"))

        Next

    End Sub

    Private Sub recorded_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles recorded_button.Click
        loadEntries(1000, True)
    End Sub

    Private Sub scheduled_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles scheduled_button.Click
        loadEntries(1000, False)
    End Sub

    Private Sub group_by_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles group_by.SelectedIndexChanged
        ' ViewState("recent") holds the mode saved by the previous loadEntries call, so regrouping
        ' keeps the current view.
        loadEntries(1000, ViewState("recent"))
    End Sub
End Class
