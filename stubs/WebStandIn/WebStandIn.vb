' Stands in for the web sites and services the programs call: amazon.de's XML API, allocine.fr and
' ofdb.de (pages and images), the Media Center DVD-info service and its covers, the web guide's
' lanrorio.com SOAP service, www.filmcatalog.example (version page), whatismyip.com (the caller's own
' address) and the product's own web service (the WebService setting). A small HTTP server on
' 127.0.0.1 that answers by requested host and path from data.xml; callers with fixed host names
' reach it through http_proxy.
' Usage: WebStandIn.exe [port (8089)] [data file (..\data.xml beside bin\)]

Public Module WebStandIn

    Private Class Reply
        Public Status As String = "200 OK"
        Public Type As String
        Public Body As Byte()
    End Class

    Private Data As XElement
    Private DataDir As String
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly US As New CultureInfo("en-US")
    ' lanrorio.com: the schedule items each client sent last (SetScheduleItems), with its country
    Private ReadOnly Sent As New Dictionary(Of String, DataSet)

    Public Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8089)
        Dim file As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "data.xml"))
        DataDir = Path.GetDirectoryName(Path.GetFullPath(file))
        Data = XElement.Load(file)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("WebStandIn listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

#Region "HTTP"

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                s.ReadTimeout = 30000
                Dim head As New StringBuilder
                Do Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
                    Dim b As Integer = s.ReadByte()
                    If b < 0 Then Return
                    head.Append(ChrW(b))
                Loop
                Dim lines As String() = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim request As String() = lines(0).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line As String In lines.Skip(1)
                    Dim i As Integer = line.IndexOf(":"c)
                    If i > 0 Then headers(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                Next
                ' A proxy request names the absolute URL; a direct one names the host in Host.
                Dim target As String = request(1), host As String = ""
                If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    Dim slash As Integer = target.IndexOf("/"c, 7)
                    host = If(slash < 0, target.Substring(7), target.Substring(7, slash - 7))
                    target = If(slash < 0, "/", target.Substring(slash))
                ElseIf headers.ContainsKey("Host") Then
                    host = headers("Host")
                End If
                host = host.Split(":"c)(0).ToLowerInvariant()
                Dim body As String = ""
                If headers.ContainsKey("Content-Length") Then
                    If headers.ContainsKey("Expect") Then Send(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Dim buffer(CInt(headers("Content-Length")) - 1) As Byte, n As Integer = 0
                    Do While n < buffer.Length
                        Dim r As Integer = s.Read(buffer, n, buffer.Length - n)
                        If r = 0 Then Exit Do
                        n += r
                    Loop
                    body = Encoding.UTF8.GetString(buffer, 0, n)
                End If
                Dim q As Integer = target.IndexOf("?"c)
                Dim query As Dictionary(Of String, String) = ParseQuery(If(q < 0, "", target.Substring(q + 1)))
                Dim res As Reply = Nothing
                Try
                    res = Route(host, Decode(If(q < 0, target, target.Substring(0, q))).Replace("\", "/"), query, body, CType(client.Client.RemoteEndPoint, IPEndPoint).Address)
                Catch ex As Exception
                    Console.WriteLine(ex.ToString())
                    res = Text("500 Internal Server Error", "text/plain", ex.Message, Encoding.UTF8)
                End Try
                Console.WriteLine(request(0) & " http://" & host & target & " -> " & res.Status)
                Send(s, "HTTP/1.1 " & res.Status & vbCrLf & "Content-Type: " & res.Type & vbCrLf & "Content-Length: " & res.Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                s.Write(res.Body, 0, res.Body.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("connection: " & ex.Message)
        End Try
    End Sub

    Private Sub Send(ByVal s As Stream, ByVal text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        s.Write(bytes, 0, bytes.Length)
    End Sub

    Private Function ParseQuery(ByVal query As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In query.Split("&"c)
            Dim i As Integer = pair.IndexOf("="c)
            If i > 0 Then result(Decode(pair.Substring(0, i))) = Decode(pair.Substring(i + 1))
        Next
        Return result
    End Function

    ''' <summary>Lenient percent-decoding: "+" is a space, "%X" or "%XX" a byte (callers do not always
    ''' pad); the bytes are read as UTF-8, or as Latin-1 when they are not UTF-8.</summary>
    Private Function Decode(ByVal text As String) As String
        Dim bytes As New List(Of Byte)
        Dim i As Integer = 0
        Do While i < text.Length
            Dim c As Char = text(i)
            If c = "%"c AndAlso i + 1 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) Then
                Dim digits As Integer = If(i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 2)), 2, 1)
                bytes.Add(Convert.ToByte(text.Substring(i + 1, digits), 16))
                i += digits + 1
            Else
                bytes.AddRange(Encoding.UTF8.GetBytes(If(c = "+"c, " "c, c)))
                i += 1
            End If
        Loop
        Try
            Return New UTF8Encoding(False, True).GetString(bytes.ToArray())
        Catch ex As DecoderFallbackException
            Return Latin1.GetString(bytes.ToArray())
        End Try
    End Function

    Private Function Arg(ByVal query As Dictionary(Of String, String), ByVal name As String) As String
        Dim value As String = Nothing
        Return If(query.TryGetValue(name, value), value, "")
    End Function

    Private Function Text(ByVal status As String, ByVal type As String, ByVal body As String, ByVal enc As Encoding) As Reply
        Return New Reply With {.Status = status, .Type = type, .Body = enc.GetBytes(body)}
    End Function

    Private Function Html(ByVal body As String, ByVal enc As Encoding) As Reply
        Return Text("200 OK", "text/html; charset=" & enc.WebName, body, enc)
    End Function

    Private Function Xml(ByVal root As XElement) As Reply
        Return Text("200 OK", "text/xml; charset=utf-8", "<?xml version=""1.0"" encoding=""utf-8""?>" & root.ToString(SaveOptions.DisableFormatting), New UTF8Encoding(False))
    End Function

    Private Function NotFound() As Reply
        Return Text("404 Not Found", "text/html", "<html><body><h1>404 Not Found</h1></body></html>", Encoding.ASCII)
    End Function

    ''' <summary>A small generated picture (JPEG, or GIF for logos), coloured by its name; Nothing
    ''' (for a record not found) gives 404.</summary>
    Private Function Picture(ByVal record As XElement, ByVal name As String, Optional ByVal gif As Boolean = False) As Reply
        If record Is Nothing Then Return NotFound()
        Dim hash As Integer = name.GetHashCode()
        ' Every image here is a 30 by 42 solid fill, coloured from the hash of the requested path
        ' or name, unlike the real sites, which serve the actual cover, portrait or logo.
        Using bmp As New Bitmap(30, 42), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream
            g.Clear(Color.FromArgb(hash And &HFF, (hash >> 8) And &HFF, (hash >> 16) And &HFF))
            bmp.Save(ms, If(gif, Imaging.ImageFormat.Gif, Imaging.ImageFormat.Jpeg))
            Return New Reply With {.Type = If(gif, "image/gif", "image/jpeg"), .Body = ms.ToArray()}
        End Using
    End Function

    Private Function Between(ByVal text As String, ByVal before As String, ByVal after As String) As String
        Dim i As Integer = text.IndexOf(before, StringComparison.Ordinal)
        If i < 0 Then Return ""
        i += before.Length
        Dim j As Integer = text.IndexOf(after, i, StringComparison.Ordinal)
        Return If(j < 0, text.Substring(i), text.Substring(i, j - i))
    End Function

#End Region

#Region "Data"

    Private Function Films() As IEnumerable(Of XElement)
        Return Data.<films>.<film>
    End Function

    Private Function Film(ByVal attribute As String, ByVal value As String) As XElement
        Return Films().FirstOrDefault(Function(f) value <> "" AndAlso CStr(f.Attribute(attribute)) = value)
    End Function

    Private Function Person(ByVal id As String) As XElement
        Return Data.<persons>.<person>.FirstOrDefault(Function(p) p.@id = id)
    End Function

    Private Function Trailer(ByVal guid As String) As XElement
        Return Films().<trailer>.FirstOrDefault(Function(t) t.@guid = guid)
    End Function

    Private Function DiscFilm(ByVal discId As String) As XElement
        Dim id As String = discId.Replace("|", "").Replace("-", "").ToLowerInvariant().TrimStart("0"c)
        Return Films().FirstOrDefault(Function(f) id <> "" AndAlso f.@disc.TrimStart("0"c) = id)
    End Function

    ''' <summary>Lower case without accents, for matching search words.</summary>
    Private Function Fold(ByVal text As String) As String
        Return String.Concat(text.Normalize(NormalizationForm.FormD).Where(Function(c) CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark)).ToLowerInvariant()
    End Function

    ''' <summary>The films whose titles in the given languages hold every word searched for.</summary>
    Private Function Search(ByVal words As String, ByVal ParamArray languages As String()) As List(Of XElement)
        Dim searched As String() = Fold(words).Split({" "c, ","c, ":"c, "-"c}, StringSplitOptions.RemoveEmptyEntries)
        Return Films().Where(Function(f) searched.Length > 0 AndAlso searched.All(Function(w) languages.Any(Function(l) Fold(f.Attribute(l).Value).Contains(w)))).ToList()
    End Function

    Private Function Rating(ByVal f As XElement, ByVal scale As Double, ByVal offset As Double) As String
        Return ((CInt(f.@rating) - offset) / scale).ToString("0.0#", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>HTML with every non-ASCII character as a numeric entity (ofdb.de pages).</summary>
    Private Function Entities(ByVal text As String) As String
        Return String.Concat(text.Select(Function(c) If(AscW(c) > 127, "&#" & AscW(c) & ";", c.ToString())))
    End Function

#End Region

    Private Function Route(ByVal host As String, ByVal p As String, ByVal q As Dictionary(Of String, String), ByVal body As String, ByVal caller As IPAddress) As Reply
        Select Case host
            Case "webservices.amazon.de"
                If p = "/onca/xml" Then Return Amazon(q)
            Case "images.amazon.de"
                Return Picture(Film("asin", Between(p, "/images/P/", ".")), p)
            Case "www.allocine.fr"
                Return Allocine(p, q)
            Case "www.ofdb.de"
                Return Ofdb(p, q)
            Case "metaservices.windowsmedia.com"
                If p = "/dvdinfopages/querycrcextendedMCE.aspx" Then Return Xml(DvdInfo(DiscFilm(Arg(q, "DVDID"))))
            Case "images.windowsmedia.com"
                Return Picture(DiscFilm(Between(p, "/dvdcover/dvd/", ".jpg")), p)
            Case "lanrorio.com"
                If p = "/webguide/ws.asmx" AndAlso body <> "" Then Return Soap(body)
            Case "www.filmcatalog.example"
                If p = "/version" Then Return Text("200 OK", "text/plain", Data.@version, Encoding.ASCII)
                If p = "/" OrElse p = "/forum.aspx" Then Return Html("<html><body><h1>Film catalogue</h1><p>Latest version: " & Data.@version & "</p></body></html>", Encoding.UTF8)
            Case "whatismyip.com"
                If p = "/" Then Return Html("<html><body><h1>Your IP address is <a href=""javascript:displaycopy('" & caller.ToString() & "')"">" & caller.ToString() & "</a></h1></body></html>", Encoding.ASCII)
            Case Else
                Return Service(p, q)
        End Select
        Return NotFound()
    End Function

#Region "amazon.de"

    Private Function Amazon(ByVal q As Dictionary(Of String, String)) As Reply
        Select Case Arg(q, "Operation")
            Case "ItemSearch"
                Dim hits As List(Of XElement) = Search(Arg(q, "Keywords"), "de", "en")
                Return Xml(<ItemSearchResponse><Items><TotalResults><%= hits.Count %></TotalResults>
                               <%= From f In hits Select <Item><ASIN><%= f.@asin %></ASIN><ItemAttributes><Title><%= f.@de %></Title></ItemAttributes></Item> %>
                           </Items></ItemSearchResponse>)
            Case "ItemLookup"
                Dim f As XElement = Film("asin", Arg(q, "ItemId"))
                If f Is Nothing Then Return Xml(<ItemLookupResponse><Items><Request><Errors><Error><Code>AWS.InvalidParameterValue</Code></Error></Errors></Request></Items></ItemLookupResponse>)
                ' TotalReviews is fixed at 4 for every item, whereas the real API reports the
                ' item's actual review count. AverageRating is the record's rating halved.
                Return Xml(<ItemLookupResponse><Items><Item>
                               <ASIN><%= f.@asin %></ASIN>
                               <LargeImage><URL>http://images.amazon.de/images/P/<%= f.@asin %>.01.jpg</URL></LargeImage>
                               <CustomerReviews><AverageRating><%= Rating(f, 2, 0) %></AverageRating><TotalReviews>4</TotalReviews></CustomerReviews>
                               <BrowseNodes><%= From g In f.<genre> Select <BrowseNode><Name><%= g.@de %></Name><Ancestors><BrowseNode><Name>Genres</Name><Ancestors><BrowseNode><Name>Kategorien</Name></BrowseNode></Ancestors></BrowseNode></Ancestors></BrowseNode> %></BrowseNodes>
                               <EditorialReviews><EditorialReview><Content><%= f.<de>.Value %></Content></EditorialReview></EditorialReviews>
                               <ItemAttributes>
                                   <%= From a In f.<actor> Select <Actor><%= Person(a.@id).@name %></Actor> %>
                                   <AudienceRating>Freigegeben ab <%= f.@fsk %> Jahren</AudienceRating>
                                   <Director><%= Person(f.@director).@name %></Director>
                                   <ReleaseDate><%= f.@release %></ReleaseDate>
                                   <RunningTime Units="minutes"><%= f.@runtime %></RunningTime>
                                   <TheatricalReleaseDate><%= f.@year %></TheatricalReleaseDate>
                                   <Title><%= f.@de %></Title>
                               </ItemAttributes>
                           </Item></Items></ItemLookupResponse>)
        End Select
        Return NotFound()
    End Function

#End Region

#Region "allocine.fr (Latin-1 pages)"

    Private ReadOnly Months As String() = {"Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre"}

    Private Function Allocine(ByVal p As String, ByVal q As Dictionary(Of String, String)) As Reply
        Dim page As New StringBuilder("<html><head>")
        If p = "/recherche/" Then
            Dim hits As List(Of XElement) = Search(Arg(q, "motcle"), "fr", "en")
            page.Append("<title>Recherche</title></head><body>")
            If hits.Count = 0 Then page.Append("<p>Aucun résultat pour " & WebUtility.HtmlEncode(Arg(q, "motcle")) & "</p>")
            If hits.Count > 0 Then page.Append("<table><tr><td><b>Films</b> (" & hits.Count & ")</td></tr>")
            For Each f As XElement In hits
                page.Append("<tr><td><h4><a href=""/film/fichefilm_gen_cfilm=" & f.@cfilm & ".html"">" & f.@fr & "</a></h4>" & vbCrLf & "<h4 style=""color: #666666"">&nbsp;(" & f.@year & ")</h4></td></tr>" & vbCrLf)
            Next
            Return Html(page.Append("</table></body></html>").ToString(), Latin1)
        End If
        If p.StartsWith("/medias/affiches/") Then Return Picture(Film("cfilm", Between(p, "/affiches/", ".jpg")), p)
        If p.StartsWith("/medias/personnes/") Then Return Picture(Person(Between(p, "/personnes/", ".jpg")), p)
        If p.StartsWith("/personne/fichepersonne_gen_cpersonne=") Then
            Dim who As XElement = Person(Between(p, "=", ".html"))
            If who Is Nothing Then Return NotFound()
            page.Append("<title>" & who.@name & "</title></head><body><table><tr>")
            page.Append("<td valign=""top"" style=""padding:0 10 10 0"" width=""120""><img src=""http://www.allocine.fr/medias/personnes/" & who.@id & ".jpg"" border=""0"" /></td>")
            page.Append("<td><h1>" & who.@name & "</h1></td></tr><tr><td><b>Biographie</b></td></tr>")
            page.Append("<tr><td colspan=""2""><div align=""justify""><h4>" & WebUtility.HtmlEncode(who.Value) & "</h4></div></td></tr></table></body></html>")
            Return Html(page.ToString(), Latin1)
        End If
        Dim f2 As XElement = Film("cfilm", Between(p, "_gen_cfilm=", ".html"))
        If f2 Is Nothing Then Return NotFound()
        Dim director As XElement = Person(f2.@director)
        page.Append("<title>" & f2.@fr & "</title>" & vbCrLf)
        If p.StartsWith("/film/fichefilm_gen_cfilm=") Then
            Dim released As Date = Date.Parse(f2.@release, CultureInfo.InvariantCulture)
            Dim minutes As Integer = CInt(f2.@runtime)
            page.Append("<meta name=""description"" content=""" & f2.<fr>.Value & """>" & vbCrLf & "</head><body>" & vbCrLf)
            page.Append("<h4>Titre original : <i>" & f2.@en & "</i></h4>" & vbCrLf)
            page.Append("<h4>Réalisé par <a class=""link1"" href=""/personne/fichepersonne_gen_cpersonne=" & director.@id & ".html"" target=""_top"">" & director.@name & "</a></h4>" & vbCrLf)
            ' Every genre link points to the same genre page, 13000, whatever the genre, while the
            ' real site links each genre to its own page.
            page.Append("<h4>Genre : " & String.Join(", ", f2.<genre>.Select(Function(g) "<a href=""/film/alaffiche_genre_gen_genre=13000.html"">" & g.@fr & "</a>")) & "</h4>" & vbCrLf)
            page.Append("<h4>Année de production : " & f2.@year & "</h4>" & vbCrLf)
            page.Append("<h5>Sorti le <b>" & released.Day & "&nbsp;" & Months(released.Month - 1) & "&nbsp;" & released.Year & "</b><br />" & vbCrLf)
            page.Append("<h4>Durée : " & (minutes \ 60) & "h " & (minutes Mod 60).ToString("00") & "min</h4>" & vbCrLf)
            page.Append("<table><tr><td>Spectateurs</td><td><img src=""http://a69.g.akamai.net/n/69/10688/v1/img5.allocine.fr/acmedia/skin/etoile_" & Rating(f2, 2, 2) & ".gif"" /></td></tr></table>" & vbCrLf)
        ElseIf p.StartsWith("/film/casting_gen_cfilm=") Then
            page.Append("</head><body><h4><b>Réalisateur</b></h4><a href=""/personne/fichepersonne_gen_cpersonne=" & director.@id & ".html"" class=""link1"">" & director.@name & "</a>" & vbCrLf)
            page.Append("<h4><b>Acteur(s)</b></h4><table>" & vbCrLf)
            For Each a As XElement In f2.<actor>
                page.Append("<tr><td><h5>" & WebUtility.HtmlEncode(a.@role) & "</h5></td><td width=""50%"" valign=""center"" style=""padding:2 0 2 0""><h5><a href=""/personne/fichepersonne_gen_cpersonne=" & a.@id & ".html"" class=""link1"">" & Person(a.@id).@name & "</a></h5></td></tr>" & vbCrLf)
            Next
            ' The screenwriter shown is always the film's director, since the records hold no
            ' writer, unlike the real casting page.
            page.Append("</table><h4><b>Scénario</b></h4><table><tr><td><h5>Scénariste</h5></td><td><h5>" & director.@name & "</h5></td></tr></table>" & vbCrLf)
        ElseIf p.StartsWith("/film/galerie_gen_cfilm=") Then
            page.Append("</head><body><table><tr><td  align=""center"" colspan=""2"">" & vbCrLf & "     <img src=""http://www.allocine.fr/medias/affiches/" & f2.@cfilm & ".jpg"" border=""0"" /></td></tr></table>" & vbCrLf)
        Else
            Return NotFound()
        End If
        Return Html(page.Append("</body></html>").ToString(), Latin1)
    End Function

#End Region

#Region "ofdb.de (ASCII pages with HTML entities)"

    Private Function Ofdb(ByVal p As String, ByVal q As Dictionary(Of String, String)) As Reply
        If p.StartsWith("/images/film/") Then Return Picture(Film("fid", Between(p, "/images/film/", ".jpg")), p)
        If p.StartsWith("/images/fassung/") Then Return Picture(Films().FirstOrDefault(Function(f) p = "/images/fassung/" & f.@fid & "_" & f.@vid & "_b.jpg"), p)
        If p <> "/view.php" Then Return NotFound()
        Dim page As New StringBuilder("<html><head><title>OFDb</title></head><body>" & vbCrLf)
        If Arg(q, "page") = "suchergebnis" Then
            Dim hits As List(Of XElement) = Search(Arg(q, "SText"), "de", "en")
            page.Append("<b>Filme:</b><br>" & vbCrLf)
            If hits.Count = 0 Then page.Append("<i>Keine Treffer</i><br>" & vbCrLf)
            For Each f As XElement In hits
                page.Append("<a href='view.php?page=film&fid=" & f.@fid & "'>" & Entities(f.@de) & "<font size='1'> / " & f.@en & "</font> (" & f.@year & ")</a><br>" & vbCrLf)
            Next
            Return Html(page.Append("</body></html>").ToString(), Encoding.ASCII)
        End If
        Dim movie As XElement = Film("fid", Arg(q, "fid"))
        If movie Is Nothing Then Return NotFound()
        Dim describe As Func(Of String, String) = Function(id) "<a href=""view.php?page=liste&Name=" & Uri.EscapeDataString(Person(id).@name) & """>" & Entities(Person(id).@name) & "</a>"
        Select Case Arg(q, "page")
            Case "film"
                Dim description As String = movie.<de>.Value
                page.Append("<table><tr><td><font face=""Arial,Helvetica,sans-serif"" size=""3""><b>" & Entities(movie.@de) & "</b></font></td></tr>" & vbCrLf)
                page.Append("<tr><td><img src=""images/film/" & movie.@fid & ".jpg"" border=""0""></td></tr>" & vbCrLf)
                page.Append("<tr><td>Originaltitel:</td><td class=""Daten""><b>" & Entities(movie.@en) & "</b></td></tr>" & vbCrLf)
                page.Append("<tr><td>Herstellungsland:</td><td class=""Daten""><a href=""view.php?page=blaettern&Kat=Land&Text=" & movie.@country & """>" & movie.@country & "</a></td></tr>" & vbCrLf)
                page.Append("<tr><td>Erscheinungsjahr:</td><td class=""Daten""><a href=""view.php?page=blaettern&Kat=Jahr&Text=" & movie.@year & """>" & movie.@year & "</a></td></tr>" & vbCrLf)
                page.Append("<tr><td>Genre(s):</td><td class=""Daten"">" & String.Join("<br>", movie.<genre>.Select(Function(g) "<a href=""view.php?page=genre&Genre=" & Uri.EscapeDataString(g.@de) & """>" & Entities(g.@de) & "</a>")) & "</td></tr>" & vbCrLf)
                page.Append("<tr><td>Note: " & Rating(movie, 1, 0) & "</td></tr>" & vbCrLf)
                page.Append("<tr><td>Regie:</td><td class=""Daten"">" & describe(movie.@director) & "</td></tr>" & vbCrLf)
                page.Append("<tr><td>Darsteller:</td><td class=""Daten"">" & String.Join("<br>", movie.<actor>.Select(Function(a) describe(a.@id))) & "</td></tr>" & vbCrLf)
                page.Append("<tr><td><b>Inhalt:</b> " & Entities(description.Substring(0, description.IndexOf(". ") + 1)) & " <a href=""view.php?page=inhalt&fid=" & movie.@fid & "&sid=1""><b>[mehr]</b></a></td></tr>" & vbCrLf)
                page.Append("<tr><td><a href=""view.php?page=fassung&fid=" & movie.@fid & "&vid=" & movie.@vid & """>DVD: " & Entities(movie.@label) & " (Deutschland)</a></td></tr></table>" & vbCrLf)
            Case "inhalt"
                page.Append("<font face=""Arial,Helvetica,sans-serif"" size=""3""><b>" & Entities(movie.@de) & "</b></font><br>" & vbCrLf)
                page.Append("<b>Inhaltsangabe von <a href=""view.php?page=liste&Name=OFDb"">OFDb</a></b><br><br>" & Entities(movie.<de>.Value) & "<br>" & vbCrLf)
            Case "fassung"
                If Arg(q, "vid") <> movie.@vid Then Return NotFound()
                page.Append("<font face=""Arial,Helvetica,sans-serif"" size=""3""><b>" & Entities(movie.@de) & "</b></font><table>" & vbCrLf)
                page.Append("<tr><td>Label:</td><td class=""Daten""><b>" & Entities(movie.@label) & "</b></td></tr>" & vbCrLf)
                page.Append("<tr><td>Freigabe:</td><td class=""Daten""><b>FSK " & movie.@fsk & "</b></td></tr>" & vbCrLf)
                page.Append("<tr><td>V&Ouml;-Termin:</td><td class=""Daten""><b>" & movie.@release & "</b></td></tr>" & vbCrLf)
                page.Append("<tr><td>Laufzeit:</td><td class=""Daten""><b>" & movie.@runtime & " Min.</b></td></tr>" & vbCrLf)
                page.Append("<tr><td><img src=""images/fassung/" & movie.@fid & "_" & movie.@vid & "_b.jpg"" border=""0""></td></tr></table>" & vbCrLf)
            Case Else
                Return NotFound()
        End Select
        Return Html(page.Append("</body></html>").ToString(), Encoding.ASCII)
    End Function

#End Region

#Region "Media Center DVD-info service"

    Private Function DvdInfo(ByVal f As XElement) As XElement
        If f Is Nothing Then Return <METADATA/>
        Return <METADATA><MDR-DVD>
                   <version>5.0</version>
                   <dvdTitle><%= f.@en %></dvdTitle>
                   <leadPerformer><%= Person(f.<actor>.First().@id).@name %></leadPerformer>
                   <director><%= Person(f.@director).@name %></director>
                   <MPAARating><%= f.@mpaa %></MPAARating>
                   <movieReleaseYear><%= f.@year %></movieReleaseYear>
                   <releaseDate><%= f.@release %></releaseDate>
                   <genre><%= f.<genre>.First().@en %></genre>
                   <largeCoverParams>dvd/<%= f.@disc %>.jpg</largeCoverParams>
                   <dataProvider>Disc Archive</dataProvider>
                   <title>
                       <titleNum>1</titleNum>
                       <titleTitle><%= f.@en %></titleTitle>
                       <director><%= Person(f.@director).@name %></director>
                       <synopsis><%= f.<en>.Value %></synopsis>
                       <providerRating><%= f.@rating %></providerRating>
                   </title>
               </MDR-DVD></METADATA>
    End Function

#End Region

#Region "the product's web service"

    Private Function Service(ByVal p As String, ByVal q As Dictionary(Of String, String)) As Reply
        Dim providers As XElement = Data.<providers>.First()
        Dim source As XElement = Data.<trailersource>.First()
        Select Case p
            Case "/DataProviders.aspx"
                Return Xml(<DataProviders>
                               <%= From d In providers.<provider> Select <DataProvider identifier=<%= d.@identifier %> dataproviderversion=<%= d.@dataproviderversion %> moduleversion=<%= d.@moduleversion %> module=<%= d.@module %> logo=<%= d.@logo %>/> %>
                           </DataProviders>)
            Case "/movieInfo.aspx"
                Return Xml(DvdInfo(DiscFilm(If(Arg(q, "discid") <> "", Arg(q, "discid"), Arg(q, "discida")))))
            Case "/trailerSearch.aspx"
                Dim found As IEnumerable(Of XElement)
                Select Case Arg(q, "type")
                    Case "latest" : found = Films().<trailer>.OrderByDescending(Function(t) t.@added)
                    Case "popular" : found = Films().<trailer>.OrderByDescending(Function(t) CInt(t.@views))
                    Case Else : found = Search(Arg(q, "title"), "en", "de", "fr").SelectMany(Function(f) f.<trailer>)
                End Select
                Return Xml(<trailers>
                               <%= From t In found Let f = t.Parent Select <trailer guid=<%= t.@guid %> name=<%= f.@en %> director=<%= Person(f.@director).@name %>
                                                                                releasedate=<%= Date.Parse(f.@release, CultureInfo.InvariantCulture).ToString("d", US) %> mpaarating=<%= f.@mpaa %>
                                                                                cover=<%= "covers/" & t.@guid & ".jpg" %> dataprovider=<%= source.@name %> coverwidth="30" coverheight="42"/> %>
                           </trailers>)
            Case "/trailerStreamSearch.aspx"
                Dim provider As XElement = providers.<provider>.FirstOrDefault(Function(d) d.@identifier = Arg(q, "provider"))
                Dim f As XElement = If(provider Is Nothing, Nothing, Film(provider.@idattribute, Arg(q, "providerid")))
                Return Xml(<streams>
                               <%= If(f Is Nothing, Nothing, From t In f.<trailer> Select <stream><Name><%= f.@en %> (<%= t.@bitrate %> kbps)</Name><DataProvider Name=<%= source.@name %> Logo=<%= source.@logo %>/><StreamUrl><%= t.@url %></StreamUrl></stream>) %>
                           </streams>)
            Case "/trailerInfo.aspx"
                Dim t As XElement = Trailer(Arg(q, "id"))
                If t Is Nothing Then Return NotFound()
                Dim f As XElement = t.Parent
                Return Xml(<Trailer>
                               <Title><%= f.@en %></Title><OriginalTitle><%= f.@en %></OriginalTitle><TagLine></TagLine>
                               <Description><%= f.<en>.Value %></Description>
                               <ProductionYear><%= f.@year %></ProductionYear>
                               <ReleaseDate><%= Date.Parse(f.@release, CultureInfo.InvariantCulture).ToString("d", US) %></ReleaseDate>
                               <RunningTime><%= f.@runtime %></RunningTime><Rating><%= f.@rating %></Rating>
                               <MPAARating><Value><%= f.@mpaa %></Value><Description></Description></MPAARating>
                               <Persons><Person Name=<%= Person(f.@director).@name %> Role="Director"/></Persons>
                               <Trailers><Trailer><Name><%= f.@en %></Name><StreamUrl bitRate=<%= t.@bitrate %> SetTopExtenderPlay="true" Xbox360ExtenderPlay="false"><%= t.@url %></StreamUrl></Trailer></Trailers>
                               <Images><Image Type="FrontCover" Width="30" Height="42"><Location>covers/<%= t.@guid %>.jpg</Location></Image></Images>
                               <DataProvider Name=<%= source.@name %> Logo=<%= source.@logo %>/>
                           </Trailer>)
        End Select
        If p.StartsWith("/covers/") Then Return Picture(Trailer(Between(p, "/covers/", ".jpg")), p)
        If p = "/" & source.@logo Then Return Picture(source, p, True)
        If p.StartsWith("/DataProviders/") Then
            Dim name As String = p.Substring("/DataProviders/".Length)
            If providers.<provider>.Any(Function(d) d.@logo = name) Then Return Picture(providers, name, True)
            Dim file As String = Path.Combine(DataDir, providers.@modules, name)
            If providers.<provider>.Any(Function(d) d.@module = name) AndAlso IO.File.Exists(file) Then
                Return New Reply With {.Type = "application/octet-stream", .Body = IO.File.ReadAllBytes(file)}
            End If
        End If
        Return NotFound()
    End Function

#End Region

#Region "lanrorio.com web guide service (SOAP)"

    Private Function Soap(ByVal body As String) As Reply
        Dim request As New XmlDocument
        request.LoadXml(body)
        Dim call_ As XmlElement = request.DocumentElement.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/").Cast(Of XmlElement)().First().ChildNodes.OfType(Of XmlElement)().First()
        Dim param As Func(Of String, String) = Function(name) If(call_.Item(name, "http://lanrorio.com/") Is Nothing, "", call_.Item(name, "http://lanrorio.com/").InnerText)
        Dim result As String
        Select Case call_.LocalName
            Case "GetVersion"
                result = Data.@webguideversion
            Case "SetScheduleItems"
                Dim items As New DataSet
                items.ReadXml(New StringReader(param("data")))
                SyncLock Sent
                    Sent(param("client_id")) = items
                End SyncLock
                result = ""   ' the web guide takes any answer but an empty one for an error
            Case "GetScheduleItems"
                result = TopList(Nothing)
            Case "GetScheduleItemsByRegion"
                result = TopList(param("region"))
            Case Else
                Return NotFound()
        End Select
        Dim ns As XNamespace = "http://lanrorio.com/", soapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Return Xml(New XElement(soapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", soapNs.NamespaceName),
                   New XElement(soapNs + "Body", New XElement(ns + (call_.LocalName & "Response"), New XElement(ns + (call_.LocalName & "Result"), result)))))
    End Function

    ''' <summary>The programmes scheduled by the clients (of one country when a region is given),
    ''' most often scheduled first, as a data set with schema.</summary>
    Private Function TopList(ByVal region As String) As String
        Dim result As New DataSet("ScheduleItems")
        Dim table As DataTable = result.Tables.Add("schedules")
        For Each column As String In {"prid", "title", "sub_title", "series_id", "ep_id", "is_generic"}
            table.Columns.Add(column, GetType(String))
        Next
        table.Columns.Add("clients", GetType(Integer))
        SyncLock Sent
            For Each items As DataSet In Sent.Values
                If Not items.Tables.Contains("schedules") Then Continue For
                Dim country As String = If(items.Tables.Contains("info") AndAlso items.Tables("info").Rows.Count > 0 AndAlso items.Tables("info").Columns.Contains("country"), CStr(items.Tables("info").Rows(0)("country")), "")
                If region IsNot Nothing AndAlso Not String.Equals(country, region, StringComparison.OrdinalIgnoreCase) Then Continue For
                For Each row As DataRow In items.Tables("schedules").Rows
                    Dim known As DataRow = table.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CStr(r("prid")) = CStr(row("prid")))
                    If known Is Nothing Then
                        known = table.NewRow()
                        For Each column As DataColumn In items.Tables("schedules").Columns
                            If table.Columns.Contains(column.ColumnName) Then known(column.ColumnName) = row(column)
                        Next
                        known("clients") = 0
                        table.Rows.Add(known)
                    End If
                    known("clients") = CInt(known("clients")) + 1
                Next
            Next
        End SyncLock
        Dim sorted As DataTable = table.Clone()
        For Each row As DataRow In table.Select("", "clients DESC")
            sorted.ImportRow(row)
        Next
        result.Tables.Remove(table)
        result.Tables.Add(sorted)
        Dim writer As New StringWriter
        result.WriteXml(writer, XmlWriteMode.WriteSchema)
        Return writer.ToString()
    End Function

#End Region

End Module
