' Code-behind for a web page that shows a program guide grid: rows of channels against half-hour
' time columns, paged by time and by channel. What is on screen is kept in session keys
' (grid_start, grid_end, start_channel, category). Each postback handler changes those keys and
' then calls loadGrid, which normalizes them and rebinds the repeaters. Page_Load always runs
' before the handlers: it checks login, loads the guide into g and Application, loads the
' recording object, and calls doLoad, which resets the session on a first visit. Most failures are
' written into the page as HTML comments instead of raising an error.
Imports System
Imports System.ComponentModel
Imports System.Management
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Ehome.Epg

'HEADER
Public Class epg_grid
    Inherits System.Web.UI.Page

'STANDARD DECLARATIONS
    Private guideDateTime As Date
    Private start_channel As Integer
    Private g As Microsoft.Ehome.Epg.Guide
    ''' <summary>
    ''' Channels shown per page, read from the "guide_rows" setting; a missing setting converts to
    ''' 0, which doLoad replaces with 15.
    ''' </summary>
    Private row_count As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("guide_rows"))
    ''' <summary>
    ''' Minutes the time arrows shift the grid, read from the same "grid_width" setting as
    ''' grid_width, so one click moves exactly one screen.
    ''' </summary>
    Private move_minutes As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("grid_width"))
    Public grid_width As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("grid_width"))
    ''' <summary>
    ''' Recording object filled by loadRec on every page load and shared through Application("rec").
    ''' </summary>
    Dim rec As ehiProxy.RecordingML

    Protected WithEvents up_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents down_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents time_back As System.Web.UI.WebControls.LinkButton
    Protected WithEvents time_forward As System.Web.UI.WebControls.LinkButton
    Protected WithEvents statusBar As System.Web.UI.WebControls.Label
    Protected WithEvents program_info1 As webguide3.program_info
    Protected WithEvents reload As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents body As System.Web.UI.HtmlControls.HtmlControl
    Protected WithEvents new_channel As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents info_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents wait_div As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents date_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents time_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents reload_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents rr As System.Web.UI.WebControls.Repeater
    Protected WithEvents categories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents category_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents time_repeater As System.Web.UI.WebControls.Repeater

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Protected WithEvents guide_date As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time1 As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time2 As System.Web.UI.WebControls.Label
    Protected WithEvents guide_time3 As System.Web.UI.WebControls.Label
    Protected WithEvents clock As System.Web.UI.WebControls.Label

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

'login check
If Session("logged_in") <> 1 And Not isExcludedAddress(Request.UserHostAddress) And System.Configuration.ConfigurationSettings.AppSettings("password") <> "" Then
    ' Sends the user to the password page only when the session is not logged in, the client
    ' address is not excluded and a password is configured; Response.Redirect ends the response,
    ' so nothing below runs.
    SmartNavigation = False
    Response.Redirect("password.aspx")
End If

' A width under 30 minutes cannot hold one half-hour column, so both the width and the shift fall
' back to 90 minutes.
If grid_width < 30 Then
    grid_width = 90
    move_minutes = 90
End If

    Try
        ' The guide library is initialized from the ehome folder next to the system folder, for
        ' example C:\Windows\ehome when the system folder is C:\Windows\System32.
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim epg_data As New Microsoft.Ehome.Epg.Ehepgdat
        Dim application_guide As Microsoft.Ehome.Epg.Guide
        application_guide = Microsoft.Ehome.Epg.Guide.CurrentEPG()
        ' The guide and the recording object are stored in Application state, where every request
        ' overwrites them.
        Application("guide") = application_guide
        loadRec()
        Application("rec") = rec

        ' doLoad sets g, which the click and change handlers use, and those handlers run only
        ' after Page_Load.
        doLoad()
    Catch x As Exception
        Response.Write("<!-- Error: " & x.ToString() & " -->")
    End Try

'smartnav enabled check
If System.Configuration.ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
    SmartNavigation = True
Else
    SmartNavigation = False
End If

    up_button.Attributes.Add("onclick", "show_wait()")
    down_button.Attributes.Add("onclick", "show_wait()")
    time_back.Attributes.Add("onclick", "show_wait()")
    time_forward.Attributes.Add("onclick", "show_wait()")
    reload_button.Attributes.Add("onclick", "show_wait()")
End Sub

'LOAD RECORDING OBJECT
Public Sub loadRec()
Try
        Dim m_resourceMgr As New ehiProxy.ResourceMgrClass()
        Dim m_dispatcher As ehiProxy.RecordingDispatcher
        ' The resource manager hands back a dispatcher, which then fills rec.
        m_resourceMgr.GetRecordingDispatcher(m_dispatcher)
        m_dispatcher.GetRecordingML(rec, False)
        m_dispatcher = Nothing
        m_resourceMgr = Nothing
Catch x As Exception
Response.Write("<!-- Error: " & x.ToString() & " -->")
End Try
End Sub

'POPULATE CATEGORY DROP DOWN
Private Sub populateCategories()
Try
    ' The empty value is what loadGrid stores in Session("category") when this entry is chosen.
    category_list.Items.Add(New ListItem(utility.GetString(Application, "guide_all_categories"), ""))
    
        For Each item As ehiProxy.Genre In g.Genres()
            category_list.Items.Add(New ListItem(item.Name, item.Id.ToString))
            For Each subitem As ehiProxy.Genre In item.SubGenres
                ' A subgenre with the same Id as its parent is skipped, so the parent is not
                ' listed twice.
                If subitem.Id <> item.Id Then
                    category_list.Items.Add(New ListItem(" - - " & subitem.Name, subitem.Id.ToString))
                End If
            Next
        Next
Catch x As Exception
Response.Write("<!-- Error: " & x.ToString() & " -->")
End Try
End Sub

'DO A FULL PAGE LOAD
Public Sub doLoad()

        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        Dim e As New Microsoft.Ehome.Epg.Ehepgdat
        g = Microsoft.Ehome.Epg.Guide.CurrentEPG()

'If this is the initial load then fill the session with default values
If row_count = 0 Then row_count = 15

' Reset on the first request, or on a postback whose session has lost grid_start, for example
' after the session expires.
If IsPostBack = False Or Session("grid_start") Is Nothing Then
    ' grid_start is set to an empty string rather than removed; loadGrid then finds a value that
    ' is not a date and replaces it with the current UTC time.
    Try
        'these parts of the guide are stored in sessions to keep track of what is displayed
        Session("grid_start") = ""
        Session("grid_end") = ""
        Session("grid_selected_entry") = ""
        Session("start_channel") = 0
        Session("current_grid") = Nothing

        loadGrid()
        
        ' Categories are added only on the first request, so postbacks never append duplicate
        ' entries.
        If Not IsPostBack Then
            populateCategories()
        End If

    Catch x As Exception
        Response.Write("<!-- Error: " & x.ToString() & " -->")
    End Try

End If
End Sub

'POPULATE TIME AND DATE DROP DOWNS
Public Sub fillDropdowns()
'time drop down
Try
    Dim tempDate As Date
    tempDate = New Date
    ' A fixed midnight base; only its time of day is used to build hourly labels.
    tempDate = Date.Parse("1/1/1900 12:00 AM")
    time_list.Items.Clear()

    ' Builds 24 entries, one per hour, and each entry's text and value are the same short time
    ' string.
    For index As Integer = 0 To 24 - 1
        Dim time_item As New ListItem(Format(tempDate.AddHours(index), "t"), Format(tempDate.AddHours(index), "t"))
        If time_item.Value = CDate(Session("grid_start")).ToLocalTime().ToShortDateString() Then
            time_item.Selected() = True
        End If
        time_list.Items.Add(time_item)
    Next
    ' Selects by the hour of the local grid start, so a start of 14:30 selects index 14, the 2:00
    ' PM entry.
    time_list.SelectedIndex = CDate(Session("grid_start")).ToLocalTime().Hour()

date_list.Items.Clear()
'date drop down
    For index2 As Integer = 0 To Math.Abs(System.DateTime.Now().Subtract(CDate(g.EndTime.ToLocalTime().ToShortDateString())).TotalDays())
        ' The value is the short date string that reload_button_Click joins with the time value.
        Dim date_item As New ListItem(Format(CDate(System.DateTime.Now().AddDays(index2).ToShortDateString()), utility.GetString(Application, "global_day_date_short")), System.DateTime.Now().AddDays(index2).ToShortDateString())
        If date_item.Value = CDate(Session("grid_start")).ToLocalTime().ToShortDateString() Then
            date_item.Selected() = True
        End If
        date_list.Items.Add(date_item)
    Next
Catch x As Exception
Response.Write("<!-- Error: " & x.ToString() & " -->")
End Try
End Sub


'LOAD GRID
Public Sub loadGrid()
    ' Records the chosen category on every grid load, including when the grid is redrawn by time
    ' or channel paging.
    Session("category") = category_list.SelectedValue()

    If Session("grid_start") Is Nothing Then
        Session("grid_start") = System.DateTime.Now().ToUniversalTime()
    Else
        If Not IsDate(Session("grid_start")) Then Session("grid_start") = System.DateTime.Now().ToUniversalTime()
    End If

    ' Rounds the start down to the half hour in two steps: 14:47:25 becomes 14:30:25 and then
    ' 14:30:00.
    While Session("grid_start").Minute() Mod 30 > 0
        Session("grid_start") = Session("grid_start").AddMinutes(-1)
    End While

    While Session("grid_start").Second() > 0
        Session("grid_start") = Session("grid_start").AddSeconds(-1)
    End While

    ' grid_end is always recomputed from the rounded start, so the ends set by the click handlers
    ' are overwritten.
    Session("grid_end") = CType(Session("grid_start"), Date).AddMinutes(grid_width)

    ' Hides the back arrow unless the grid starts at least 30 minutes after the current time; with
    ' the time at 14:47 and a start of 14:30, the difference is -17, so the arrow is hidden.
    If CDate(Session("grid_start")).Subtract(System.DateTime.Now().ToUniversalTime()).TotalMinutes < 30 Then
        time_back.Visible = False
    Else
        time_back.Visible = True
    End If

    guide_date.Text = Format(Session("grid_start").tolocaltime(), utility.GetString(Application, "global_day_date_short"))

    Dim time_table As New DataTable("time")
    time_table.Columns.Add("time", Type.GetType("System.String"))
    
    Dim row As DataRow


    ' One header row per half hour: a width of 90 gives rows 0 to 2, with labels for start,
    ' start+30 and start+60 in local time.
    For index As Integer = 0 To (grid_width / 30 - 1)
        row = time_table.NewRow()
        row("time") = (Session("grid_start").AddMinutes(index * 30).ToLocalTime().ToShortTimeString())

        time_table.Rows.Add(row)
    Next

    time_repeater.DataSource = time_table
    time_repeater.DataBind()
    
    clock.Text = System.DateTime.Now().ToShortTimeString()

    Dim channelentry As DataTable
    channelentry = New DataTable("grid")
    ' Both columns are declared, but only "channel" is filled below.
    Dim col As New DataColumn("callsign", Type.GetType("System.String"))
    channelentry.Columns.Add(col)
    col = New DataColumn("channel", Type.GetType("System.String"))
    channelentry.Columns.Add(col)

    Dim timenow As Date = System.DateTime.Now()
    Dim dirty_grid_flag As Boolean = False
    If Session("current_grid") Is Nothing Then
        dirty_grid_flag = True
    Else
        If Session("grid_end") > Session("current_grid_end") Or Session("grid_start") < Session("current_grid_start") Then
            dirty_grid_flag = True
        End If
    End If
    Dim rowtop As DataRow

    ' Adds up to row_count channels starting at start_channel, stops at the end of the channel
    ' array and skips null entries.
    For index As Integer = 0 To row_count - 1
        If Session("start_channel") + index < g.Channels.Length Then
            rowtop = channelentry.NewRow()
            Dim targetc As ehiProxy.Channel
            targetc = g.Channels(Session("start_channel") + index)
            If Not targetc Is Nothing Then

                rowtop("channel") = targetc.Number
                channelentry.Rows.Add(rowtop)
            End If
        End If
    Next

    ' When every channel fits on the first page, channel paging is hidden.
    If Session("start_channel") = 0 And row_count >= g.Channels.Length Then
        up_button.Visible = False
        down_button.Visible = False
    End If
    
    fillDropdowns()
    timenow = System.DateTime.Now()
    
    rr.DataSource = channelentry
    rr.DataBind()
End Sub

Private Sub time_forward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles time_forward.Click
    ' loadGrid rounds the start again and recomputes the end, so only the shift to grid_start
    ' matters.
    Session("grid_start") = CType(Session("grid_start"), Date).AddMinutes(move_minutes)
    Session("grid_end") = CType(Session("grid_end"), Date).AddMinutes(move_minutes)
    loadGrid()
End Sub

Private Sub time_back_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles time_back.Click
    Session("grid_start") = CType(Session("grid_start"), Date).AddMinutes(-(move_minutes))
    Session("grid_end") = CType(Session("grid_end"), Date).AddMinutes(-(move_minutes))
    loadGrid()
End Sub

Private Sub up_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles up_button.Click
    ' From the top, the grid wraps to the last page. With 40 channels and 15 rows, the start goes
    ' from 0 to 25, then to 10, then to -5, which is clamped to 0.
    If Session("start_channel") = 0 Then
        Session("start_channel") = g.Channels.Length() - row_count
    Else
        Session("start_channel") -= row_count
        If Session("start_channel") < 0 Then Session("start_channel") = 0
    End If
    loadGrid()

End Sub

Private Sub down_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles down_button.Click
    ' Going past the last channel wraps to the top. With 40 channels and 15 rows, the start goes
    ' 0, 15, 30, then 45, which is beyond 39 and resets to 0.
    Session("start_channel") += row_count
    If Session("start_channel") > g.Channels.Length() - 1 Then Session("start_channel") = 0
    loadGrid()
End Sub

Private Sub program_info1_state_change() Handles program_info1.state_change
    loadGrid()
End Sub

Private Sub reload_ServerChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles reload.ServerChange

    loadGrid()

End Sub

    '''<summary>
    '''Handles new_channel.ServerChange event.
    '''</summary>
    '''<param name="sender">The source of the event.</param>
    '''<param name="e">A <see cref="EventArgs"></see> that contains the event data.</param>
    Private Sub new_channel_ServerChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles new_channel.ServerChange
        ' A value of -1 redraws without moving. Otherwise the start becomes the index of the first
        ' entry in Session("channels") that is at or above the requested number. With {2,4,7,11},
        ' a request of 5 gives index 2 (channel 7), and a request of 20 runs past the end and
        ' resets to 0.
        If CDbl(new_channel.Value) <> -1 Then
            Dim temp_counter As Integer = 0
            
            For Each i As Integer In Session("channels")
                If i >= CDbl(new_channel.Value()) Then
                    Exit For
                End If
                temp_counter += 1
            Next
            Session("start_channel") = temp_counter
            If Session("start_channel") > Session("channels").length() - 1 Then Session("start_channel") = 0
        End If
        loadGrid()
        ' Clearing the hidden field lets the same channel number raise ServerChange again on a
        ' later request.
        new_channel.Value = ""
    End Sub

Private Sub reload_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles reload_button.Click

    Try
        ' Joins the chosen date and hour, reads them as local time and stores the result as UTC.
        ' If parsing fails, the error is written as a comment and the previous start is kept.
        Session("grid_start") = CDate(date_list.SelectedValue & " " & time_list.SelectedValue).ToUniversalTime()

    Catch x As Exception
        Response.Write("<!-- Error: " & x.ToString() & " -->")
    End Try
    loadGrid()

End Sub

End Class
