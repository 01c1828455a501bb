Imports System.Web.UI.WebControls
Imports System.Drawing
Imports ehiProxy
Imports Microsoft.Ehome.Epg


''' <summary>
''' Builds one channel's row in a program grid: it looks up the channel by number in the guide,
''' fills the channel number and name links, then turns each scheduled show in the session's grid
''' time window into a row of a string-typed DataTable. Each row also carries a recording-status
''' code, a combined episode and description text, category and genre strings, and a flag for
''' whether the show matches the session's category filter. The table goes to the repeater only if
''' at least one show matched; otherwise the whole row control is hidden. Loading is driven by data
''' binding, which reads the channel number from this control's "channel_number" attribute, and
''' repeater commands are bubbled up to the parent.
''' </summary>
Public Class grid_row
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents thisrow As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents callsign As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents channel_number_label As System.Web.UI.WebControls.Label
    Protected WithEvents pr As System.Web.UI.WebControls.Repeater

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
    ''' Recording manager taken from application state on each load and used to look up the
    ''' recording status of each show.
    ''' </summary>
    Dim rec As RecordingML
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Fills the channel header and builds the show table for one channel, then either gives the
    ''' table to the repeater or hides the control; any exception is written into the page as an
    ''' HTML comment rather than failing the request.
    ''' </summary>
    Public Sub loadPrograms(ByVal channel_id As String)
        Trace.Write(channel_id & " - " & Now())
        Dim dt As New DataTable("shows")
        Dim hv As Boolean = False
        Try
            ' Both the recording manager and the guide come from application state, so they must
            ' already be stored there before any grid row loads.
            rec = Application("rec")
            Trace.Write(channel_id & " - after rec - " & Now())
            Dim g As Guide = Application("guide")
            Trace.Write(channel_id & " - after guide - " & Now())
            Dim c As Channel
            ' The attribute value must be numeric, or CInt throws and the outer handler ends the
            ' load early.
            c = g.GetChannelByNumber(CInt(channel_id))
            channel_number_label.Text = c.Number
            ' Stays "??" when the channel has no default service or reading its name throws.
            callsign.Text = "??"
            Try
                callsign.Text = c.DefaultService.Name
            Catch ex As Exception
            End Try
            callsign.NavigateUrl = "../epg_channel.aspx?id=" & channel_id

            ' Set the callsign (c'mon it's a link!)
            If callsign.Text.Length > 9 Then
                callsign.ToolTip = callsign.Text
                callsign.Text = callsign.Text.Substring(0, 8).Trim & "…"
            End If

            callsign.Style.Add("cursor", "default")
            channel_number_label.Style.Add("cursor", "default")
            ' Shares the callsign tooltip, which stays empty unless the name was shortened.
            channel_number_label.ToolTip = callsign.ToolTip

            ' All columns are strings; the repeater's template reads them by these names.
            Dim dc As DataColumn
            dc = New DataColumn("title", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("id", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("start_time", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("end_time", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("record_mode", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("genre", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("show", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("category", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)
            dc = New DataColumn("description", System.Type.GetType("System.String"))
            dt.Columns.Add(dc)

            Dim dr As DataRow


            Dim st As Date = CType(Session("grid_start"), Date)
            Dim et As Date = CType(Session("grid_end"), Date)
            Trace.Write(channel_id & " searching - " & Now())
            Dim is_first As Boolean = True

            ' Uses the session's grid window, with the end pulled back one second so the window
            ' stops short of the grid_end boundary.
            For Each s As ScheduleEntry In c.ShowsAt(CType(Session("grid_start"), Date), Session("grid_end").addSeconds(-1))
                Dim rsi As ehiProxy.IRecordingScheduleItem = Nothing
                If Not s Is Nothing Then
                    dr = dt.NewRow
                    ' Record mode codes: 0 none, 1 manual or one-time, 2 series or recurring, 3
                    ' and 4 those in progress, 6 and 5 those partly on disk.
                    dr("record_mode") = 0
                    Try
                        ' A failed lookup leaves rsi as Nothing, so the show keeps mode 0.
                        rsi = rec.RecordingScheduleItems.ItemWithScheduleEntry(s.Id)
                    Catch
                    End Try
                    Trace.Write("1")
                    If Not (rsi Is Nothing) Then
                        ' Recordings already on disk or deleted keep mode 0 and show no marker.
                        If Not (rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_ONDISK Or rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_DELETED) Then
                            If recording_utils.isManualRequest(rsi.RecordingRequest) Or recording_utils.isOneTimeRequest(rsi.RecordingRequest) Then
                                dr("record_mode") = 1
                                If rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_IN_PROGRESS Then dr("record_mode") = 3
                                If rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_PARTIAL_ONDISK Then dr("record_mode") = 6
                            ElseIf recording_utils.isSeriesRequest(rsi.RecordingRequest) Or recording_utils.isRecurringRequest(rsi.RecordingRequest) Then
                                dr("record_mode") = 2
                                If rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_IN_PROGRESS Then dr("record_mode") = 4
                                If rsi.State = MSEPG_RECORDINGSTATE.MSEPGR_STATE_PARTIAL_ONDISK Then dr("record_mode") = 5
                            End If
                        End If
                    End If
                    Trace.Write("2")

                    Try
                        dr("title") = s.Program.Title
                    Catch ex As Exception
                        dr("title") = "?"
                    End Try

                    Try
                        dr("description") = ""
                        ' With episode title Pilot and description "A start.", the text becomes
                        ' "Pilot" in quotes, then " - A start.".
                        If Not s.Program.EpisodeTitle Is DBNull.Value AndAlso s.Program.EpisodeTitle <> "" Then
                            dr("description") &= """" & s.Program.EpisodeTitle & """"
                        End If
                        If s.Program.Description <> "" Then
                            If dr("description") <> "" Then dr("description") &= " - "
                            dr("description") &= s.Program.Description
                        End If
                    Catch ex As Exception
                        Response.Write("<!-- Error: " & ex.ToString & " -->")
                    End Try

                    Dim isa As Boolean = False
                    ' With no category filter, every show is visible and the row counts as having
                    ' visible content.
                    If Session("category") = "" Then
                        hv = True
                        isa = True
                    End If
                    ' Genres are read when a filter is set or when the color_grid setting is
                    ' "true"; otherwise category and genre stay unset.
                    If Session("category") <> "" Or CStr(System.Configuration.ConfigurationSettings.AppSettings("color_grid").ToLower) = "true" Then

                        Try
                            If Not s.Program Is Nothing Then
                                dr("category") = ""
                                ' Matching genre words are joined with no separator, so a kids
                                ' movie gets "kidsmovie".
                                If s.Program.PartOfGenre(MSEPGC_COMMONCATEGORIES.MSEPGC_GENRE1_KIDS) Then
                                    dr("category") &= "kids"
                                End If
                                If s.Program.PartOfGenre(MSEPGC_COMMONCATEGORIES.MSEPGC_GENRE1_MOVIES) Then
                                    dr("category") &= "movie"
                                End If
                                If s.Program.PartOfGenre(MSEPGC_COMMONCATEGORIES.MSEPGC_GENRE1_SPORTS) Then
                                    dr("category") &= "sports"
                                End If
                                If s.Program.PartOfGenre(MSEPGC_COMMONCATEGORIES.MSEPGC_GENRE1_NEWS) Then
                                    dr("category") &= "news"
                                End If
                                If s.Program.PartOfGenre(MSEPGC_COMMONCATEGORIES.MSEPGC_GENRE1_SHOW) Then
                                    dr("category") &= "special"
                                End If
                                Dim gg As Genre
                                For Each gg In s.Program.Genres
                                    If Not gg Is Nothing Then
                                        ' Builds a "parent/name, " list with dots turned into
                                        ' slashes; parent Movies with name Comedy.Romance adds
                                        ' "Movies/Comedy/Romance, ".
                                        dr("genre") &= Replace(gg.Parent.Name & "/" & gg.Name, ".", "/") & ", "
                                        If Session("category") <> "" Then
                                            ' A show matches the filter if either the genre's own
                                            ' id or its parent's id equals the session category.
                                            If gg.Parent.Id = Session("category") Or gg.Id = Session("category") Then
                                                isa = True
                                                hv = True
                                            End If
                                        Else
                                            isa = True
                                            hv = True
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' Stored per row so the template can tell matching shows from the rest.
                    dr("show") = isa
                    dr("id") = s.Id
                    dr("start_time") = s.StartTime.ToString
                    dr("end_time") = s.EndTime.ToString
                    dt.Rows.Add(dr)
                    Trace.Write("3")
                End If ' Channel exists

            Next

        Catch ex As Exception
            ' Errors become an HTML comment so the rest of the grid still renders.
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
        Trace.Write(channel_id & " binding - " & Now())
        ' When the table is given to the repeater here, the repeater is bound afterwards, as data
        ' binding goes on to bind child controls; with no visible show, the whole row is hidden
        ' instead.
        If hv Then
            pr.DataSource = dt
        Else
            Me.Visible = False
        End If
        Trace.Write(channel_id & " done binding - " & Now())
    End Sub
    ''' <summary>
    ''' Passes repeater commands up to the parent with this control as the source, so the page can
    ''' handle clicks on any row.
    ''' </summary>
    Private Sub program_repeater_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles pr.ItemCommand
        Me.RaiseBubbleEvent(Me, e)
    End Sub

    ''' <summary>
    ''' The parent must set the channel_number attribute before calling DataBind, because loading
    ''' happens here.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        MyBase.OnDataBinding(e)

        'Put user code to initialize the page here
        loadPrograms(Me.Attributes("channel_number"))

    End Sub


End Class
