''' <summary>
''' Renders one program cell in the mobile guide grid from string attributes set by its container:
''' title, start and end times, program_id, record_mode, genre and show. OnDataBinding picks a
''' recording icon for the record_mode code and shows continuation markers when the program runs
''' past either edge of the Session grid window. It also links the title to the program info popup
''' and sizes the cell's column span with computeWidth in five-minute columns. Finally it truncates
''' the title to fit that span and chooses a CSS class for selection or genre. Failures are written
''' to the page as HTML comments.
''' </summary>
Public Class mobile_grid_program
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
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Returns how many five-minute columns the program occupies inside the grid window. Both times
    ''' are first rounded down to a multiple of five minutes, then any part before grid_start or
    ''' after grid_end is subtracted. Example: 7:47 to 8:31 in an 8:00 to 10:00 window rounds to
    ''' 7:45 to 8:30; 45 minutes minus 15 outside gives 30, so 6 columns. On an exception the
    ''' function returns 0.
    ''' </summary>
    Private Function computeWidth(ByVal start_time As Date, ByVal end_time As Date, ByVal grid_start As Date, ByVal grid_end As Date) As Double
        Try
            While (start_time.Minute Mod 5) > 0
                start_time = start_time.AddMinutes(-1)
            End While
            While (end_time.Minute Mod 5) > 0
                end_time = end_time.AddMinutes(-1)
            End While

            Dim grid_number_columns As Integer = grid_end.Subtract(grid_start).TotalMinutes
            Dim width As Integer = end_time.Subtract(start_time).TotalMinutes

            If Date.Compare(start_time, grid_start) < 0 Then
                width = width - grid_start.Subtract(start_time).TotalMinutes
            End If

            If Date.Compare(end_time, grid_end) > 0 Then
                width = width - end_time.Subtract(grid_end).TotalMinutes
            End If

            Return width / 5
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try

    End Function

    Private Sub program_title_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clears the stored selection before bubbling the click up, then highlights this cell.
        Session("grid_selected_entry") = ""
        Me.RaiseBubbleEvent(Me, e)
        gc.Attributes("class") = "grid_selected"
    End Sub

    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        Try
            MyBase.OnDataBinding(e)

            Dim start As Date = Session("grid_start")
            Dim end_date As Date = Session("grid_end")
            Dim start_time As Date = Attributes("start_time")
            Dim end_time As Date = Attributes("end_time")

            pt.Text = Attributes("title")

            ' Any recording code above 0 places a non-repeating icon at the cell's right edge.
            ' Codes 1 to 6 then choose the icon, matching the codes built by the row control.
            If CDbl(Attributes("record_mode")) > 0 Then
                pc.Style.Add("background-position", "center right")
                pc.Style.Add("background-repeat", "no-repeat")
                pc.Style.Add("background-image", "none")
            End If
            If CDbl(Attributes("record_mode")) = 1 Then 'records
                pc.Style.Add("background-image", "url(../images/recordsingle.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 2 Then 'records
                pc.Style.Add("background-image", "url(../images/recordseries.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 3 Then 'records
                pc.Style.Add("background-image", "url(../images/warning_single.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 4 Then 'records
                pc.Style.Add("background-image", "url(../images/warning_series.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 5 Then 'records
                pc.Style.Add("background-image", "url(../images/recordseries_skip.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 6 Then 'records
                pc.Style.Add("background-image", "url(../images/recordsingle_skip.gif)")
            End If

            ' The one-second allowance means a program starting exactly at grid start gets no left
            ' marker.
            If Date.Compare(start_time, start.AddSeconds(-1)) < 0 Then
                left_continue.Visible = True
            Else
                left_continue.Visible = False
            End If
            If Date.Compare(end_time, end_date) > 0 Then
                right_continue.Visible = True
            Else
                right_continue.Visible = False
            End If

            If Not Attributes("title") = "?" Then
                ' Entries filtered out by category keep their cell and column span but are blanked
                ' and hidden, so the row's layout stays aligned with other channels.
                If (Not (Attributes("show").ToLower = "false")) Then
                    pt.NavigateUrl = "mobile_program_info_popup.aspx?guid=" & Attributes("program_id") & ""
                    Try
                        gc.Attributes.Add("title", Attributes("title") & vbCrLf & start_time.ToLocalTime.ToShortTimeString & " - " & end_time.ToLocalTime.ToShortTimeString)
                    Catch ex As Exception
                        Response.Write("<!-- Error: " & start_time.ToLongDateString & " --- " & ex.ToString & " -->")
                    End Try
                Else
                    PT.Text = ""
                    gc.Style.Add("visibility", "hidden")
                End If
            Else
                ' For no-data cells, a start more than 5000 days before now is replaced by the
                ' full grid window, so the cell spans every column.
                Dim time_diff As TimeSpan = Now.Subtract(start_time)
                If time_diff.TotalDays > 5000 Then
                    start_time = start
                    end_time = end_date
                End If
                PT.Text = "No data available."
            End If

            Dim width As Double = computeWidth(start_time, end_time, start, end_date)
            ' Character limits indexed by column count. Example: 6 columns allows 18, so a title
            ' over 21 characters becomes its first 15 characters, trimmed, plus an ellipsis. A
            ' width past the table's last index throws and is ignored, leaving the title whole.
            Dim max_characters() As Integer = New Integer() {3, 3, 4, 6, 12, 15, 18, 21, 23, 26, 32, 40, 43, 46, 50, 53, 55, 55, 55, 60, 60}

            Try

                If PT.Text.Length > max_characters(width) + 3 Then
                    PT.Text = PT.Text.Substring(0, max_characters(width) - 3).Trim & "…"
                End If
            Catch ex As Exception

            End Try

            gc.ColSpan = width

            If Attributes("title") = "?" Then
                gc.Attributes("class") = "grid_default"
                pc.Style("cursor") = "default"
            ElseIf Session("grid_selected_entry") = Attributes("program_id") Then
                gc.Attributes("class") = "grid_selected"
            Else
                If Attributes("genre").IndexOf("Movies") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_movie"
                ElseIf Attributes("genre").IndexOf("Sports") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_sports"
                ElseIf (Attributes("genre").IndexOf("Kids") > -1 Or Attributes("genre").IndexOf("Children") > -1) And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_kids"
                Else
                    gc.Attributes("class") = "grid_default"
                End If
            End If
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try


    End Sub

End Class
