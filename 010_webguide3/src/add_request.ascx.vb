Imports webguide3.utility
Imports Microsoft
Imports Microsoft.Ehome.Epg
Imports System.io
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.UI.WebControls

''' <summary>
''' Form for scheduling a manual recording by channel, date, time span, repeat pattern, retention
''' and quality.
''' </summary>
Public Class add_request
    Inherits System.Web.UI.UserControl

    Protected WithEvents cancel_series_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents list_holder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents save_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents post_padding_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents record_series_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cancel_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents header_label As System.Web.UI.WebControls.Label
    Protected WithEvents recording_title As System.Web.UI.WebControls.TextBox
    Protected WithEvents pre_padding_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents quality_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents keepuntil_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents program_info_holder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents program_rating As System.Web.UI.WebControls.Label
    Protected WithEvents record_date As System.Web.UI.WebControls.TextBox
    Protected WithEvents starttime_hour As System.Web.UI.WebControls.TextBox
    Protected WithEvents starttime_minute As System.Web.UI.WebControls.TextBox
    Protected WithEvents error_text As System.Web.UI.WebControls.Label
    Protected WithEvents program_genre As System.Web.UI.WebControls.Label
    Protected WithEvents starttime_ampm As System.Web.UI.WebControls.DropDownList
    Protected WithEvents program_rating_reasons As System.Web.UI.WebControls.Label
    Protected WithEvents endtime_hour As System.Web.UI.WebControls.TextBox
    Protected WithEvents endtime_minute As System.Web.UI.WebControls.TextBox
    Protected WithEvents endtime_ampm As System.Web.UI.WebControls.DropDownList
    Protected WithEvents credits As System.Web.UI.WebControls.Label
    Protected WithEvents channel As System.Web.UI.WebControls.TextBox
    Protected WithEvents frequency_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents keepupto_list As System.Web.UI.WebControls.DropDownList
    Protected WithEvents channel_list As System.Web.UI.WebControls.ListBox
    Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents program_time As System.Web.UI.WebControls.Label
    Protected WithEvents dont_record_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents record_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents dont_record_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents program_title As System.Web.UI.WebControls.Label
    Protected WithEvents program_description As System.Web.UI.WebControls.Label
    Dim rec As ehiProxy.RecordingML
    Dim g As Guide

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        'load recording object so we can do adds
        If (rec Is Nothing) Then
            ' rec is a field of a control built fresh on each request, so this runs on every load.
            loadRec()
        End If

        ' Make sure to set the current dir to the guide data
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName + "\ehome"

        ' Initialize the guide object
        Guide.Initialize()

        'Get the current EPG
        Dim ed As New Ehepgdat
        ' fillChannels reads g, so this must run before it.
        g = Guide.CurrentEPG

        ' Items come back from view state on postback, so filling them again would add duplicates.
        If Not IsPostBack Then
            fill_dropdowns()
            fillChannels()
            If IsNumeric(attributes("req_id")) Then
                'we need to load defaults based on a program obj id passed in
            End If

        End If
        ' Typing in the title mirrors its text into the program title label in the browser.
        recording_title.Attributes.Add("onkeyup", program_title.ClientID & ".innerHTML=this.value")

        save_button.Text = GetString(Application, "request_add_save_button")
        header_label.Text = GetString(Application, "request_add_title")

        'set ampm combo visibility based on server settings
        starttime_ampm.Visible = (Now.ToShortTimeString().IndexOf("M") > 0)
        endtime_ampm.Visible = (Now.ToShortTimeString().IndexOf("M") > 0)

    End Sub

    Public Sub loadRec()
        'retrieve our recording capabilities, passed from the homepage code
        Try
            Dim rmgr As New ehiProxy.ResourceMgrClass
            Dim recdispatcher As ehiProxy.RecordingDispatcher
            rmgr.GetRecordingDispatcher(recdispatcher)
            ' rec is filled through the argument.
            recdispatcher.GetRecordingML(rec, False)
            recdispatcher = Nothing
            rmgr = Nothing
        Catch ex As Exception
            ' A failure shows up only as an HTML comment in the page, and rec stays Nothing.
            Response.Write("<!-- Error: " & ex.ToString() & " -->")
        End Try
    End Sub

    Public Sub fill_dropdowns()
        ' Items are added in display order, not numeric order.
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_until_space_needed"), - 1))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_latest_recordings"), - 3))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_until_i_watch"), - 2))
        keepuntil_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_until_i_delete"), 0))

        'populate the quality dd
        quality_list.Items.Add(New ListItem(GetString(Application, "request_add_quality_best"), 3))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_add_quality_better"), 2))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_add_quality_good"), 1))
        quality_list.Items.Add(New ListItem(GetString(Application, "request_add_quality_fair"), 0))

        ' populate frequency drop down
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_once"), 0))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_day"), 127))
        ' 62 is Monday to Friday added up: 2+4+8+16+32.
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_weekday"), 62))
        ' 65 is Sunday plus Saturday: 1+64.
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_weekend_day"), 65))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_monday"), 2))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_tuesday"), 4))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_wednesday"), 8))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_thursday"), 16))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_friday"), 32))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_saturday"), 64))
        frequency_list.Items.Add(New ListItem(GetString(Application, "request_add_frequency_every_sunday"), 1))

        ' populate keepupto dropdown
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_1"), 1))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_2"), 2))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_3"), 3))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_5"), 5))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_7"), 7))
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_10"), 10))
        ' 0 stands for the "as many" entry. All list values are passed unchanged to
        ' createManualRecording.
        keepupto_list.Items.Add(New ListItem(GetString(Application, "request_add_keep_up_to_as_many"), 0))
    End Sub

    Public Sub fillChannels()

        For Each chan As ehiProxy.Channel In g.Channels
            'Need to make sure we don't add bad data from channel object
            Dim b As Boolean = False
            ' Null entries in the channel list are skipped.
            If Not chan Is Nothing Then
                Dim li As ListItem
                ' Reading DefaultService can throw for a bad channel, so the item falls back to
                ' the number alone.
                Try
                    li = New ListItem(chan.Number & " - " & chan.DefaultService.Name, chan.Number)
                Catch ex As Exception
                    li = New ListItem(chan.Number, chan.Number)
                End Try
                channel_list.Items.Add(li)
            End If

        Next
    End Sub

    Public Sub selectDropDown(ByVal dd As DropDownList, ByVal value As Integer)
        For Each item As ListItem In dd.Items
            ' A non-numeric item value throws here. Every item whose value matches is marked, and
            ' all others are cleared.
            If CDbl(item.Value) = value Then
                item.Selected = True
            Else
                item.Selected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses the two times, fixes a span that crosses midnight, then sends the request. It
    ''' redirects home on success and shows the errors otherwise.
    ''' </summary>
    Private Sub save_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles save_button.Click
        Try
            ' Clears any error from an earlier postback, because the send below depends on this
            ' flag.
            error_text.Visible = False
            error_text.Text = ""

            'do all our validation on time stamps here so we can return early in case there is an error
            'need to make sure they have correctly entered times, and check for the case where the end time time is before the start time ex: 11:45 pm - 12:30 am
            'if that happens, we need to jump a day ahead on the end time so the recording lasts the proper time.
            Dim rec_utils As New recording_utils

            'convert times into dates
            Dim s_date As Date
            Dim e_date As Date

            Try
                ' The string is turned into a Date by implicit conversion with the server culture.
                ' AM/PM is appended only when the server's short time shows it. On a parse failure
                ' s_date keeps its default value, but the error flag stops it from being sent.
                s_date = record_date.Text & " " & starttime_hour.Text & ":" & starttime_minute.Text & " " & IIf(Now.ToShortTimeString.IndexOf("M") > 0, starttime_ampm.SelectedValue, "")
            Catch ex As Exception
                error_text.Text &= GetString(Application, "request_add_error_invalid_start_date") & "<br>"
                error_text.Visible = True
            End Try
            Try
                e_date = record_date.Text & " " & endtime_hour.Text & ":" & endtime_minute.Text & " " & IIf(Now.ToShortTimeString.IndexOf("M") > 0, endtime_ampm.SelectedValue, "")
            Catch ex As Exception
                error_text.Text &= GetString(Application, "request_add_error_invalid_end_date") & "<br>"
                error_text.Visible = True
            End Try

            'check for end time < start time case and if its the case bump the end time up one day.
            Dim d As TimeSpan = e_date.Subtract(s_date)
            ' A finish earlier than the start means the show runs past midnight, so the end moves
            ' to the next day: 11:45 PM to 12:30 AM gives -675 minutes, then 45 after the bump.
            ' Equal times stay at zero length.
            If d.TotalSeconds < 0 Then
                e_date = e_date.AddDays(1)
            End If

            ' Reached only when neither time failed to parse.
            If Not error_text.Visible Then
                'send recording command to server
                If Not rec_utils.createManualRecording(recording_title.Text, "", "", CInt(channel_list.SelectedValue), s_date.ToUniversalTime, e_date.Subtract(s_date).TotalMinutes, CInt(frequency_list.SelectedValue), CInt(keepupto_list.SelectedValue), CInt(keepuntil_list.SelectedValue), CInt(quality_list.SelectedValue)) Then
                    error_text.Text &= rec_utils.lastError
                    error_text.Visible = True
                Else
                    Response.Redirect("./")
                End If
            End If
        Catch ex As Exception
            ' Replaces any messages gathered so far with the exception text.
            error_text.Text = "Sorry, there was an error when sending the command.<br>" & ex.ToString()
            error_text.Visible = True
        End Try
    End Sub

End Class
