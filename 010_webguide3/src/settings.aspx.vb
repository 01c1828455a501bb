Imports System.Data
Imports System.Management
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net

''' <summary>
''' Settings page that edits key/value entries of web.config through a DataSet, lists the recording
''' event log grouped by day, shows recording storage usage as a 20-cell meter, and can start a
''' guide update or clear and download the history.
''' </summary>
Public Class settings
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Protected WithEvents setting_title As System.Web.UI.WebControls.Label
    Protected WithEvents guide_rows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents homepage_rows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents password As System.Web.UI.WebControls.TextBox
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents save_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents use_password As System.Web.UI.WebControls.CheckBox
    Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cancel_series_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents cancel_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents recorded_tv_share As System.Web.UI.WebControls.TextBox
    Protected WithEvents share_test As System.Web.UI.WebControls.HyperLink
    Protected WithEvents color_grid As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents button_update_guide As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Td3 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents log_repeater As System.Web.UI.WebControls.Repeater
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Td1 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents clear_history_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents list As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents xml_download As System.Web.UI.WebControls.LinkButton
    Protected WithEvents error_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents guide_update_message As System.Web.UI.WebControls.Label
    Protected WithEvents settings_mce_title As System.Web.UI.WebControls.Label
    Protected WithEvents recording_history As System.Web.UI.WebControls.Label
    Protected WithEvents recorder_storage As System.Web.UI.WebControls.Label
    Protected WithEvents storage_drive As System.Web.UI.WebControls.Label
    Protected WithEvents storage_allocation As System.Web.UI.WebControls.Label
    Protected WithEvents storage_meter As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' Holds all of web.config parsed by ReadXml. The "add" table's rows carry the key/value pairs
    ''' that getSetting reads and saveSetting changes, and saveConfig writes the whole set back. It
    ''' is rebuilt on every request in Page_Load.
    ''' </summary>
    Dim ds As DataSet
    ''' <summary>
    ''' Filled by loadLog on every request. Because Page_Load runs before postback click handlers,
    ''' xml_download_Click always finds this request's copy of the history here.
    ''' </summary>
    Dim logds As DataSet
    Public utility As New utility

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object
#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters here: web.config is read before loadConfig, and loadConfig runs before
    ''' buildShare, so the share link uses the saved value on the first request and the posted value
    ''' on later postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' title
        setting_title.Text = utility.GetString(Application, "settings_webguide_title")
        settings_mce_title.Text = utility.GetString(Application, "settings_mce_title")

        button_update_guide.Text = utility.GetString(Application, "settings_update_guide")
        guide_update_message.Text = utility.GetString(Application, "settings_guide_update_message")

        recording_history.Text = utility.GetString(Application, "settings_recording_history")
        color_grid.Text = utility.GetString(Application, "settings_color_grid")

        use_password.Text = utility.GetString(Application, "settings_use_password")
        save_button.Text = utility.GetString(Application, "settings_save_button")
        cancel_button.Text = utility.GetString(Application, "settings_cancel_button")

        ds = New DataSet
        ' ReadXml infers tables from element names, so each <add> element becomes a row of the
        ' "add" table with its key and value attributes as columns.
        ds.ReadXml(Server.MapPath("web.config"))
        ' The saved values are loaded only on the first request; on a postback the controls keep
        ' what the user submitted, and those values are what saveConfig stores.
        If Not IsPostBack Then
            loadConfig()
        End If
        loadLog()
        buildShare()
        ' Resynced on every request, because use_password_CheckedChanged fires only on a postback
        ' where the checkbox actually changed.
        password.Enabled = use_password.Checked

        Dim rdisp As ehiProxy.RecordingDispatcher
        Dim mgr As ehiProxy.ResourceMgrClass
        Dim rec As ehiProxy.RecordingML
        ' Any failure reaching the recording objects is swallowed, leaving the drive and
        ' allocation labels empty and no meter drawn.
        Try
            mgr = New ehiProxy.ResourceMgrClass()
            mgr.GetRecordingDispatcher(rdisp)
            rdisp.GetRecordingML(rec, False)
            rdisp = Nothing
            mgr = Nothing
            storage_drive.Text = rec.Recycler.RecordingLocation()
            ' The percentage is used space at the recording location divided by the quota, times
            ' 100, e.g. 30 used of a 120 quota gives 25, shown as "25% full" with no decimals.
            storage_allocation.Text = FormatNumber((rec.Recycler.UsedRecordingSpace(rec.Recycler.RecordingLocation()) / rec.Recycler.Quota()) * 100, 0) & "% full"
            drawMeter((rec.Recycler.UsedRecordingSpace(rec.Recycler.RecordingLocation()) / rec.Recycler.Quota()) * 100)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds one table row of 20 cells, each 5% wide. Cell x gets the filled style when x*5 is
    ''' strictly below percent. For example, 37 fills cells 1–7, 40 also fills only 1–7, and 100
    ''' fills 19 cells.
    ''' </summary>
    Sub drawMeter(ByVal percent As Integer)
        Dim meter As New HtmlTable
        meter.Width = "100%"

        Dim row As New HtmlTableRow
        Dim cell As HtmlTableCell
        For x As Integer = 1 To 20
            cell = New HtmlTableCell
            cell.Style.Add("width", "5%")
            If (x * 5) < percent Then
                cell.Attributes.Add("class", "search_header")
            Else
                cell.Attributes.Add("class", "search_row")
            End If
            cell.InnerHtml = "&nbsp;"
            row.Cells.Add(cell)
        Next
        meter.Rows.Add(row)

        storage_meter.Controls.Add(meter)

    End Sub

    ''' <summary>
    ''' Enumerates the Win32_LogicalDisk instances through WMI and returns FreeSpace of the one
    ''' named exactly "C:". If none matches, it returns the ULong default of 0.
    ''' </summary>
    Function GetDiskSpace() As ULong
        Dim driveClass As ManagementClass = New ManagementClass("Win32_LogicalDisk")
        Dim driveSet As ManagementObjectCollection = driveClass.GetInstances()
        Dim item As ManagementObject

        For Each item In driveSet
            If StrComp(item("Name"), "C:") = 0 Then
                GetDiskSpace = DirectCast(item("FreeSpace"), ULong)
            End If
        Next

    End Function

    ''' <summary>
    ''' Copies the recording event log into a DataTable, keeps it in logds for download, and renders
    ''' it through fillLog.
    ''' </summary>
    Sub loadLog()

        Dim log As New RecordingObjects.RecordingEventLog()
        Dim entries As MCDiagnostics.MCEventLogEntryCollection
        entries = RecordingObjects.RecordingEventLog.Entries

        ' Create a DataTable.
        Dim dt As New DataTable("entries")

        dt.Columns.Add("message", GetType(String))
        dt.Columns.Add("title", GetType(String))
        dt.Columns.Add("subtitle", GetType(String))
        dt.Columns.Add("EventName", GetType(String))
        dt.Columns.Add("datetime", GetType(DateTime))

        ' Walks the entries from the last index down to 0, so the table is in the reverse of the
        ' collection's order. With an empty log, Count-1 is -1 and the loop does not run.
        For i As Integer = entries.Count - 1 To 0 Step -1
            Dim dr As DataRow

            dr = dt.NewRow()
            dr("message") = entries(i).Message
            dr("datetime") = entries(i).TimeGenerated
            ' If the cast to RecordingEventLogEntry or a property read fails, the row still gets
            ' its message and date, but EventName, title and subtitle stay DBNull, and "Not<br>"
            ' is written to the response.
            Try
                Dim r As RecordingObjects.RecordingEventLogEntry = entries(i)
                dr("EventName") = r.GetEventName
                dr("title") = r.Title
                dr("subtitle") = r.SubTitle
            Catch ex As Exception
                Response.Write("Not<br>")
            End Try


            ' Null title and subtitle become empty strings so fillLog's comparisons and CStr work.
            ' EventName is left as DBNull, which fillLog's inner Try absorbs.
            If dr("subtitle") Is DBNull.Value Then dr("subtitle") = ""
            If dr("title") Is DBNull.Value Then dr("title") = ""
            dt.Rows.Add(dr)

        Next

        ' The DataSet name becomes the root element of the downloaded XML, and each row becomes an
        ' "entries" element.
        logds = New DataSet("recording_history-WebGuide3")
        logds.Tables.Add(dt)



        fillLog(dt)

    End Sub

    ''' <summary>
    ''' Writes raw table markup into the list placeholder, interleaving LiteralControls with Labels.
    ''' A date header is emitted only when the formatted date text changes, so it relies on
    ''' loadLog's ordering to keep each day's rows together.
    ''' </summary>
    Sub fillLog(ByVal dt As DataTable)
        Dim currentDate As String = ""
        For Each dr As DataRow In dt.Rows
            Try
                Dim l_date As New Label
                ' Late-bound calls on the Object column value. Both sides are compared as local
                ' short-date strings, so any entry dated today shows the "global_today" text
                ' instead of a long date.
                Dim shortDate As Object = dr("datetime").ToLocalTime.ToShortDateString
                Dim currentTime As DateTime = Now
                If shortDate = currentTime.ToShortDateString Then
                    l_date.Text = utility.GetString(Application, "global_today")
                Else
                    l_date.Text = Format(dr("datetime").ToLocalTime, utility.GetString(Application, "global_day_date_long"))
                End If

                ' Example: entries dated today, today, yesterday produce a today header, two rows,
                ' a spacer row, a long-date header, and one row. No spacer comes before the first
                ' header.
                If l_date.Text <> currentDate Then
                    If currentDate <> "" Then
                        list.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 6pt;"">&nbsp;&nbsp;</td></tr>"))
                    End If
                    list.Controls.Add(New LiteralControl("<tr class=""search_header""><td colspan=2 >"))
                    list.Controls.Add(l_date)
                    list.Controls.Add(New LiteralControl("</td></tr>"))
                    currentDate = l_date.Text
                End If

                Dim l_title As New Label
                l_title.Text = Server.HtmlEncode(CStr(dr("title")))
                ' A title of News with a subtitle of Late renders as News - "Late". Both parts are
                ' HTML-encoded, and an entry with neither shows "Unknown".
                If dr("subtitle") <> "" Then
                    l_title.Text &= "&nbsp;-&nbsp;""" & Server.HtmlEncode(CStr(dr("subtitle"))) & """&nbsp;&nbsp;"
                End If
                If l_title.Text = "" Then l_title.Text = "Unknown"

                ' Maps EventName to a status word. The exact names must be tested first, because
                ' "DeletedOneTimeRequest" also contains "Deleted". Names matching no rule are
                ' shown as they are, and a DBNull name throws inside the Try, leaving cell as
                ' Nothing.
                Dim cell As String
                Try
                    cell = dr("EventName")
                    If cell = "DeletedOneTimeRequest" Or cell = "DeletedSeriesRequest" Or cell = "CanceledInstance" Then
                        cell = "Canceled"
                    Else
                        If cell.IndexOf("Deleted") > -1 Then
                            cell = "Deleted"
                        Else
                            If cell.IndexOf("Completed") > -1 Then
                                cell = "Recorded"
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                Dim message As String = dr("message")
                ' The full message is HTML-encoded into the row's title attribute, so it appears
                ' as a tooltip.
                list.Controls.Add(New LiteralControl("<tr title=""" + Server.HtmlEncode(message) + """ style=""cursor:default""><td width=80% class=""search_row"">"))
                list.Controls.Add(l_title)
                list.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
                list.Controls.Add(New LiteralControl(Server.HtmlEncode(cell) + "&nbsp;</td></tr>"))
            Catch ex As Exception
                ' A failure anywhere in a row skips that row and writes the exception as an HTML
                ' comment.
                Response.Write("<!-- Error: " + ex.ToString() + " -->")
            End Try
        Next
    End Sub

    Sub buildShare()
        ' Builds a UNC path from the local host name and share box: host MEDIA with share
        ' "Recorded TV" gives \\MEDIA\Recorded TV. The link text is encoded, while NavigateUrl
        ' uses the raw path.
        share_test.Text = Server.HtmlEncode("\\" + Dns.GetHostName + "\" + recorded_tv_share.Text)
        share_test.NavigateUrl = "\\" + Dns.GetHostName + "\" + recorded_tv_share.Text
        If Directory.Exists("\\" + Dns.GetHostName + "\" + recorded_tv_share.Text) = False Then
        End If
    End Sub

    Private Sub use_password_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles use_password.CheckedChanged
        password.Enabled = use_password.Checked
    End Sub

    ''' <summary>
    ''' color_grid is stored as text such as "True" and converted implicitly. A non-empty stored
    ''' password turns the checkbox on. The stored row counts must match existing list items for
    ''' SelectedValue to accept them.
    ''' </summary>
    Private Sub loadConfig()
        password.Text = getSetting("password")
        If password.Text <> "" Then
            use_password.Checked = True
        End If
        recorded_tv_share.Text = getSetting("recorded_tv_share")
        guide_rows.SelectedValue = getSetting("guide_rows")
        homepage_rows.SelectedValue = getSetting("homepage_rows")
        color_grid.Checked = getSetting("color_grid")
    End Sub

    ''' <summary>
    ''' Only keys already present in the "add" table are updated. Writing web.config triggers an
    ''' ASP.NET application restart. On a write failure the error row is shown and the page stays;
    ''' on success the browser returns to the folder root.
    ''' </summary>
    Private Sub saveConfig()
        If use_password.Checked Then
            saveSetting("password", password.Text)
        Else
            ' An empty password is how "no password" is stored, and loadConfig reads it back as
            ' unchecked.
            saveSetting("password", "")
        End If

        saveSetting("recorded_tv_share", recorded_tv_share.Text)
        saveSetting("guide_rows", guide_rows.SelectedValue)
        saveSetting("homepage_rows", homepage_rows.SelectedValue)
        saveSetting("color_grid", color_grid.Checked)
        Try
            ds.WriteXml(Server.MapPath("web.config"))
        Catch ex As Exception
            error_row.Visible = True
            Return
        End Try
        Response.Redirect("./")
    End Sub

    Private Sub saveSetting(ByVal key As String, ByVal value As String)
        ' Updates every row whose key matches. A key with no row is silently ignored, since no row
        ' is ever added.
        For Each dr As DataRow In ds.Tables("add").Rows
            If dr("key") = key Then
                dr("value") = value
            End If
        Next
    End Sub

    Private Function getSetting(ByVal key As String) As String
        ' Returns the value of the first matching row, or Nothing when the key is absent.
        For Each dr As DataRow In ds.Tables("add").Rows
            If dr("key") = key Then
                Return dr("value")
            End If
        Next
    End Function

    Private Sub save_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save_button.Click
        saveConfig()
    End Sub

    Private Sub cancel_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel_button.Click
        Response.Redirect("./")
    End Sub
    Sub loadRec()
        Dim rdisp As ehiProxy.RecordingDispatcher
        Dim mgr As ehiProxy.ResourceMgrClass
        Dim recml As ehiProxy.RecordingML
        Try
            mgr = New ehiProxy.ResourceMgrClass()
            mgr.GetRecordingDispatcher(rdisp)
            rdisp.GetRecordingML(recml, False)
            rdisp = Nothing
            mgr = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " + ex.ToString() + " -->")
        End Try
    End Sub
    Private Sub button_update_guide_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles button_update_guide.Click
        ' Sets the whole process's current directory to the ehome folder beside the system folder,
        ' e.g. C:\Windows\system32 gives C:\Windows\ehome. It then obtains the ehepgdat object
        ' from the resource manager and runs it with 0. There is no Try, so failures propagate.
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"
        Microsoft.Ehome.Epg.Guide.Initialize()
        'create ehepgdat run object via resource manager
        Dim pEhepgdat As ehiProxy.IEhepgdat
        Dim c As Microsoft.Ehome.Epg.Guide
        Dim pResourceMgr As New ehiProxy.ResourceMgrClass()

        pResourceMgr.GetEhepgdat(pEhepgdat)

        'call ehepgdat run method
        c = Microsoft.Ehome.Epg.Guide.CurrentEPG
        pEhepgdat.Run(0)


        guide_update_message.Visible = True
    End Sub


    ''' <summary>
    ''' Page_Load has already rendered the old log into list, so the placeholder is cleared and
    ''' loadLog rerun to make both the display and logds reflect the emptied log.
    ''' </summary>
    Private Sub clear_history_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles clear_history_button.Click
        Dim log As New RecordingObjects.RecordingEventLog()
        RecordingObjects.RecordingEventLog.Clear()
        list.Controls.Clear()
        loadLog()
    End Sub

    ''' <summary>
    ''' Sends logds as an attachment named history.xml. Response.End stops the page so no page
    ''' markup follows the XML.
    ''' </summary>
    Private Sub xml_download_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles xml_download.Click
        Response.ContentType = "text/xml"
        Response.AddHeader("Content-Disposition", "attachment;filename=history.xml")

        Dim sw As New StringWriter()
        logds.WriteXml(sw)
        Response.Write(sw.ToString)
        Response.End()
    End Sub
End Class
