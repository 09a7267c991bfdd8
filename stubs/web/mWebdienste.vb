' Stand-in for the web services that nfo4MP calls: TMDB (api.themoviedb.org, image.tmdb.org), OMDb,
' myapifilms, fanart.tv (webservice.fanart.tv, assets.fanart.tv) and TheTVDB (thetvdb.com). It is an
' HTTP proxy on 127.0.0.1 that the program reaches through http_proxy; every answer is computed from
' the request and the made-up catalogue Katalog.json beside it. A CONNECT (https) is answered with TLS
' under a certificate for api.themoviedb.org, signed by a CA that is made here with openssl and that
' Mono trusts after cert-sync --user.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Module mWebdienste

    Private Katalog As JObject
    Private Zertifikat As X509Certificate2
    ''' <summary>
    ''' Every image path or URL that the catalogue names; only these are served.
    ''' </summary>
    Private Bilder As New HashSet(Of String)
    ''' <summary>
    ''' A blank 1×1 PNG, served for every known image.
    ''' </summary>
    Private ReadOnly Platzhalter As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAAAAAA6fptVAAAACklEQVR4nGP4DwABAQEAsTj2FAAAAABJRU5ErkJggg==")

    Sub Main(args As String())
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 8765)
        Dim strOrdner As String = AppDomain.CurrentDomain.BaseDirectory

        Katalog = JObject.Parse(File.ReadAllText(Path.Combine(strOrdner, "Katalog.json")))
        For Each v As JValue In Katalog.Descendants.OfType(Of JValue)
            Dim s As String = CStr(v)
            If s IsNot Nothing AndAlso (s.EndsWith(".jpg") Or s.EndsWith(".png")) Then Bilder.Add(s)
        Next
        ' One CA for all copies of the stand-in on this machine: cert-sync --user replaces the whole
        ' trusted list, so a second CA would push the first one out.
        Zertifikat = ErzeugeZertifikat(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "nfo4MP-Webdienste"))

        Dim listener As New TcpListener(IPAddress.Loopback, intPort)
        listener.Start()
        Console.WriteLine("Webdienste auf 127.0.0.1:" & intPort)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Bearbeite(client))
        Loop
    End Sub

    ''' <summary>
    ''' Makes the CA and the server certificate once, and lets Mono trust the CA.
    ''' </summary>
    Private Function ErzeugeZertifikat(strOrdner As String) As X509Certificate2
        Dim strP12 As String = Path.Combine(strOrdner, "server.p12")
        If Not File.Exists(strP12) Then
            Directory.CreateDirectory(strOrdner)
            File.WriteAllText(Path.Combine(strOrdner, "server.ext"), "subjectAltName=DNS:api.themoviedb.org" & vbLf & "extendedKeyUsage=serverAuth" & vbLf)
            Rufe(strOrdner, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout CA.key -out CA.crt -days 3650 -subj ""/CN=nfo4MP Webdienste CA " & Now.Ticks & """ -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign")
            Rufe(strOrdner, "openssl", "req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj /CN=api.themoviedb.org")
            Rufe(strOrdner, "openssl", "x509 -req -in server.csr -CA CA.crt -CAkey CA.key -CAcreateserial -out server.crt -days 825 -extfile server.ext")
            Rufe(strOrdner, "openssl", "pkcs12 -export -in server.crt -inkey server.key -out server.p12 -passout pass:nfo4MP -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        End If
        Rufe(strOrdner, "cert-sync", "--quiet --user CA.crt")
        Return New X509Certificate2(strP12, "nfo4MP", X509KeyStorageFlags.Exportable)
    End Function

    Private Sub Rufe(strOrdner As String, strProgramm As String, strArgumente As String)
        Dim psi As New ProcessStartInfo(strProgramm, strArgumente) With {.WorkingDirectory = strOrdner, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(strProgramm & " " & strArgumente & " ist fehlgeschlagen.")
        End Using
    End Sub

    Private Sub Bearbeite(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream
                Dim strAnfrage() As String = LeseKopf(stream)(0).Split(" "c)
                Dim strURL As String = strAnfrage(1)
                If strAnfrage(0) = "CONNECT" Then
                    Dim ascii() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(ascii, 0, ascii.Length)
                    Dim ssl As New SslStream(stream)
                    ' A real proxy passes the bytes of a CONNECT on to the named host, but here
                    ' TLS ends in this process with a certificate made only for
                    ' api.themoviedb.org. Https to any other host therefore fails the certificate
                    ' check, and only TLS 1.2 is offered.
                    ssl.AuthenticateAsServer(Zertifikat, False, System.Security.Authentication.SslProtocols.Tls12, False)
                    stream = ssl
                    strURL = "https://" & strURL.Split(":"c)(0) & LeseKopf(stream)(0).Split(" "c)(1)
                End If

                Dim Antwort As Tuple(Of Integer, String, Byte()) = Beantworte(New Uri(strURL))
                Dim kopf() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & Antwort.Item1 & If(Antwort.Item1 = 200, " OK", " Not Found") & vbCrLf &
                                                          "Content-Type: " & Antwort.Item2 & vbCrLf &
                                                          "Content-Length: " & Antwort.Item3.Length & vbCrLf &
                                                          "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(kopf, 0, kopf.Length)
                stream.Write(Antwort.Item3, 0, Antwort.Item3.Length)
                stream.Flush()
                Console.WriteLine(Antwort.Item1 & " " & strURL)
            End Using
        Catch ex As Exception
            Console.WriteLine("Fehler: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the request line and the header lines up to the empty line, byte by byte, so that nothing
    ''' after them is taken from the stream.
    ''' </summary>
    Private Function LeseKopf(stream As Stream) As List(Of String)
        Dim Zeilen As New List(Of String)
        Dim sb As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Throw New EndOfStreamException
            If b = 10 Then
                If sb.ToString.Trim = "" Then Return Zeilen
                Zeilen.Add(sb.ToString.Trim)
                sb.Clear()
            Else
                sb.Append(ChrW(b))
            End If
        Loop
    End Function

    Private Function Beantworte(uri As Uri) As Tuple(Of Integer, String, Byte())
        ' TMDB's api_key and OMDb's apikey are never read, so requests succeed without a key,
        ' while the real services refuse them.
        Dim q As Specialized.NameValueCollection = HttpUtility.ParseQueryString(uri.Query)
        Dim Teile() As String = uri.AbsolutePath.Trim("/"c).Split("/"c)
        Dim j As JToken = Nothing

        Select Case uri.Host
            Case "api.themoviedb.org"
                If uri.AbsolutePath = "/3/search/movie" Then
                    j = TMDB_Suche(q("query"), q("year"), q("language"))
                ElseIf Teile.Length = 3 AndAlso Teile(1) = "movie" Then
                    j = TMDB_Film(Teile(2), q("language"))
                End If
            Case "www.omdbapi.com"
                j = OMDb(q("i"))
            Case "www.myapifilms.com"
                Dim Film As JToken = FindeFilm(q("idIMDB"))
                If Film IsNot Nothing Then j = New JObject From {{"idIMDB", Film("imdb_id")}, {"title", Film("original_title")}, {"rated", Film("rated")}}
            Case "webservice.fanart.tv"
                j = Fanart(Teile)
            Case "thetvdb.com"
                If uri.AbsolutePath = "/api/GetSeries.php" Then Return Antwort(200, "text/xml", TVDB_Suche(q("seriesname"), q("language")).ToString)
                If Teile(0) = "banners" Then Return Bild(uri.AbsolutePath.Substring("/banners/".Length))
                If Teile.Length = 6 AndAlso Teile(2) = "series" Then
                    Dim Archiv() As Byte = TVDB_Archiv(Teile(3), Path.GetFileNameWithoutExtension(Teile(5)))
                    If Archiv IsNot Nothing Then Return Tuple.Create(200, "application/zip", Archiv)
                End If
            Case "image.tmdb.org"
                Return Bild(uri.AbsolutePath.Replace("/t/p/original", ""))
            Case "assets.fanart.tv"
                Return Bild(uri.AbsoluteUri)
        End Select

        If j Is Nothing Then Return Antwort(404, "application/json", "{""status_code"":34,""status_message"":""The resource you requested could not be found.""}")
        Return Antwort(200, "application/json", j.ToString)
    End Function

    Private Function Antwort(intStatus As Integer, strTyp As String, strText As String) As Tuple(Of Integer, String, Byte())
        Return Tuple.Create(intStatus, strTyp & "; charset=utf-8", Encoding.UTF8.GetBytes(strText))
    End Function

    Private Function Bild(strPfad As String) As Tuple(Of Integer, String, Byte())
        ' The type is image/png even for .jpg paths, whereas the real image hosts send JPEG files
        ' as image/jpeg.
        If Bilder.Contains(strPfad) Then Return Tuple.Create(200, "image/png", Platzhalter)
        Return Antwort(404, "text/plain", "Not Found")
    End Function

    ''' <summary>
    ''' The text in the asked language, else in English.
    ''' </summary>
    Private Function Text(t As JToken, strLang As String) As String
        If t.Type <> JTokenType.Object Then Return CStr(t)
        Return If(CStr(t(If(strLang, "en"))), CStr(t("en")))
    End Function

    Private Function Filme() As IEnumerable(Of JToken)
        Return Katalog("filme")
    End Function

    Private Function Serien() As IEnumerable(Of JToken)
        Return Katalog("serien")
    End Function

    ''' <summary>
    ''' A movie by its TMDB id or its IMDb id.
    ''' </summary>
    Private Function FindeFilm(strID As String) As JToken
        Return Filme.FirstOrDefault(Function(f) CStr(f("id")) = strID Or CStr(f("imdb_id")) = strID)
    End Function

    Private Function TMDB_Suche(strQuery As String, strJahr As String, strLang As String) As JObject
        Dim Treffer = Filme.Where(Function(f) f("title").Values.Any(Function(t) CStr(t).ToLower.Contains(If(strQuery, "").ToLower)) AndAlso
                                              (String.IsNullOrEmpty(strJahr) OrElse CStr(f("release_date")).StartsWith(strJahr)))
        Dim Ergebnisse As New JArray(Treffer.Select(Function(f) New JObject From {
            {"id", f("id")}, {"title", Text(f("title"), strLang)}, {"original_title", f("original_title")},
            {"release_date", f("release_date")}, {"overview", Text(f("overview"), strLang)},
            {"poster_path", f("poster_path")}, {"backdrop_path", f("backdrop_path")}}))
        ' Every hit lands on page 1 with total_pages 1, whereas TMDB returns search results 20 to
        ' a page.
        Return New JObject From {{"page", 1}, {"results", Ergebnisse}, {"total_pages", 1}, {"total_results", Ergebnisse.Count}}
    End Function

    Private Function TMDB_Film(strID As String, strLang As String) As JObject
        Dim f As JToken = FindeFilm(strID)
        If f Is Nothing Then Return Nothing

        Dim Sammlung As JToken = f("belongs_to_collection")
        ' Genre and company ids here are positions counted from 1, while TMDB gives each genre and
        ' company a fixed id. iso_3166_1 is the first two letters of the country name in capitals,
        ' so Germany gives GE where TMDB sends DE. Each releases entry carries the film's own
        ' release date, not a date for each country as TMDB has.
        Return New JObject From {
            {"id", f("id")}, {"imdb_id", f("imdb_id")}, {"title", Text(f("title"), strLang)},
            {"original_title", f("original_title")}, {"overview", Text(f("overview"), strLang)},
            {"tagline", Text(f("tagline"), strLang)}, {"release_date", f("release_date")}, {"runtime", f("runtime")},
            {"vote_average", f("vote_average")}, {"vote_count", f("vote_count")},
            {"backdrop_path", f("backdrop_path")}, {"poster_path", f("poster_path")},
            {"genres", New JArray(f("genres").Select(Function(g, i) New JObject From {{"id", i + 1}, {"name", g}}))},
            {"production_companies", New JArray(f("production_companies").Select(Function(g, i) New JObject From {{"id", i + 1}, {"name", g}}))},
            {"production_countries", New JArray(f("production_countries").Select(Function(g) New JObject From {{"iso_3166_1", CStr(g).Substring(0, 2).ToUpper}, {"name", g}}))},
            {"belongs_to_collection", If(Sammlung.Type = JTokenType.Null, Nothing, Sammlung.DeepClone)},
            {"credits", New JObject From {{"cast", f("cast").DeepClone}, {"crew", f("crew").DeepClone}}},
            {"images", New JObject From {
                {"backdrops", New JArray(New JObject From {{"file_path", f("backdrop_path")}})},
                {"posters", New JArray(New JObject From {{"file_path", f("poster_path")}})}}},
            {"releases", New JObject From {{"countries", New JArray(CType(f("certifications"), JObject).Properties.Select(Function(c) New JObject From {
                {"iso_3166_1", c.Name}, {"certification", c.Value}, {"release_date", f("release_date")}}))}}}}
    End Function

    Private Function OMDb(strID As String) As JObject
        Dim f As JToken = FindeFilm(strID)
        If f IsNot Nothing Then
            Return New JObject From {{"Title", f("original_title")}, {"Runtime", If(CInt(f("runtime")) > 0, CStr(f("runtime")) & " min", "N/A")},
                                     {"imdbRating", f("imdbRating")}, {"imdbVotes", f("imdbVotes")}, {"imdbID", strID}, {"Response", "True"}}
        End If
        For Each s As JToken In Serien()
            For Each t As JToken In {s}.Concat(s("Episoden"))
                If strID <> "" AndAlso CStr(t("IMDB_ID")) = strID Then
                    Return New JObject From {{"Title", Text(If(t("SeriesName"), t("EpisodeName")), "en")}, {"Runtime", "N/A"},
                                             {"imdbRating", t("imdbRating")}, {"imdbVotes", t("imdbVotes")}, {"imdbID", strID}, {"Response", "True"}}
                End If
            Next
        Next
        Return New JObject From {{"Response", "False"}, {"Error", "Incorrect IMDb ID."}}
    End Function

    ''' <summary>
    ''' /v3/movies/ID (IMDb or TMDB id) and /v3/tv/ID (TheTVDB id).
    ''' </summary>
    Private Function Fanart(Teile() As String) As JObject
        If Teile.Length <> 3 Then Return Nothing
        Dim j As JObject
        Dim Arten As JObject
        If Teile(1) = "movies" Then
            Dim f As JToken = FindeFilm(Teile(2))
            If f Is Nothing Then Return Nothing
            j = New JObject From {{"name", f("original_title")}, {"tmdb_id", CStr(f("id"))}, {"imdb_id", f("imdb_id")}}
            Arten = f("fanart")
        Else
            Dim s As JToken = Serien.FirstOrDefault(Function(x) CStr(x("id")) = Teile(2))
            If s Is Nothing Then Return Nothing
            j = New JObject From {{"name", Text(s("SeriesName"), "en")}, {"thetvdb_id", CStr(s("id"))}}
            Arten = s("fanart_tv")
        End If
        j.Merge(Arten)
        Return j
    End Function

    ''' <summary>
    ''' The shows whose name in any language or whose alias contains the query.
    ''' </summary>
    Private Function TVDB_Suche(strQuery As String, strLang As String) As XElement
        strQuery = If(strQuery, "").ToLower
        Return New XElement("Data", Serien.Where(Function(s) s("SeriesName").Values.Any(Function(t) CStr(t).ToLower.Contains(strQuery)) OrElse
                                                           CStr(s("AliasNames")).ToLower.Contains(strQuery)).Select(Function(s) New XElement("Series",
            New XElement("seriesid", CStr(s("id"))), New XElement("language", strLang),
            New XElement("SeriesName", Text(s("SeriesName"), strLang)), New XElement("AliasNames", CStr(s("AliasNames"))),
            New XElement("banner", CStr(s("banner"))), New XElement("Overview", Text(s("Overview"), strLang)),
            New XElement("FirstAired", CStr(s("FirstAired"))), New XElement("IMDB_ID", CStr(s("IMDB_ID"))), New XElement("id", CStr(s("id"))))))
    End Function

    ''' <summary>
    ''' The series archive: LANG.xml with the show and its episodes, actors.xml and banners.xml.
    ''' </summary>
    Private Function TVDB_Archiv(strID As String, strLang As String) As Byte()
        Dim s As JToken = Serien.FirstOrDefault(Function(x) CStr(x("id")) = strID)
        If s Is Nothing Then Return Nothing

        Dim Serie As New XElement("Series",
            New XElement("id", CStr(s("id"))), New XElement("SeriesName", Text(s("SeriesName"), strLang)),
            New XElement("Overview", Text(s("Overview"), strLang)), New XElement("ContentRating", CStr(s("ContentRating"))),
            New XElement("Genre", "|" & String.Join("|", s("Genre").Values(Of String)) & "|"), New XElement("IMDB_ID", CStr(s("IMDB_ID"))),
            New XElement("FirstAired", CStr(s("FirstAired"))), New XElement("Network", CStr(s("Network"))), New XElement("Status", CStr(s("Status"))),
            New XElement("Rating", CStr(s("Rating"))), New XElement("RatingCount", CStr(s("RatingCount"))), New XElement("Language", strLang),
            New XElement("fanart", CStr(s("fanart"))), New XElement("poster", CStr(s("poster"))), New XElement("banner", CStr(s("banner"))))
        Dim Episoden = s("Episoden").Select(Function(e) New XElement("Episode",
            New XElement("id", CStr(e("id"))), New XElement("SeasonNumber", CStr(e("SeasonNumber"))), New XElement("EpisodeNumber", CStr(e("EpisodeNumber"))),
            New XElement("EpisodeName", Text(e("EpisodeName"), strLang)), New XElement("Overview", Text(e("Overview"), strLang)),
            New XElement("FirstAired", CStr(e("FirstAired"))), New XElement("IMDB_ID", CStr(e("IMDB_ID"))), New XElement("Rating", CStr(e("Rating"))),
            New XElement("RatingCount", CStr(e("RatingCount"))), New XElement("filename", CStr(e("filename"))), New XElement("seriesid", CStr(s("id")))))
        Dim Darsteller = s("Actors").Select(Function(a, i) New XElement("Actor",
            New XElement("id", i + 1), New XElement("Image", CStr(a("Image"))), New XElement("Name", CStr(a("Name"))),
            New XElement("Role", CStr(a("Role"))), New XElement("SortOrder", i)))
        Dim Banner = {"fanart", "poster", "banner"}.Select(Function(t, i) New XElement("Banner",
            New XElement("id", i + 1), New XElement("BannerPath", CStr(s(t))), New XElement("BannerType", t), New XElement("Language", strLang)))

        Using ms As New MemoryStream
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                For Each Eintrag In {Tuple.Create(strLang & ".xml", New XElement("Data", Serie, Episoden)),
                                     Tuple.Create("actors.xml", New XElement("Actors", Darsteller)),
                                     Tuple.Create("banners.xml", New XElement("Banners", Banner))}
                    Using w As New StreamWriter(zip.CreateEntry(Eintrag.Item1).Open, New UTF8Encoding(False))
                        w.Write("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbLf & Eintrag.Item2.ToString)
                    End Using
                Next
            End Using
            Return ms.ToArray
        End Using
    End Function

End Module
