Imports Microsoft.Win32
Imports System.IO
Imports Microsoft.Ehome.Epg
Imports System.Net
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO.Directory
Imports System.Security.Principal
Imports System.Globalization

''' <summary>
''' Page that shows diagnostic details: the app version stored in the session, the caller's address,
''' the server's time zone offset and daylight-saving state, the first and last times covered by the
''' guide data, and the current region. Access is gated by the login check at the start of
''' Page_Load.
''' </summary>
Public Class about
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' internal_link and external_link are filled by getIP; Page_Load sets only the labels.
    ''' </summary>
    Protected WithEvents internal_link As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ip As System.Web.UI.WebControls.Label
    Protected WithEvents timezone As System.Web.UI.WebControls.Label
    Protected WithEvents data_end As System.Web.UI.WebControls.Label
    Protected WithEvents expires As System.Web.UI.WebControls.Label
    Protected WithEvents download_time As System.Web.UI.WebControls.Label
    Protected WithEvents version As System.Web.UI.WebControls.Label
    Protected WithEvents region_label As System.Web.UI.WebControls.Label
    Protected WithEvents external_link As System.Web.UI.WebControls.HyperLink
    Protected WithEvents source_link As System.Web.UI.WebControls.HyperLink
    Protected WithEvents data_start As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal Sender As Object, ByVal E As EventArgs) Handles MyBase.Load
        ' The redirect happens only when all three hold: the session flag is not 1, the address is
        ' not excluded, and the password setting is non-empty. An empty password setting turns the
        ' check off for everyone. `And` evaluates every operand, so isExcludedAddress runs even
        ' for logged-in users.
        If CBool(Not Session("logged_in") = 1 And _
        Not isExcludedAddress(Request.UserHostAddress) And _
        Not System.Configuration.ConfigurationSettings.AppSettings("password") = "") Then
            SmartNavigation = False
            Response.Redirect("password.aspx")
        End If

        ' Only the exact string "true" enables smart navigation; any other value, including a
        ' missing setting, disables it.
        If System.Configuration.ConfigurationSettings.AppSettings("use_smart_nav") = "true" Then
            SmartNavigation = True
        Else
            SmartNavigation = False
        End If

        version.Text = Session("this_version")
        ip.Text = Request.UserHostAddress
        With System.TimeZone.CurrentTimeZone
            ' The offset is taken at the current instant, so it includes daylight saving when in
            ' effect. For example, a zone five and a half hours ahead gives "5.5 <br>Daylight
            ' Savings: False". The label renders the embedded break as HTML.
            timezone.Text = .GetUtcOffset(Now).TotalHours & " <br>Daylight Savings: " & .IsDaylightSavingTime(Now)
        End With

        Trace.IsEnabled = False

        ' The working directory becomes the "ehome" folder next to the system folder, e.g.
        ' C:\Windows\system32 gives C:\Windows\ehome. It is set before Guide.Initialize so the
        ' guide is loaded from that directory.
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"

        Guide.Initialize()

        Dim epgData As New Ehepgdat()

        Dim epg As Guide = CType(Guide.CurrentEPG, Microsoft.Ehome.Epg.Guide)

        ' The expiry label is always hidden on this page.
        expires.Visible = False

        ' Guide times are converted to server local time before display.
        data_start.Text = epg.StartTime.ToLocalTime
        data_end.Text = epg.EndTime.ToLocalTime

        ' Shown as display name plus ISO code, e.g. "United States (US)".
        region_label.Text = RegionInfo.CurrentRegion.DisplayName & " (" & RegionInfo.CurrentRegion.TwoLetterISORegionName & ")"

    End Sub

    ''' <summary>
    ''' Builds two links to this page's folder: an external one from the public address reported by
    ''' a remote page, and an internal one from the machine name. Each part has its own Try, so a
    ''' failed remote lookup still leaves the internal link set. All errors are swallowed silently.
    ''' </summary>
    Sub getIP()
        Dim wc As New WebClient
        Dim ip As String
        Try

            Dim html_data As String = System.Text.Encoding.ASCII.GetString(wc.DownloadData("http://whatismyip.com"))

            ' 10 is the length of the marker "your ip  -", so s points just past it. If the marker
            ' is missing, IndexOf returns -1 and s becomes 9.
            Dim s As Integer = html_data.ToLower.IndexOf("your ip  -") + 10
            ' InStr is 1-based. Starting at position s means searching from 0-based index s-1, and
            ' its 1-based result minus 1 is the 0-based index of the next "<". e is therefore the
            ' end of the address text.
            Dim e As Integer = InStr(s, html_data, "<") - 1
            ip = html_data.Substring(s, e - s).Trim

            ' A reverse DNS lookup turns the address into a host name. The raw address is used
            ' below only when the name comes back empty.
            Dim ia As System.Net.IPHostEntry = Dns.GetHostByAddress(ip)
            Dim host_name As String = ia.HostName
            For Each a As String In ia.Aliases

            Next
            If Not host_name = "" Then
                ' The path is cut at its last "/", so "/guide/about.aspx" becomes "/guide". A "/"
                ' inside the query string would move the cut point.
                external_link.Text = "http://" & host_name & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
                external_link.NavigateUrl = "http://" & host_name & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
            Else
                external_link.Text = "http://" & ip & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
                external_link.NavigateUrl = "http://" & ip & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
            End If
        Catch ex As Exception

        End Try

        Try
            ' This uses the local machine name with the same folder path, for use inside the local
            ' network.
            internal_link.Text = "http://" & Dns.GetHostName() & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
            internal_link.NavigateUrl = "http://" & Dns.GetHostName() & Request.Url.PathAndQuery.Substring(0, Request.Url.PathAndQuery.LastIndexOf("/"))
        Catch ex As Exception

        End Try

    End Sub

End Class
