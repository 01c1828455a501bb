' Renders a mobile TV guide page that lists a page of channel numbers for a time window held in
' session state, with date and hour pickers and buttons that page through time and channels.
' Page_Load checks whether a login is needed, loads the guide and the recording list into
' application state, then calls doLoad. doLoad seeds the session keys and builds the grid with
' loadGrid on the first request. On postbacks the button handlers change "grid_start" or
' "start_channel" in Session and then call loadGrid to rebind the repeaters and dropdowns.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Ehome.Epg
Imports System.Configuration
Public Class epg_grid_mobile
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Dim designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected WithEvents new_channel As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents body As System.Web.UI.HtmlControls.HtmlControl
    Protected WithEvents reload As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents program_info1 As webguide3.program_info
    Protected WithEvents statusBar As System.Web.UI.WebControls.Label
    Protected WithEvents time_forward As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents time_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents time_back As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents date_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents down_button As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents up_button As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents clock As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time3 As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time2 As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time1 As System.Web.UI.WebControls.Label
    Protected WithEvents wait_div As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents guide_date As System.Web.UI.WebControls.Label

    Private guideDateTime As DateTime
    Private start_channel As Integer
    Private g As Guide

    ''' <summary>
    ''' A missing setting converts to 0, which doLoad replaces with 15. A non-numeric setting makes
    ''' the field initializer throw.
    ''' </summary>
    Private row_count As Integer = CInt(ConfigurationSettings.AppSettings("mobile_guide_rows"))
    ''' <summary>
    ''' move_minutes is how far the time buttons shift the window. grid_width is the window length
    ''' in minutes, with one header column per 30 minutes.
    ''' </summary>
    Private move_minutes As Integer = 30
    Public grid_width As Integer = 30
    Private rec As ehiProxy.RecordingML
    Protected WithEvents reload_button As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents rr As System.Web.UI.WebControls.Repeater
    Protected WithEvents categories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents category_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents info_row As System.Web.UI.HtmlControls.HtmlTableRow

    Protected WithEvents time_repeater As System.Web.UI.WebControls.Repeater
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With the initializer value of 30 this branch is skipped; a width below 30 would widen
        ' the window and the step to 90 minutes.
        If grid_width < 30 Then
            grid_width = 90
            move_minutes = 90
        End If
        'first check if the user needs to log in
        If Session("logged_in") <> 1 And Not IsExcludedAddress(ConfigurationSettings.AppSettings("exclude_ips"), Request.UserHostAddress) And ConfigurationSettings.AppSettings("password") <> "" Then
            SmartNavigation = False
            Response.Redirect("password.aspx")
        End If
        Try
            ' Takes the parent of the system folder and appends "\ehome", so a system folder of
            ' C:\WINDOWS\system32 gives C:\WINDOWS\ehome.
            System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
            Guide.Initialize()
            Dim ehe As New Microsoft.Ehome.Epg.Ehepgdat
            ' This local g hides the field g, so the guide used by loadGrid is the one doLoad
            ' assigns.
            Dim g As Guide = Guide.CurrentEPG
            Application("guide") = g
            loadRec()
            Application("rec") = rec
            doLoad()
        Catch ex As Exception
            ' Errors are written as HTML comments so the page still renders and the details appear
            ' only in the source.
            Response.Write("<!-- Error: " + ex.ToString + " -->")
        End Try
        ' Only the exact string "true" turns smart navigation on.
        If ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            SmartNavigation = True
        Else
            SmartNavigation = False
        End If
    End Sub
    Private Shared Function IsExcludedAddress(ByVal list As String, ByVal address As String) As Boolean
        ' A null list or address, or an empty address, counts as not excluded.
        If list Is Nothing OrElse address Is Nothing OrElse address.Length = 0 Then Return False
        Dim pos As Integer = list.IndexOf(address)
        While pos >= 0
            Dim endPos As Integer = pos + address.Length
            Dim startOk As Boolean = (pos = 0) OrElse Not (Char.IsLetterOrDigit(list.Chars(pos - 1)) OrElse list.Chars(pos - 1) = "."c OrElse list.Chars(pos - 1) = ":"c)
            Dim endOk As Boolean = (endPos = list.Length) OrElse Not (Char.IsLetterOrDigit(list.Chars(endPos)) OrElse list.Chars(endPos) = "."c OrElse list.Chars(endPos) = ":"c)
            If startOk AndAlso endOk Then Return True
            ' The search resumes one character past the last hit, so overlapping occurrences are
            ' still checked.
            pos = list.IndexOf(address, pos + 1)
        End While
        Return False
    End Function
    ''' <summary>
    ''' Fills the rec field with the recording list from the recording dispatcher. On failure it
    ''' writes an HTML comment, and Page_Load goes on to store rec in application state and call
    ''' doLoad.
    ''' </summary>
    Public Sub loadRec()
        Try
            Dim mcg As New ehiProxy.ResourceMgrClass
            Dim rd As ehiProxy.RecordingDispatcher
            mcg.GetRecordingDispatcher(rd)
            rd.GetRecordingML(rec, False)
            rd = Nothing : mcg = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try

    End Sub
    ''' <summary>
    ''' Repeats the directory and guide setup so that the field g is set for loadGrid and for the
    ''' channel paging handlers.
    ''' </summary>
    Public Sub doLoad()
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim ehe As New Microsoft.Ehome.Epg.Ehepgdat
        g = Guide.CurrentEPG

        If row_count = 0 Then row_count = 15
        ' Session keys are seeded on a first request or when the session has no "grid_start". The
        ' empty-string start is then replaced with the current time inside loadGrid, because
        ' IsDate("") is False. On postbacks the clicked handler calls loadGrid instead.
        If Not IsPostBack Or Session("grid_start") Is Nothing Then
            Try
                If Session("grid_start") Is Nothing Then
                    Session("grid_start") = ""
                    Session("grid_end") = ""
                    Session("grid_selected_entry") = ""
                    Session("start_channel") = 0
                    Session("current_grid") = Nothing
                End If
                If Not IsPostBack Then loadGrid()
            Catch ex As Exception
                Response.Write("<!-- Error: " + ex.ToString + " -->")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' time is Nothing, which is DateTime.MinValue at midnight, so entry i is hour i and the list
    ''' index equals the hour. A local start of 14:30 therefore selects index 14.
    ''' </summary>
    Public Sub fillDropdowns()
        Try
            'first fill date dropdown
            Dim time_values As New DataTable("time")
            time_values.Columns.Add("time", Type.GetType("System.String"))
            Dim time As DateTime = Nothing
            Dim IntervalStart As DateTime = DateTime.Parse("1/1/1900 12:00 AM")
            time_list.Items.Clear()
            Dim i As Integer
            For i = 0 To 23
                Dim row As DataRow = time_values.NewRow()
                row("time") = Format(time.AddHours(i), "t")
                time_values.Rows.Add(row)
            Next
            time_list.DataValueField = "time"
            time_list.DataTextField = "time"

            time_list.DataSource = time_values
            time_list.DataBind()
            time_list.SelectedIndex = CDate(Session("grid_start")).ToLocalTime.Hour
            date_list.Items.Clear()
            Dim interval_start As Integer = 0
            ' Counts whole days from now to the guide's end date. Take now as 18:00 on day D and
            ' an end date of D+3: the span is 2.25 days, which CInt makes 2, so the list offers D,
            ' D+1 and D+2.
            Dim interval_end As Integer = CInt(Math.Abs((Now.Subtract(CDate(g.EndTime.ToLocalTime.ToShortDateString))).TotalDays))
            Dim this_day As Integer
            For this_day = interval_start To interval_end
                Dim dnow As String = Format(CDate(Now.AddDays(this_day).ToShortDateString), "ddd, MMM d")
                Dim datestring As DateTime = Now.AddDays(this_day)
                ' The value is a short date string so it can be compared with the local date of
                ' "grid_start" and later joined with the hour in reload_button_Click.
                Dim li As New ListItem(dnow, datestring.ToShortDateString)
                If li.Value = CDate(Session("grid_start")).ToLocalTime.ToShortDateString Then
                    li.Selected = True
                End If
                date_list.Items.Add(li)

            Next
        Catch ex As Exception
            Response.Write("<!-- Error: " + ex.ToString + " -->")
        End Try
    End Sub
    ''' <summary>
    ''' Normalizes "grid_start", sets "grid_end", binds the time header, builds one row per channel
    ''' number for the current channel page, then refreshes the dropdowns and binds rr.
    ''' </summary>
    Public Sub loadGrid()

        If Session("grid_start") Is Nothing Then
            Session("grid_start") = Now.ToUniversalTime
        ElseIf Not IsDate(Session("grid_start")) Then
            Session("grid_start") = Now.ToUniversalTime
        End If
        If Session("grid_start") < Now.ToUniversalTime Then
        End If
        ' Rounds the start down to the half hour one minute at a time, then clears the seconds, so
        ' 14:47:20 becomes 14:30:20 and then 14:30:00.
        While Session("grid_start").Minute() Mod 30 > 0
            Session("grid_start") = Session("grid_start").AddMinutes(-1)
        End While
        While Session("grid_start").Second > 0
            Session("grid_start") = Session("grid_start").AddSeconds(-1)
        End While
        Session("grid_end") = CDate(Session("grid_start")).AddMinutes(grid_width)

        ' Hides the back button unless the start is at least 30 minutes after now. With now at
        ' 14:47 UTC, a start of 14:30 (-17) or 15:00 (+13) hides it, while 15:30 (+43) shows it.
        If CDate(Session("grid_start")).Subtract(Now().ToUniversalTime).TotalMinutes < 30 Then time_back.Visible = False Else time_back.Visible = True
        guide_date.Text = Format(Session("grid_start").tolocaltime, "ddd")
        Dim time_values As New DataTable("time")
        time_values.Columns.Add("time", Type.GetType("System.String"))
        Dim r As Integer
        ' A width of 30 gives a bound of 0, so there is a single header entry.
        For r = 0 To (grid_width / 30) - 1
            Dim rowi As DataRow = time_values.NewRow()
            rowi("time") = Session("grid_start").AddMinutes(r * 30).tolocaltime().ToShortTimeString
            time_values.Rows.Add(rowi)
        Next
        time_repeater.DataSource = time_values
        time_repeater.DataBind()

        Dim start_time As DateTime
        'first create a table object which will hold our listings

        Dim grid_values As New DataTable("grid")
        Dim ct As New DataColumn("callsign", Type.GetType("System.String"))

        grid_values.Columns.Add(ct)
        ct = New DataColumn("channel", Type.GetType("System.String"))
        grid_values.Columns.Add(ct)
        start_time = Now()
        'if the start time has changed , then we need to reload the listing information
        Dim load_new_data As Boolean = False
        If Session("current_grid") Is Nothing Then
            load_new_data = True
        ElseIf Session("grid_end") > Session("current_grid_end") Or Session("grid_start") < Session("current_grid_start") Then
            load_new_data = True
        End If
        'now load the prototype values into the table row
        Dim vr As DataRow
        For c As Integer = 0 To row_count - 1
            ' Rows stop at the end of the channel array, and Nothing entries are skipped, so a
            ' page can show fewer than row_count rows. Only the channel column is filled.
            If Session("start_channel") + c < g.Channels.Length Then
                vr = grid_values.NewRow()
                Dim chan As ehiProxy.Channel = g.Channels(Session("start_channel") + c)
                If Not chan Is Nothing Then
                    vr("channel") = chan.Number
                    grid_values.Rows.Add(vr)
                End If
            End If
        Next

        ' Both paging buttons are hidden when every channel fits on the first page.
        If Session("start_channel") = 0 And row_count >= g.Channels.Length Then up_button.Visible = False : down_button.Visible = False
        fillDropdowns()
        start_time = Now()

        rr.DataSource = grid_values
        rr.DataBind()

    End Sub
    Public Sub time_forward_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If IsDate(Session("grid_start")) Then
            ' loadGrid rounds the new start to the half hour and recomputes "grid_end" from it.
            Session("grid_start") = CDate(Session("grid_start")).AddMinutes(move_minutes)
            Session("grid_end") = CDate(Session("grid_end")).AddMinutes(move_minutes)
        End If
        loadGrid()
    End Sub

    Public Sub time_back_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If IsDate(Session("grid_start")) Then
            Session("grid_start") = CDate(Session("grid_start")).AddMinutes(-move_minutes)
            Session("grid_end") = CDate(Session("grid_end")).AddMinutes(-move_minutes)
        End If
        loadGrid()
    End Sub
    Public Sub up_button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' From the first page this wraps to the last full page; otherwise it moves back one page
        ' and clamps at 0. With 40 channels and 15 rows, the start goes 0 to 25, 25 to 10, and 10
        ' to 0.
        If Session("start_channel") = 0 Then
            Session("start_channel") = g.Channels.Length - row_count
        Else
            Session("start_channel") -= row_count
            If Session("start_channel") < 0 Then Session("start_channel") = 0
        End If
        loadGrid()
    End Sub

    Public Sub down_button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Moves forward one page and wraps to 0 once the start passes the last channel, so with 40
        ' channels and 15 rows a start of 25 becomes 40 and then 0.
        Session("start_channel") += row_count
        If Session("start_channel") > g.Channels.Length - 1 Then Session("start_channel") = 0
        loadGrid()
    End Sub
    Public Sub reload_button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The joined date and hour text is parsed as local time and stored as UTC, like every
        ' other "grid_start" value.
        Session("grid_start") = CDate(date_list.SelectedValue & " " & time_list.SelectedValue).ToUniversalTime
        loadGrid()
    End Sub

    ''' <summary>
    ''' If the saved view state cannot be restored, the request is redirected to a fresh load of the
    ''' page instead of failing.
    ''' </summary>
    Protected Overrides Function LoadPageStateFromPersistenceMedium() As Object
        'this is called when the user navigates 'back' into the parent form, which is usually quite stale, so we catch an error here and hurry the parent form along
        Try
            Return MyBase.LoadPageStateFromPersistenceMedium
        Catch
            Response.Redirect("epg_grid_mobile.aspx")
        End Try

    End Function
End Class
