''' <summary>
'''This control is used to draw a single program into the grid.
''' </summary>
Partial Public Class grid_program
    Inherits System.Web.UI.UserControl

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
        'Put user code to initialize the page here
    End Sub


    ''' <summary>
    ''' Works out how many 5-minute grid columns a program covers. Both ends are rounded down to a
    ''' 5-minute mark, and any part outside the grid window is cut off. For example, a program from
    ''' 8:03 to 8:47 becomes 8:00 to 8:45, which is 45 minutes. In a grid starting at 8:30, the 30
    ''' minutes before 8:30 are removed, leaving 15 minutes, so the result is 3.
    ''' </summary>
    Private Function computeWidth(ByVal start_time As DateTime, ByVal end_time As DateTime, ByVal grid_start As DateTime, ByVal grid_end As DateTime) As Double

        Try

            ' Steps back one minute at a time until the minute is a multiple of 5, so 8:03 becomes
            ' 8:00 and 8:05 stays as it is.
            While start_time.Minute Mod 5 > 0
                start_time = start_time.AddMinutes(-1)
            End While

            While end_time.Minute Mod 5 > 0
                end_time = end_time.AddMinutes(-1)
            End While

            Dim grid_length As Integer = CInt(grid_end.Subtract(grid_start).TotalMinutes)
            Dim program_length As Integer = CInt(end_time.Subtract(start_time).TotalMinutes)

            ' Only the part of the program that lies inside the grid counts toward the width, so
            ' time before the grid start is subtracted.
            If start_time < grid_start Then
                program_length = CInt(program_length - grid_start.Subtract(start_time).TotalMinutes)
            End If

            If end_time > grid_end Then
                program_length = CInt(program_length - end_time.Subtract(grid_end).TotalMinutes)
            End If

            ' Integer minutes divided by 5 give a Double; after rounding the ends down, the
            ' quotient is a whole number whenever both ends fall on or inside the grid.
            Return program_length / 5

        Catch ex As Exception
            ' The error goes into the page as an HTML comment, so it is hidden from the viewer,
            ' and the function then returns zero.
            Response.Write("<!-- Error: " & Server.HtmlEncode(ex.ToString) & " -->")
        End Try

        ' Nothing converts to 0.0 for a Double, so a failed calculation gives the cell no columns.
        Return Nothing

    End Function

    ''' <summary>
    ''' Clears the stored selection and passes the click up to the parent controls with
    ''' RaiseBubbleEvent. It then styles this cell as selected right away, without waiting for the
    ''' next data binding.
    ''' </summary>
    Private Sub program_title_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Session("grid_selected_entry") = ""
        RaiseBubbleEvent(Me, e)
        gc.Attributes("class") = "grid_selected"

    End Sub

    ''' <summary>
    ''' Builds the cell from values that must be set before binding. The grid window comes from
    ''' Session("grid_start") and Session("grid_end"); the program details come from this control's
    ''' Attributes. Any exception is written out as a hidden HTML comment.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)

        Try

            MyBase.OnDataBinding(e)

            Dim grid_start As DateTime = CDate(Session("grid_start"))
            Dim grid_end As DateTime = CDate(Session("grid_end"))
            Dim program_start As DateTime = CDate(Attributes("start_time"))
            Dim program_end As DateTime = CDate(Attributes("end_time"))

            ' The title is HTML-encoded here, and the truncation step below decodes it again
            ' before measuring its length.
            pt.Text = Server.HtmlEncode(Attributes("title"))

            'Draw red record icon
            If CDbl(Attributes("record_mode")) > 0 Then
                ' For any positive record mode, the icon position is set and the image is first
                ' reset to none. Modes 1 to 6 then choose an icon; any other positive value leaves
                ' no image.
                pc.Style.Add("background-position", "center right")
                pc.Style.Add("background-repeat", "no-repeat")
                pc.Style.Add("background-image", "none")
            End If
            If CDbl(Attributes("record_mode")) = 1 Then
                pc.Style.Add("background-image", "url(images/recordsingle.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 2 Then
                pc.Style.Add("background-image", "url(images/recordseries.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 3 Then
                pc.Style.Add("background-image", "url(images/warning_single.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 4 Then
                pc.Style.Add("background-image", "url(images/warning_series.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 5 Then
                pc.Style.Add("background-image", "url(images/recordseries_skip.gif)")
            ElseIf CDbl(Attributes("record_mode")) = 6 Then
                pc.Style.Add("background-image", "url(images/recordsingle_skip.gif)")
            End If

            ' The one-second margin means a program starting exactly at the grid start, or less
            ' than a second before it, gets no left continuation marker.
            If program_start < grid_start.AddSeconds(-1) Then
                left_continue.Visible = True
            Else
                left_continue.Visible = False
            End If

            If program_end > grid_end Then
                right_continue.Visible = True
            Else
                right_continue.Visible = False
            End If

            Dim width As Double

            ' A title of "?" marks a placeholder entry. It gets no click handler and no tooltip.
            If Attributes("title") <> "?" Then

                ' When "show" is "false", the cell still takes up its columns, but it is hidden
                ' and has no text.
                If Attributes("show").ToLower <> "false" Then

                    gc.Attributes.Add("onclick", "getInfo('" & Attributes("program_id") & "');")

                    Try
                        If Not Configuration.ConfigurationSettings.AppSettings("grid_show_description_in_tooltip") Is Nothing Then
                            If CBool(Configuration.ConfigurationSettings.AppSettings("grid_show_description_in_tooltip")) Then
                                gc.Attributes.Add("title", Attributes("title") & "  " & program_start.ToLocalTime().ToShortTimeString() & " - " & program_end.ToLocalTime().ToShortTimeString() & IIf(Attributes("description") <> "", vbCrLf, "") & Attributes("description"))
                            Else
                                gc.Attributes.Add("title", Attributes("title") & vbCrLf & program_start.ToLocalTime().ToShortTimeString() & " - " & program_end.ToLocalTime().ToShortTimeString())
                            End If
                        Else
                            gc.Attributes.Add("title", Attributes("title") & vbCrLf & program_start.ToLocalTime().ToShortTimeString() & " - " & program_end.ToLocalTime().ToShortTimeString())
                        End If
                    Catch ex As Exception
                        Response.Write("<!-- Error: " & program_start.ToLongDateString() & " --- " & Server.HtmlEncode(ex.ToString) & " -->")
                    End Try

                Else

                    pt.Text = ""
                    gc.Style.Add("visibility", "hidden")

                End If

            Else

                ' A placeholder whose start time is more than 5000 days ago is stretched across
                ' the whole grid window.
                If Now.Subtract(program_start).TotalDays > 5000 Then
                    program_start = grid_start
                    program_end = grid_end
                End If
                pt.Text = "No data available."

            End If

            width = computeWidth(program_start, program_end, grid_start, grid_end)

            ' Holds the maximum title length, in characters, for each column count from 0 to 20.
            ' For example, at width 4 the limit is 12, so a 20-character title (longer than 15) is
            ' cut to 9 characters plus "…". A width above 20 is out of range; the exception is
            ' swallowed and the title stays uncut.
            Dim maxmarks() As Integer = New Integer() {3, 3, 4, 6, 12, 15, 18, 21, 23, 26, 32, 40, 43, 46, 50, 53, 55, 55, 55, 60, 60}
            Try
                Dim titleText As String = Server.HtmlDecode(pt.Text)
                If titleText.Length > maxmarks(CInt(width)) + 3 Then
                    pt.Text = Server.HtmlEncode(titleText.Substring(0, maxmarks(CInt(width)) - 3).Trim & "…")
                End If
            Catch ex As Exception
            End Try

            ' The column span is set outside the truncation Try, so the cell still gets its width
            ' if truncation fails.
            gc.ColSpan = CInt(width)

            ' The checks run in order: placeholder first, then the selected program, then the
            ' category. The category match is also tried in order, so a category containing both
            ' "movie" and "sports" gets grid_movie.
            If Attributes("title") = "?" Then

                gc.Attributes("class") = "grid_default"
                pc.Style("cursor") = "default"

            ElseIf Session("grid_selected_entry") = Attributes("program_id") Then

                gc.Attributes("class") = "grid_selected"

            Else

                ' Colored classes are used only when the color_grid app setting is true. Because
                ' And does not short-circuit, that setting is read and converted on each check.
                If Attributes("category").IndexOf("movie") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_movie"
                ElseIf Attributes("category").IndexOf("sports") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_sports"
                ElseIf Attributes("category").IndexOf("kids") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_kids"
                ElseIf Attributes("category").IndexOf("special") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_default"
                ElseIf Attributes("category").IndexOf("news") > -1 And CBool(Configuration.ConfigurationSettings.AppSettings("color_grid")) Then
                    gc.Attributes("class") = "grid_default"
                Else
                    gc.Attributes("class") = "grid_default"
                End If

            End If

        Catch ex As Exception
            Response.Write("<!-- Error: " & Server.HtmlEncode(ex.ToString) & " -->")
        End Try
    End Sub

End Class
