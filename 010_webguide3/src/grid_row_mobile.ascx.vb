' Builds the list of schedule entries for one channel inside the grid's time window and binds it
' to the repeater pr, or hides the whole row when nothing in it should be shown. Data binding
' drives it: OnDataBinding reads the channel number from the control's attributes and calls
' loadPrograms. loadPrograms takes the guide and recording objects from Application state, and the
' time window and category filter from Session. Each entry becomes a row of strings carrying a
' recording-status code, genre text and a show flag, which the per-program cell control reads
' back.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class grid_row_mobile
    Inherits System.Web.UI.UserControl

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Expects Session("grid_start") and Session("grid_end") to hold the window, and
    ''' Application("rec") and Application("guide") to be loaded. Any exception in the main block
    ''' stops row-building early and is written into the page as an HTML comment; binding still goes
    ''' ahead with the rows already added.
    ''' </summary>
    Public Sub loadPrograms(ByVal channel_id As String)

        Trace.Write(channel_id & " - " & CStr(Now))
        Dim programs As New DataTable("shows")
        Dim show_data_found As Boolean = False
        Try

            Dim rec As ehiProxy.RecordingML = Application("rec")
            Trace.Write(channel_id & " - after rec - " & CStr(Now))
            Dim g As Microsoft.Ehome.Epg.Guide = Application("guide")
            Trace.Write(channel_id & " - after guide - " & CStr(Now))
            ' The channel string must parse as an integer; a non-numeric value throws and lands in
            ' the outer catch.
            Dim c As ehiProxy.Channel = g.GetChannelByNumber(CInt(channel_id))
            channel_number_label.Text = c.Number
            channel_number_label.Style.Add("cursor", "default")

            ' Every column is typed as String, so record_mode, show and the times are stored as
            ' text and the cell control has to convert them back.
            Dim p_column As New DataColumn("title", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("id", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("start_time", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("end_time", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("record_mode", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("genre", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            p_column = New DataColumn("show", Type.GetType("System.String"))
            programs.Columns.Add(p_column)

            Dim grid_start As Date = Session("grid_start")
            Dim grid_end As Date = Session("grid_end")
            Trace.Write(channel_id & " searching - " & CStr(Now))
            Dim added As Boolean = True
            ' The end bound is pulled back one second so the search range stops just before
            ' grid_end instead of including that instant.
            For Each ss As ehiProxy.ScheduleEntry In c.ShowsAt(Session("grid_start"), Session("grid_end").addSeconds(-1))
                If Not ss Is Nothing Then
                    Dim new_row As DataRow = programs.NewRow
                    ' record_mode codes: 0 not scheduled, 1 one-time or manual, 2 series or
                    ' recurring, 3 and 4 those with a partial failure, 6 and 5 those skipped.
                    new_row("record_mode") = 0

                    Dim tsrs As ehiProxy.IRecordingScheduleItem = Nothing
                    ' A lookup failure is swallowed and treated the same as having no recording
                    ' item.
                    Try
                        tsrs = rec.RecordingScheduleItems.ItemWithScheduleEntry(ss.Id)
                    Catch ex As Exception
                    End Try
                    Trace.Write("1")
                    If Not tsrs Is Nothing Then
                        ' Archived or expired items leave the code at 0.
                        If Not (tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_ARCHIVED Or tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_EXPIRED) Then
                            If (recording_utils.isManualRequest(tsrs.RecordingRequest) Or recording_utils.isOneTimeRequest(tsrs.RecordingRequest)) Then

                                new_row("record_mode") = 1

                                If tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_FAILEDPARTIAL Then
                                    new_row("record_mode") = 3
                                ElseIf tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_SKIPPED Then
                                    new_row("record_mode") = 6
                                End If

                            ElseIf (recording_utils.isSeriesRequest(tsrs.RecordingRequest) Or recording_utils.isRecurringRequest(tsrs.RecordingRequest)) Then
                                'this is a series
                                new_row("record_mode") = 2

                                If tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_FAILEDPARTIAL Then
                                    new_row("record_mode") = 4
                                ElseIf tsrs.State = ehiProxy.DVRSTATE.DVRSTATE_SKIPPED Then
                                    new_row("record_mode") = 5
                                End If

                            End If
                        End If
                    End If
                    Trace.Write("2")
                    Try
                        ' A missing program makes the title "?", which the cell control treats as
                        ' a no-data marker.
                        new_row("title") = ss.Program.Title
                    Catch ex As Exception
                        new_row("title") = "?"
                    End Try

                    ' s decides whether this entry is displayed. With no category filter, every
                    ' entry shows. With a filter, only entries with a genre whose parent Id equals
                    ' the filter are shown. Genres are read only when a filter is set or
                    ' color_grid is "true".
                    Dim s As Boolean = False
                    If Session("category") = "" Then
                        show_data_found = True
                        s = True
                    End If
                    If Not Session("category") = "" Or Configuration.ConfigurationSettings.AppSettings("color_grid").ToLower = "true" Then
                        Try
                            If Not ss.Program Is Nothing Then
                                For Each g_g As ehiProxy.Genre In ss.Program.Genres
                                    If Not g_g Is Nothing Then
                                        ' Appends text such as Parent/Name, with dots turned into
                                        ' slashes and a trailing comma and space for each genre;
                                        ' the cell control searches this text for words like
                                        ' Movies.
                                        new_row("genre") &= Replace(g_g.Parent.Name & "/" & g_g.Name, ".", "/") & ", "
                                        If Not Session("category") = "" Then

                                            If g_g.Parent.Id = Session("category") Then
                                                s = True
                                                show_data_found = True
                                            End If
                                        Else
                                            s = True
                                            show_data_found = True
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                    new_row("show") = s
                    new_row("id") = ss.Id
                    new_row("start_time") = ss.StartTime.ToString
                    new_row("end_time") = ss.EndTime.ToString

                    programs.Rows.Add(new_row)
                    Trace.Write("3")
                End If
            Next
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
        Trace.Write(channel_id & " binding - " & CStr(Now))

        ' If no entry passed the filter, the whole control is hidden instead of rendering an empty
        ' channel row.
        If show_data_found = True Then
            pr.DataSource = programs
        Else
            Me.Visible = False
        End If
        Trace.Write(channel_id & " done binding - " & CStr(Now))
    End Sub

    Private Sub program_repeater_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles pr.ItemCommand
        ' Bubbling lets a containing control handle commands from any program cell.
        Me.RaiseBubbleEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Runs the load before child controls are bound, so the DataSource set here is the one the
    ''' repeater pr binds against.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)

        MyBase.OnDataBinding(e)
        loadPrograms(Attributes("channel_number"))

    End Sub

End Class
