Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports ehiProxy

''' <summary>
''' Header control that sets security and the version on init, then on load shows recording and
''' disk-space icons, an optional new-version notice and a once-per-session background schedule
''' exchange.
''' </summary>
Public Class header
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Version compared with the one reported by the update service.
    ''' </summary>
    Private this_version As String = "3.0.15"
    Private rec As ehiProxy.RecordingML
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents recording As System.Web.UI.WebControls.Label
    Protected WithEvents recording_holder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents status_bar As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' Turns code access security off when it is on; if that fails, the error is written out
        ' and the response ends.
        If System.Security.SecurityManager.SecurityEnabled = True Then
            Try
                System.Security.SecurityManager.SecurityEnabled = False
            Catch ex As Exception
                Response.Write("Error:  Something bad happened trying to set security.<br>" & ex.ToString())
                Response.End()
            End Try
        End If
        ' Stored in session so Page_Load can compare it with the service version.
        Session("this_version") = this_version

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        getStatus()


        ' The update check runs at most once per session, and only when check_updates is set.
        If Session("ws_version") Is Nothing And CBool(System.Configuration.ConfigurationSettings.AppSettings("check_updates")) Then
            ' Seeded with the local version so a failed or timed-out call leaves both equal and no
            ' notice appears.
            Session("ws_version") = Session("this_version")
            Try
                Dim update_check As New com.lanrorio.ws
                ' Timeout in milliseconds, so the header waits at most five seconds.
                update_check.Timeout = 5000
                Session("ws_version") = update_check.GetVersion
            Catch ex As Exception

            End Try
        End If

        ' The notice appears only when the service returned a different version.
        If (Session("this_version") <> Session("ws_version")) And Not (Session("ws_version") Is Nothing) Then
            status_bar.Text = "New version (" & Session("ws_version") & ") <a href='http://updates.example/webguide' target='_blank'><font color='#115511'>available</font></a>."
        End If

        ' The timestamp is set before queuing, so later loads in the same session skip the
        ' exchange.
        If Session("last_se_update") Is Nothing And CBool(System.Configuration.ConfigurationSettings.AppSettings("schedule_exchange")) Then
            Session("last_se_update") = Now()
            ' Runs on a pool thread so the page does not wait for the exchange.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf doUpdate)
        End If

    End Sub
    ''' <summary>
    ''' Background exchange; errors are swallowed because no request is around to report them to.
    ''' </summary>
    Private Sub doUpdate(ByVal obj As Object)
        Threading.Thread.Sleep(500)
        Dim chlist As New TopList
        Try
            chlist.sendList(False, Nothing)
        Catch ex As exception
            'do nothing 
        End Try

    End Sub
    ''' <summary>
    ''' Fills the rec field through the recording dispatcher; on failure rec stays Nothing and the
    ''' error becomes an HTML comment.
    ''' </summary>
    Public Sub loadRec()
        Dim rs As ehiProxy.ResourceMgrClass
        Dim recpass As ehiProxy.RecordingDispatcher
        Try

            rs = New ehiProxy.ResourceMgrClass
            rs.GetRecordingDispatcher(recpass)
            recpass.GetRecordingML(rec, False)
            recpass = Nothing
            rs = Nothing
        Catch gsex As Exception
            Response.Write("<!-- Error: " & gsex.ToString & " -->")
        End Try
    End Sub
    Public Sub getStatus()
        Try

            ' The recording manager is loaded lazily, once per control instance.
            If rec Is Nothing Then loadRec()

            Dim cis As IRecordingScheduleItemsIDs
            cis = rec.RecordingScheduleItems.ItemsWithState(MSEPG_RECORDINGSTATE.MSEPGR_STATE_IN_PROGRESS)
            Dim state As String = ""
            For Each c As ehiProxy.IRecordingScheduleItem In cis
                Try
                    Dim i As New HyperLink
                    ' Each icon calls the client-side getInfo script with the schedule entry id.
                    i.NavigateUrl = "javascript:getInfo('" & c.ScheduleEntryID & "');"
                    i.Text = "="
                    i.Style.Add("text-decoration", "none")
                    i.ForeColor = Drawing.Color.Red
                    i.Font.Name = "WebDings"
                    i.ToolTip = c.Title & " - " & c.EpisodeTitle & " (" & c.StartTime.ToLocalTime.ToShortTimeString & " - " & c.EndTime.ToLocalTime.ToShortTimeString & "  " & c.CallSign & ")"
                    recording_holder.Controls.Add(i)
                Catch exx As Exception
                End Try

            Next c

            Try
                Dim rs As ehiProxy.ResourceMgrClass
                Dim recpass As ehiProxy.RecordingDispatcher
                ' This local rec hides the field, so the disk check uses a newly fetched recording
                ' manager.
                Dim rec As ehiProxy.RecordingML
                rs = New ehiProxy.ResourceMgrClass
                rs.GetRecordingDispatcher(recpass)

                recpass.GetRecordingML(rec, False)

                recpass = Nothing
                rs = Nothing

                ' Percent of quota used: 95 used of a quota of 100 gives 95, which is over 90, so
                ' a warning icon reading "95% full" is added.
                If rec.Recycler.UsedRecordingSpace(rec.Recycler.RecordingLocation) / rec.Recycler.Quota * 100 > 90 Then
                    Dim i As New HyperLink
                    i.NavigateUrl = "javascript:;"
                    i.Text = "i"
                    i.Style.Add("text-decoration", "none")
                    i.ForeColor = Drawing.Color.Red
                    i.Font.Name = "WebDings"
                    i.ToolTip = "Low disk space! " & vbCrLf & FormatNumber((rec.Recycler.UsedRecordingSpace(rec.Recycler.RecordingLocation) / rec.Recycler.Quota * 100), 0) & "% full"
                    recording_holder.Controls.Add(i)
                End If
            Catch ex As Exception
            End Try

        Catch gsex As Exception
            Response.Write("<!-- Error: " & gsex.ToString & " -->")
        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Added at prerender, so this comment comes after the rest of the control's markup.
        Me.Controls.Add(New LiteralControl("<!-- Copyright 2005 - Example Author - webmaster@guide.example -->"))
    End Sub

End Class
