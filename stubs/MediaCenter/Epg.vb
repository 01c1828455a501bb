' Stand-in for the Media Center guide assembly (Microsoft.Ehome.Epg): the guide of channels,
' programs and schedule entries, read from guide.xml in the ehome folder and placed relative to
' today, with its title/keyword and genre queries.
Imports ehiProxy

Namespace Microsoft.Ehome.Epg

    Public Class Guide
        Private ReadOnly Data As GuideData

        Private Sub New(ByVal data As GuideData)
            Me.Data = data
        End Sub

        ''' <summary>Loads the guide data (again when the day has changed).</summary>
        Public Shared Sub Initialize()
            GuideData.Ensure()
        End Sub

        Friend Shared Sub Reload()
            GuideData.Load()
        End Sub

        Public Shared ReadOnly Property CurrentEPG As Guide
            Get
                Return New Guide(GuideData.Current)
            End Get
        End Property

        Public ReadOnly Property StartTime As Date
            Get
                Return Data.StartTime
            End Get
        End Property

        Public ReadOnly Property EndTime As Date
            Get
                Return Data.EndTime
            End Get
        End Property

        Public ReadOnly Property Channels As Channel()
            Get
                Return Data.Channels
            End Get
        End Property

        Public ReadOnly Property Genres As Genre()
            Get
                Return Data.Genres
            End Get
        End Property

        Public Function GetChannelByNumber(ByVal number As Integer) As Channel
            Return Data.ChannelByNumber(number)
        End Function

        Public Function GetScheduleEntry(ByVal id As String) As ScheduleEntry
            Return Data.Entry(id)
        End Function

        Public Function GetProgram(ByVal id As String) As Program
            Dim p As Program = Nothing
            Data.Programs.TryGetValue(If(id, ""), p)
            Return p
        End Function

        Public Function GetProgramForScheduleEntryId(ByVal scheduleEntryId As String) As Program
            Dim e As ScheduleEntry = Data.Entry(scheduleEntryId)
            Return If(e Is Nothing, Nothing, e.Program)
        End Function

        ''' <summary>Future airings whose title (type 5) or any text field matches, one group per title.</summary>
        Public Function RunQuery(ByVal queryType As GUIDE_QUERY_TYPE, ByVal text As String, ByVal reserved As Object, ByVal exactMatch As Boolean, ByVal groupResults As Boolean, ByVal includePast As Boolean) As IQueryEnumerator
            text = If(text, "").Trim()
            Dim hit = Function(s As String) If(exactMatch, String.Equals(s, text, StringComparison.OrdinalIgnoreCase), (If(s, "")).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)
            Dim found = Data.AllEntries.Where(Function(e) (includePast OrElse e.EndTime > Date.UtcNow) AndAlso text <> "" AndAlso
                (hit(e.Program.Title) OrElse (queryType <> GUIDE_QUERY_TYPE.TitleOnly AndAlso (hit(e.Program.EpisodeTitle) OrElse hit(e.Program.Description)))))
            Return Group(found, groupResults)
        End Function

        ''' <summary>Future airings in a genre (or one of its sub-genres).</summary>
        Public Function RunGenreQuery(ByVal genre As Genre, ByVal groupByTitle As Boolean) As IQueryEnumerator
            If genre Is Nothing Then Return Group(New ScheduleEntry() {}, groupByTitle)
            Return Group(Data.AllEntries.Where(Function(e) e.EndTime > Date.UtcNow AndAlso e.Program.Genres.Any(Function(g) g Is genre OrElse g.Parent Is genre)), groupByTitle)
        End Function

        Private Shared Function Group(ByVal found As IEnumerable(Of ScheduleEntry), ByVal byTitle As Boolean) As IQueryEnumerator
            If byTitle Then
                Return New QueryEnumerator(found.GroupBy(Function(e) e.Program.Title).OrderBy(Function(g) g.Key).Select(Function(g) New Query.KeywordGroup(g.Key, g.OrderBy(Function(e) e.StartTime).ToArray())))
            End If
            Return New QueryEnumerator(found.OrderBy(Function(e) e.StartTime).Select(Function(e) New Query.KeywordGroup(e.Program.Title, New ScheduleEntry() {e})))
        End Function
    End Class

    ''' <summary>The guide data loader; the web guide only creates it.</summary>
    Public Class Ehepgdat
    End Class

    Friend Class QueryEnumerator
        Implements IQueryEnumerator
        Private ReadOnly Items As IEnumerator(Of Query.KeywordGroup)

        Public Sub New(ByVal groups As IEnumerable(Of Query.KeywordGroup))
            Items = groups.ToList().GetEnumerator()
        End Sub

        Public Function MoveNext() As Boolean Implements IQueryEnumerator.MoveNext
            Return Items.MoveNext()
        End Function

        Public ReadOnly Property Current As Object Implements IQueryEnumerator.Current
            Get
                Return Items.Current
            End Get
        End Property
    End Class

