' Serves a copy of the web guide (password "pw") with serve.sh on the test ports, and a browser session for it.
Public Class Site
    Implements IDisposable
    ''' <summary>
    ''' A new folder per Site, so parallel or repeated runs don't share files; field initializers
    ''' run before New, which is why Recorded can be built from Root.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "webguide-test-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Repo As String
    Public ReadOnly Recorded As String = Path.Combine(Root, "Recorded TV")
    Public ReadOnly User As New Session()

    Public Sub New()
        Repo = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs one folder per pass until 010_webguide3/serve.sh is found.
        While Not File.Exists(Path.Combine(Repo, "010_webguide3", "serve.sh"))
            Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
        End While
        Dim src As String = Path.Combine(Repo, "010_webguide3", "src")
        For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            ' The path below src; the +1 skips the separator.
            Dim rel As String = f.Substring(src.Length + 1)
            ' Build output under obj and .vb sources are left out; all other files are copied with
            ' their folder layout.
            If rel.StartsWith("obj") OrElse rel.EndsWith(".vb") Then Continue For
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Root, "site", rel)))
            File.Copy(f, Path.Combine(Root, "site", rel))
        Next
        Dim cfg As String = Path.Combine(Root, "site", "web.config")
        ' Only an exactly matching empty password entry is replaced; if web.config writes it any
        ' other way, Replace changes nothing.
        File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("key=""password"" value=""""", "key=""password"" value=""pw"""))
        ' the Media Center's Recording key, as the start script seeds it
        Dim key As String = Path.Combine(Root, "registry/LocalMachine/software/microsoft/windows/currentversion/media center/service/recording")
        Directory.CreateDirectory(key)
        ' The key folder sits under the folder given as MONO_REGISTRY_PATH in Serve, and
        ' RecordPath sends recordings into Recorded below Root.
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""RecordPath"" type=""string"">" & Recorded & "</value></values>")
        ' An empty argument starts the site; the constructor fails unless serve.sh exits with 0.
        Assert.Equal(0, Serve(""))
        Login()
    End Sub

    ''' <summary>Logs the session in (again: a web.config change restarts the application and its sessions).</summary>
    Public Sub Login()
        ' LastUrl is the address after redirects, so landing on password.aspx means the session is
        ' not logged in; the form is then posted back with the password and reload_button as event
        ' target.
        Dim p As String = User.Get("default.aspx")
        If User.LastUrl.EndsWith("password.aspx") Then User.Post(p, "reload_button", "password", "pw")
    End Sub

    Public Function Serve(ByVal arg As String) As Integer
        ' The script path is quoted for folders with spaces; arg is appended as it stands.
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(Repo, "010_webguide3", "serve.sh") & """ " & arg) With {.UseShellExecute = False}
        psi.EnvironmentVariables("WEBGUIDE_SITE") = Path.Combine(Root, "site")
        psi.EnvironmentVariables("WEBGUIDE_RUN") = Path.Combine(Root, "run")
        psi.EnvironmentVariables("WEBGUIDE_PORT") = "8190"
        psi.EnvironmentVariables("WEBGUIDE_FCGI_PORT") = "9223"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Root, "registry")
        ' The child otherwise inherits the state folder that RecordingRulesTests sets in this
        ' process.
        psi.EnvironmentVariables.Remove("MCE_STATE_FOLDER")
        Using p As Process = Process.Start(psi)
            ' Serve blocks until serve.sh itself exits and returns its exit code.
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before Root, which holds its site and run folders, is deleted.
        Serve("stop")
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>The id of a guide entry: channel and local time days ahead.</summary>
    Public Shared Function Entry(ByVal channel As Integer, ByVal days As Integer, ByVal hour As Integer) As String
        ' The entry's local day and hour are converted to UTC first: channel 7, 4 days, hour 11 at
        ' UTC+2 gives "se7-" and a date ending in 0900.
        Return "se" & channel & "-" & Date.Today.AddDays(days).AddHours(hour).ToUniversalTime().ToString("yyyyMMddHHmm")
    End Function
End Class

''' <summary>A browser: cookies, and postbacks that send the page's fields back with an event target.</summary>
Public Class Session
    ''' <summary>
    ''' Shared by every request, so the login's session cookie travels with later pages.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer()
    Public LastUrl As String

    Public Function [Get](ByVal url As String) As String
        ' Port 8190 is the WEBGUIDE_PORT that Site passes to serve.sh.
        Return Send("http://127.0.0.1:8190/" & url, Nothing)
    End Function

    Public Function Post(ByVal page As String, ByVal target As String, ParamArray values As String()) As String
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input [^>]*>")
            Dim n As Match = Regex.Match(m.Value, "name=""([^""]*)"""), v As Match = Regex.Match(m.Value, "value=""([^""]*)""")
            ' Checkboxes, radios and buttons are left out, as a browser sends them only when
            ' checked or clicked; an input without a value gets an empty string, since a failed
            ' match's group is empty.
            If n.Success AndAlso Not Regex.IsMatch(m.Value, "type=""(checkbox|radio|button|submit)""") Then f(WebUtility.HtmlDecode(n.Groups(1).Value)) = WebUtility.HtmlDecode(v.Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(page, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim o As Match = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            ' With no selected option the first option is sent; the pattern expects selected to
            ' come before value.
            If Not o.Success Then o = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            f(m.Groups(1).Value) = WebUtility.HtmlDecode(o.Groups(1).Value)
        Next
        f("__EVENTTARGET") = target
        ' values are name/value pairs that override the page's fields of the same name.
        For i As Integer = 0 To values.Length - 1 Step 2
            f(values(i)) = values(i + 1)
        Next
        Return Send(Regex.Match(page, "<form method=""post"" action=""([^""]*)""").Groups(1).Value, String.Join("&", f.Select(Function(k) Uri.EscapeDataString(k.Key) & "=" & Uri.EscapeDataString(k.Value))))
    End Function

    Private Function Send(ByVal url As String, ByVal body As String) As String
        ' Relative links are decoded from the page's HTML and resolved against LastUrl, so a first
        ' request must have gone out.
        If Not url.StartsWith("http") Then url = New Uri(New Uri(LastUrl), WebUtility.HtmlDecode(url)).ToString()
        Dim r As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        ' No proxy, so these requests skip the default proxy that WebStandInHost installs.
        r.Proxy = Nothing : r.CookieContainer = Cookies
        If body IsNot Nothing Then
            r.Method = "POST" : r.ContentType = "application/x-www-form-urlencoded"
            Using w As New StreamWriter(r.GetRequestStream())
                w.Write(body)
            End Using
        End If
        ' GetResponse throws a WebException for error status codes, so those fail the test.
        Using resp As HttpWebResponse = CType(r.GetResponse(), HttpWebResponse), rd As New StreamReader(resp.GetResponseStream())
            LastUrl = resp.ResponseUri.ToString()
            Return rd.ReadToEnd()
        End Using
    End Function
End Class
