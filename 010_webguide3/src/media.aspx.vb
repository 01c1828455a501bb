Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections
Imports System.Drawing

''' <summary>
''' Lets the user browse the video, picture and music folders named in the application settings,
''' open subfolders, climb back through a breadcrumb and pick a file to stream. ViewState holds the
''' current area and an ArrayList of path segments whose first entry is the configured root.
''' buildPath joins those segments, and loadData lists the resulting folder. isInsideArea checks
''' each navigation and file click against the area's root before the code acts on it. A chosen file
''' reaches sendFile.aspx through the session values "stream" and "playfile".
''' </summary>
Public Class media
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'This placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request. It redirects to the password page unless the session is logged in,
    ''' the client address is excluded, or no password is set. It then fills the labels and hides
    ''' rows for areas without a folder. Only the first, non-postback load starts in the videos area
    ''' and lists its root.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Session.Item("logged_in") = 1 And Not isExcludedAddress(Request.UserHostAddress) And System.Configuration.ConfigurationSettings.AppSettings.Item("password") <> "" Then
            Me.SmartNavigation = False
            Response.Redirect("password.aspx")
        End If

        ViewState("me") = "me"

        videos_button.Text = utility.GetString(Application, "media_videos")
        picture_button.Text = utility.GetString(Application, "media_pictures")
        music_button.Text = utility.GetString(Application, "media_music")

        If System.Configuration.ConfigurationSettings.AppSettings.Item("video_folder") <> "" Then
            video_row.Visible = True
        Else
            video_row.Visible = False
        End If

        If System.Configuration.ConfigurationSettings.AppSettings.Item("picture_folder") <> "" Then
            picture_row.Visible = True
        Else
            picture_row.Visible = False
        End If

        If System.Configuration.ConfigurationSettings.AppSettings.Item("music_folder") <> "" Then
            music_row.Visible = True
        Else
            music_row.Visible = False
        End If

        error_row.Visible = False

        If Not IsPostBack Then
            Try
                Dim f As ArrayList = New ArrayList
                f.Add(System.Configuration.ConfigurationSettings.AppSettings.Item("video_folder"))
                ViewState("folders") = f
                ViewState("area") = "videos"
                loadData(CStr(f.Item(0)))
            Catch ex As Exception
                Response.Write("<!-- " & ex.ToString & "-->")
            End Try
        End If

        If System.Configuration.ConfigurationSettings.AppSettings.Item("use_smart_nav") = "true" Then
            Me.SmartNavigation = True
        Else
            Me.SmartNavigation = False
        End If
    End Sub

    ''' <summary>
    ''' Sets the heading and breadcrumb for the current area, then clears both repeaters. It binds
    ''' the subfolders to folder_list and the remaining files, sorted by name, to item_list. Any
    ''' failure shows error_row, writes the exception into an HTML comment and stops.
    ''' </summary>
    Public Sub loadData(ByVal folder As String)
        If ViewState("area") = "videos" Then
            header_label.Text = "Videos"
            updateBreadcrumb("Videos")
        ElseIf ViewState("area") = "pictures" Then
            header_label.Text = "Pictures"
            updateBreadcrumb("Pictures")
        ElseIf ViewState("area") = "music" Then
            header_label.Text = "Music"
            updateBreadcrumb("Music")
        End If

        item_list.Controls.Clear()
        folder_list.Controls.Clear()

        ' An empty list of segments makes buildPath return "", so the method stops here. For
        ' example, choosing Pictures with no picture_folder set leads to this message.
        If folder = "" Then
            error_row.Visible = True
            error_label.Text = "No folder configured."
            Exit Sub
        End If

        Dim file2 As FileInfo
        Dim fileList As ArrayList = New ArrayList
        Dim dirInfo As DirectoryInfo
        Try
            dirInfo = New DirectoryInfo(folder)
        Catch exp1 As Exception
            error_row.Visible = True
            error_label.Text = "Error loading folder: " & exp1.Message
            Response.Write("<!-- Error: " & exp1.ToString & " -->")
            Exit Sub
        End Try

        Try
            folder_list.DataSource = dirInfo.GetDirectories
            folder_list.DataBind()
        Catch exp2 As Exception
            error_row.Visible = True
            error_label.Text = "Error loading folder: " & exp2.Message
            Response.Write("<!-- Error: " & exp2.ToString & " -->")
            Exit Sub
        End Try

        Try
            For Each file2 In dirInfo.GetFiles()
                ' Hidden and system files are left out, and so are files ending in .db or .ini.
                If Not (file2.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden And _
                Not (file2.Attributes And FileAttributes.System) = FileAttributes.System _
                And Not file2.Extension = ".db" And Not file2.Extension = ".ini" Then
                    fileList.Add(file2)
                End If
            Next
        Catch exp3 As Exception
            error_row.Visible = True
            error_label.Text = "Error loading folder: " & exp3.Message
            Response.Write("<!-- Error: " & exp3.ToString & " -->")
            Exit Sub
        End Try

        Dim comp As FileCompareClass = New FileCompareClass
        fileList.Sort(comp)

        Dim dt As DataTable = New DataTable("entries")
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("file", GetType(String))
        dt.Columns.Add("item_date", GetType(String))
        dt.Columns.Add("item_size", GetType(String))
        Dim d As String = ""

        For Each file As FileInfo In fileList
            Dim itemDate As String
            If Not file Is Nothing Then
                Dim row As DataRow = dt.NewRow()
                row.Item("name") = Path.GetFileNameWithoutExtension(file.Name)
                row.Item("file") = file.Name
                Try
                    ' Files created today show only the time. Older files show the weekday, month
                    ' and day, such as "Tue, Mar 4".
                    If file.CreationTime.ToShortDateString = Now.ToShortDateString Then
                        itemDate = file.CreationTime.ToLocalTime.ToShortTimeString
                    Else
                        itemDate = Format(file.CreationTime.ToLocalTime, "ddd, MMM d")
                    End If
                Catch exp As Exception

                End Try
                row.Item("item_date") = itemDate
                Dim s As String = ""
                ' Sizes divide by 1,024,000 per MB and 1,024,000,000 per GB and show no decimals.
                ' So 512,000 bytes shows "500 KB", 5,120,000 bytes shows "5 MB" and 2,048,000,000
                ' bytes shows "2 GB".
                If file.Length < 1024000 Then
                    s = FormatNumber(file.Length / 1024, 0) & " KB"
                ElseIf file.Length < 1024000000 Then
                    s = FormatNumber(file.Length / 1024000, 0) & " MB"
                Else
                    s = FormatNumber(file.Length / 1024000000, 0) & " GB"
                End If
                row.Item("item_size") = s
                dt.Rows.Add(row)
            End If

            ' The repeater is rebound on each pass, so after the last file it shows every row
            ' collected in dt.
            item_list.DataSource = dt
            item_list.DataBind()
        Next

    End Sub

    ''' <summary>
    ''' The clicked row's CommandArgument is appended to the current folder path. buildPath already
    ''' ends in a backslash whenever a segment exists, so no second one is added. A path that
    ''' resolves outside the area's root is ignored without any message.
    ''' </summary>
    Private Sub item_list_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles item_list.ItemCommand
        Dim playfile As String = buildPath() & IIf(buildPath.EndsWith("\"), "", "\") & e.CommandArgument
        If Not isInsideArea(playfile) Then
            Exit Sub
        End If
        Response.ClearContent()
        Session.Item("stream") = True
        Session.Item("playfile") = playfile
        Response.Redirect("sendFile.aspx")
    End Sub

    ''' <summary>
    ''' Maps the area to its setting key, resolves both the root and the candidate to full paths and
    ''' compares the prefix case-insensitively. A separator is appended to the root, so a root of
    ''' D:\Media\Videos accepts D:\Media\Videos\a.avi but rejects D:\Media\VideosOld\a.avi. A
    ''' candidate such as D:\Media\Videos\..\Secret resolves to D:\Media\Secret and also fails. An
    ''' unknown area, a missing setting or a path error returns False.
    ''' </summary>
    Private Function isInsideArea(ByVal candidate As String) As Boolean
        Dim key As String = ""
        If ViewState("area") = "videos" Then
            key = "video_folder"
        ElseIf ViewState("area") = "pictures" Then
            key = "picture_folder"
        ElseIf ViewState("area") = "music" Then
            key = "music_folder"
        End If
        If key = "" Then Return False
        Dim root As String = System.Configuration.ConfigurationSettings.AppSettings.Item(key)
        If root Is Nothing OrElse root = "" Then Return False
        Try
            root = Path.GetFullPath(root)
            If Not root.EndsWith(Path.DirectorySeparatorChar) Then root = root & Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(candidate)
            Return full.Length >= root.Length AndAlso String.Compare(full, 0, root, 0, root.Length, True) = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a backslash after each segment, so ["D:\Media", "Trips"] gives "D:\Media\Trips\" and an
    ''' empty list gives "". ViewState("folders") must already hold the list.
    ''' </summary>
    Public Function buildPath() As String
        Dim list As ArrayList = CType(ViewState("folders"), ArrayList)
        Dim path As String = ""
        Dim name As String
        For Each name In list
            path = path & name & "\"
        Next
        Return path
    End Function

    ''' <summary>
    ''' Binds a copy of the segments with the first entry replaced by the area name, so the stored
    ''' root path stays unchanged. A shallow Clone is enough because only one element slot is
    ''' replaced.
    ''' </summary>
    Public Sub updateBreadcrumb(ByVal rootName As String)
        Dim list As ArrayList = ViewState("folders")

        Dim listCopy As ArrayList = list.Clone()
        If listCopy.Count > 0 Then listCopy(0) = rootName
        breadcrumb.DataSource = listCopy
        breadcrumb.DataBind()
    End Sub

    ''' <summary>
    ''' Adds the clicked subfolder to the list held in ViewState and tests the new path. If the path
    ''' falls outside the root, the name is removed again and the list stays as it was.
    ''' </summary>
    Private Sub folder_list_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles folder_list.ItemCommand
        Dim list As ArrayList = CType(ViewState("folders"), ArrayList)
        list.Add(e.CommandArgument)
        If Not isInsideArea(buildPath()) Then
            list.RemoveAt(list.Count - 1)
            Exit Sub
        End If
        ViewState("folders") = list
        loadData(buildPath)
    End Sub

    Private Sub breadcrumb_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles breadcrumb.ItemCommand
        Dim list As ArrayList = CType(ViewState("folders"), ArrayList)
        ' Keeps the segments up to and including the clicked one. With four segments and item 1
        ' clicked, RemoveRange(2, 2) leaves the first two. Clicking item 0 goes back to the root,
        ' which passes isInsideArea because it equals the root itself.
        list.RemoveRange(e.Item.ItemIndex + 1, list.Count - 1 - e.Item.ItemIndex)
        ViewState("folders") = list
        If Not isInsideArea(buildPath()) Then
            Exit Sub
        End If
        loadData(buildPath)
    End Sub

    ''' <summary>
    ''' Each area button resets the area and the segment list to that area's root, which discards
    ''' any subfolder navigation.
    ''' </summary>
    Private Sub videos_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles videos_button.Click
        ViewState("area") = "videos"

        Dim list As ArrayList = New ArrayList
        list.Add(System.Configuration.ConfigurationSettings.AppSettings.Item("video_folder"))
        ViewState("folders") = list
        loadData(buildPath())
    End Sub

    Private Sub picture_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picture_button.Click
        ViewState("area") = "pictures"
        Dim list As ArrayList = New ArrayList
        ' Only this button skips an empty setting. The resulting empty list makes loadData report
        ' "No folder configured."
        If System.Configuration.ConfigurationSettings.AppSettings.Item("picture_folder") <> "" Then
            list.Add(System.Configuration.ConfigurationSettings.AppSettings.Item("picture_folder"))
        End If
        ViewState("folders") = list
        loadData(buildPath())
    End Sub

    Private Sub music_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles music_button.Click
        ViewState("area") = "music"
        Dim list As ArrayList = New ArrayList
        list.Add(System.Configuration.ConfigurationSettings.AppSettings.Item("music_folder"))
        ViewState("folders") = list
        loadData(buildPath())
    End Sub

    ''' <summary>
    ''' Orders files by their name, ignoring case, through late-bound access to name. If the
    ''' comparison throws, it returns -1.
    ''' </summary>
    Class FileCompareClass
        Implements IComparer
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                Return (New CaseInsensitiveComparer).Compare(x.name, y.name)
            Catch ex As Exception
                Return -1
            End Try
        End Function

    End Class

End Class