End Namespace

Namespace Microsoft.Ehome.Epg.Query
    Public Class KeywordGroup
        Public Property Title As String
        Public Property AllScheduleEntries As ScheduleEntry()

        Public Sub New(ByVal title As String, ByVal entries As ScheduleEntry())
            Me.Title = title
            AllScheduleEntries = entries
        End Sub
    End Class
End Namespace

''' <summary>guide.xml read and placed: each channel's lineup repeats daily from yesterday to a
''' week ahead, starting at local midnight.</summary>
Friend Class GuideData
    Private Shared ReadOnly Gate As New Object
    Private Shared _current As GuideData
    Private Loaded As Date

    Public Channels As Channel() = New Channel() {}
    Public Genres As Genre() = New Genre() {}
    Public Programs As New Dictionary(Of String, Program)
    Public AllEntries As New List(Of ScheduleEntry)
    Private ReadOnly Entries As New Dictionary(Of String, ScheduleEntry)
    Public StartTime As Date
    Public EndTime As Date
    Public Tuners As Integer = 1
    Public Quota As Long = 100000000
    Public Country As String = "US"
    Public GeoId As String = "244"
    Public LanguageId As String = "1033"
    Public Recorded As New List(Of RecordedSeed)

    Public Class RecordedSeed
        Public Entry As ScheduleEntry
        Public Stream As Boolean
    End Class

    ''' <summary>The ehome folder: beside the system folder named by MCE_SYSTEM_FOLDER, else the
    ''' current directory (which the callers set to it).</summary>
    Public Shared ReadOnly Property EhomeFolder As String
        Get
            Dim sys As String = Environment.GetEnvironmentVariable("MCE_SYSTEM_FOLDER")
            If String.IsNullOrEmpty(sys) Then Return Environment.CurrentDirectory
            Return Path.Combine(New DirectoryInfo(sys).Parent.FullName, "ehome")
        End Get
    End Property

    Public Shared ReadOnly Property Current As GuideData
        Get
            Ensure()
            Return _current
        End Get
    End Property

    Public Shared Sub Ensure()
        SyncLock Gate
            If _current Is Nothing OrElse _current.Loaded <> Date.Today Then Load()
        End SyncLock
    End Sub

    Public Shared Sub Load()
        SyncLock Gate
            Dim g As New GuideData()
            g.Read(Path.Combine(EhomeFolder, "guide.xml"))
            _current = g
        End SyncLock
    End Sub

    Public Function Entry(ByVal id As String) As ScheduleEntry
        Dim e As ScheduleEntry = Nothing
        Entries.TryGetValue(If(id, ""), e)
        Return e
    End Function

    Public Function ChannelByNumber(ByVal number As Integer) As Channel
        Return Channels.FirstOrDefault(Function(c) c.Number = number)
    End Function

    Private Sub Read(ByVal file As String)
        Loaded = Date.Today
        Dim doc As New XmlDocument()
        doc.Load(file)
        Dim root As XmlElement = doc.DocumentElement
        Tuners = CInt(Attr(root, "tuners", "1"))
        Quota = CLng(Attr(root, "quota", "100000000"))
        Country = Attr(root, "country", Country) : GeoId = Attr(root, "geoid", GeoId) : LanguageId = Attr(root, "languageid", LanguageId)

        Dim byId As New Dictionary(Of Integer, Genre)
        Dim tops As New List(Of Genre)
        For Each ge As XmlElement In root.SelectNodes("genre")
            Dim top As New Genre With {.Id = CInt(ge.GetAttribute("id")), .Name = ge.GetAttribute("name"), .Category = CInt(Attr(ge, "category", "0"))}
            top.Parent = top
            top.SubGenres = ge.SelectNodes("genre").Cast(Of XmlElement)().Select(Function(se) New Genre With {.Id = CInt(se.GetAttribute("id")), .Name = se.GetAttribute("name"), .Parent = top}).ToArray()
            byId(top.Id) = top
            For Each s As Genre In top.SubGenres
                byId(s.Id) = s
            Next
            tops.Add(top)
        Next
        Genres = tops.ToArray()

        For Each pe As XmlElement In root.SelectNodes("program")
            Dim p As New Program With {.Id = pe.GetAttribute("id"), .Title = pe.GetAttribute("title"), .EpisodeTitle = pe.GetAttribute("episode"),
                .Description = pe.GetAttribute("description"), .SeriesId = Attr(pe, "series", ""), .EpisodeId = pe.GetAttribute("id"),
                .IsGeneric = Attr(pe, "episode", "") = ""}
            p.Genres = Split(pe.GetAttribute("genres")).Select(Function(x) byId(CInt(x))).ToArray()
            p.RatingStrs = Split(pe.GetAttribute("rating"))
            p.RatingReasonStrs = Split(pe.GetAttribute("reasons"))
            p.CreditStrs = pe.GetAttribute("credits").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            If pe.HasAttribute("aired") Then p.OriginalAirDate = Date.Today.AddDays(CInt(pe.GetAttribute("aired")))
            Programs(p.Id) = p
        Next

        Dim firstDay As Date = Date.Today.AddDays(-1)
        Dim lastDay As Date = Date.Today.AddDays(7)
        StartTime = firstDay.ToUniversalTime()
        EndTime = lastDay.ToUniversalTime()
        Dim chans As New List(Of Channel)
        For Each ce As XmlElement In root.SelectNodes("channel")
            Dim c As New Channel With {.Number = CInt(ce.GetAttribute("number"))}
            c.DefaultService = New Service With {.Name = ce.GetAttribute("name"), .CallSign = ce.GetAttribute("callsign"),
                .Affiliation = ce.GetAttribute("affiliation"), .Id = "svc" & c.Number, .Channel = c}
            Dim lineup As String() = Split(ce.GetAttribute("lineup"))
            Dim t As Date = firstDay
            Dim n As Integer = 0
            While t < lastDay
                Dim part As String() = lineup(n Mod lineup.Length).Split(":"c)
                Dim p As Program = Programs(part(0))
                Dim st As Date = t.ToUniversalTime()
                t = t.AddMinutes(CInt(part(1)))
                Dim e As New ScheduleEntry With {.Id = "se" & c.Number & "-" & st.ToString("yyyyMMddHHmm"), .StartTime = st,
                    .EndTime = t.ToUniversalTime(), .Program = p, .Service = c.DefaultService, .Channel = c}
                c.Entries.Add(e) : p.Entries.Add(e) : AllEntries.Add(e) : Entries(e.Id) = e
                n += 1
            End While
            chans.Add(c)
        Next
        Channels = chans.OrderBy(Function(c) c.Number).ToArray()

        For Each re As XmlElement In root.SelectNodes("recorded")
            Dim local As Date = Date.Today.AddDays(CInt(re.GetAttribute("day"))).Add(TimeSpan.Parse(re.GetAttribute("time")))
            Dim e As ScheduleEntry = Entry("se" & re.GetAttribute("channel") & "-" & local.ToUniversalTime().ToString("yyyyMMddHHmm"))
            If e IsNot Nothing Then Recorded.Add(New RecordedSeed With {.Entry = e, .Stream = Attr(re, "stream", "") = "true"})
        Next
    End Sub

    Private Shared Function Attr(ByVal e As XmlElement, ByVal name As String, ByVal fallback As String) As String
        Return If(e.HasAttribute(name), e.GetAttribute(name), fallback)
    End Function

    Private Shared Function Split(ByVal s As String) As String()
        Return s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function
End Class
