' Scans a folder tree for .mkv files and, for each one, fetches movie metadata from TMDB,
' downloads artwork and writes an NFO file beside the video. GetMovies walks the sorted file list
' and hands each file to LeseFilminfos. LeseFilminfos throttles requests, decides whether a lookup
' is needed and picks a direct ID lookup or a title search. It then fills a cMovie through
' tmdb_FindMovie or tmdb_GetMovieInfos and passes it to Create_NFO. The NFO path lives in the
' module field strNFO_File, so it must be set for the current file before the query check and
' detail methods read it. Console status lines are tracked through pMovie.cTop.
Imports System.IO
Imports System.Threading
Imports System.Web

Module mTMDB
  ''' <summary>
  ''' Holds the NFO path of the file being processed. LeseFilminfos sets it, and
  ''' tmdb_Abfrage_durchführen and tmdb_GetMovieInfos read it.
  ''' </summary>
  Dim strNFO_File As String
  Dim wr As cls_TMDB = New cls_TMDB
  ''' <summary>
  ''' Start of the current throttling window; it is reset together with intMovies after every 30
  ''' counted lookups.
  ''' </summary>
  Private datStart As DateTime = Now
  ''' <summary>
  ''' Counts lookups in the current window. It rises only when a file actually gets queried.
  ''' </summary>
  Dim intMovies As Integer = 0

  ''' <summary>
  ''' Keeps the console row where the next status line for the current movie is written.
  ''' </summary>
  Dim pMovie As sPercent = Nothing

#Region "Movie"
  ''' <summary>
  ''' The progress value goes from 30/count up to 30 on the last file; with 3 files it shows 10, 20
  ''' and 30. An empty tree skips the loop, so nothing is divided by zero. Rename runs for every
  ''' file, whether or not it was queried.
  ''' </summary>
  Public Sub GetMovies(strDir As String, Optional strLang As String = "en")
    SetStatus("Searching for files... ", 1, 0)
    Dim files() As String = Directory.GetFiles(strDir, "*.mkv", SearchOption.AllDirectories)
    Array.Sort(files)
    SetStatus(files.Count.ToString & " files found", 1, 23)
    Dim z As Integer = 1
    pMovie.cTop = intStatus_List_Min
    For Each file As String In files
      SetStatus("Overall percentage: ", 3, 1, 30, CType((30 / files.Count) * z, Integer))
      z = z + 1

      LeseFilminfos(file, strLang)
      Rename(file, Einst.Rename_Movie)

    Next

  End Sub

  ''' <summary>
  ''' Finds the movie for one video file, then downloads images and writes the NFO when the checks
  ''' and command-line flags call for it.
  ''' </summary>
  Private Sub LeseFilminfos(strFile As String, Optional strLang As String = "en")

    Dim strFilm As String = Path.GetFileNameWithoutExtension(strFile)
    Dim intDiff As Integer = DateDiff(DateInterval.Second, datStart, Now)

    ' The {movie} placeholder is replaced by the video's base name. This must happen before
    ' tmdb_Abfrage_durchführen, which checks strNFO_File.
    strNFO_File = Path.Combine(Path.GetDirectoryName(strFile), Einst.File_NFO.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))

    Dim Movie As New cMovie


    ' After 30 counted lookups, if fewer than 10 seconds have passed since datStart, this waits
    ' out the rest. For example, 30 lookups after 4 seconds sleep 6000 ms. Then the counter and
    ' the window start again.
    If intMovies = 30 And intDiff < 10 Then
      Thread.Sleep((10 - intDiff) * 1000)
    End If
    If intMovies = 30 Then
      intMovies = 0
      datStart = Now
    End If

    Dim blnAbfrage As Boolean = tmdb_Abfrage_durchführen(strFile)

    If blnAbfrage Then
      pMovie = SetStatus("Get Infos: " & strFilm, pMovie.cTop, 1, False, True)
      intMovies = intMovies + 1

      ' An existing NFO with a non-empty movie/id value gives a direct detail lookup. Otherwise
      ' the file name is parsed and searched.
      If File.Exists(strNFO_File) Then
        Dim XML As DataSet = xml2ds(My.Computer.FileSystem.ReadAllText(strNFO_File))
        If dsGetValue(XML, "movie", "id", 0) <> "" Then
          Movie = tmdb_GetMovieInfos(dsGetValue(XML, "movie", "id", 0), strLang)
        Else
          Movie = tmdb_FindMovie(strFilm, strLang)
        End If
      Else
        Movie = tmdb_FindMovie(strFilm, strLang)
      End If

      ' An empty idTMDB means no match was accepted, so no images or NFO are produced.
      If Movie.idTMDB <> "" Then


        If sCLI.Images Then
          pMovie = SetStatus("Searching for Images...", pMovie.cTop, 2, False, True)
          Movie.Images.File_Fanart = Path.Combine(Path.GetDirectoryName(strFile), Einst.File_Backdrop.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))
          Movie.Images.File_Poster = Path.Combine(Path.GetDirectoryName(strFile), Einst.File_Cover.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))

          Movie.Images.File_MovieSet_Fanart = Path.Combine(Path.GetDirectoryName(strFile), Einst.File_MovieSet_Fanart.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))
          Movie.Images.File_MovieSet_Poster = Path.Combine(Path.GetDirectoryName(strFile), Einst.File_MovieSet_Poster.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))

          If Einst.Image_MovieBackdrop Then DownloadImage(Movie.Images.Web_Fanart, Movie.Images.File_Fanart)
          If Einst.Image_MovieCover Then DownloadImage(Movie.Images.Web_Poster, Movie.Images.File_Poster)
          If Einst.Image_MovieSet_Fanart Then DownloadImage(Movie.Images.Web_MovieSet_Fanart, Movie.Images.File_MovieSet_Fanart)
          If Einst.Image_MovieSet_Poster Then DownloadImage(Movie.Images.Web_MovieSet_Poster, Movie.Images.File_MovieSet_Poster)

          ' Fanart.tv is queried with the IMDb ID, not the TMDB ID.
          If CBool(sCLI.Images) Or CBool(sCLI.RefreshImages) Or Not FanartExist(Path.GetDirectoryName(strFile)) Then
            pMovie.cTop = Console.CursorTop
            pMovie = SetStatus("Searching on Fanart.tv...", pMovie.cTop, 2, False, True)
            GetFanart_Movie(Movie.idIMDB, Path.GetDirectoryName(strFile), strLang)
          End If
        End If

        ' Media info is read from the video only when an NFO is about to be written, because
        ' Create_NFO takes language and runtime from it.
        If Not File.Exists(strNFO_File) Or sCLI.OverWriteNFO Then
          pMovie.cTop = Console.CursorTop
          pMovie = SetStatus("Collect Infos from File", pMovie.cTop, 2, False, True)
          Movie.MediaInfo = GetMediaInfo(strFile)
          pMovie = SetStatus("Writing nfo-File", pMovie.cTop, 2, False, True)
          Schreibe_NFO(strNFO_File, Create_NFO(Movie))
        End If


      End If
    End If
    ' Keeps the next file's status output below whatever this file printed.
    pMovie.cTop = Console.CursorTop

  End Sub

  ''' <summary>
  ''' Returns False when a backdrop, cover, NFO or fanart already exists, so finished folders are
  ''' skipped. Any of the refresh, overwrite or images flags forces True again.
  ''' </summary>
  Private Function tmdb_Abfrage_durchführen(strFile As String) As Boolean
    Dim strDirectory As String = Path.GetDirectoryName(strFile)
    Dim blnRC As Boolean = True

    If File.Exists(Path.Combine(strDirectory, Einst.File_Backdrop.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))) Then blnRC = False
    If File.Exists(Path.Combine(strDirectory, Einst.File_Cover.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))) Then blnRC = False
    If File.Exists(strNFO_File) Then blnRC = False
    If FanartExist(strDirectory) Then blnRC = False

    If sCLI.RefreshImages Then blnRC = True
    If sCLI.OverWriteNFO Then blnRC = True
    If sCLI.Images Then blnRC = True

    Return blnRC
  End Function


  ''' <summary>
  ''' Searches TMDB by the title and year parsed from the file name and accepts the first result
  ''' whose title scores at least 75 in Vergleichen.
  ''' </summary>
  Public Function tmdb_FindMovie(strFilm As String, strLang As String) As cMovie
    Dim ds As DataSet
    Dim strJSon As String

    Dim Movie As cMovie = SplitMovieName(strFilm)

    strJSon = WebRequest(wr.FindMovie.Replace("$query$", Movie.url_FindString).Replace("$LANG$", strLang))

    ds = xml2ds(JSon2XML(strJSon))
    If dsCheck(ds, "results", "") Then
      Dim dt As DataTable = ds.Tables.Item("results")

      For Each dr As DataRow In dt.Rows

        Dim MovieTitel As String
        Dim ID As String = drGetValue(dr, "id")
        MovieTitel = drGetValue(dr, "title")

        If Vergleichen(Movie.Titel, MovieTitel) >= 75 Then
          Movie = tmdb_GetMovieInfos(ID, strLang)
          Exit For
        Else
          ' A rejected result clears idTMDB, so the search ends with an empty ID unless a later
          ' row is accepted.
          Movie.idTMDB = ""

          ' With exactly one result, a weak title match gets a second chance. Full details are
          ' fetched and reused, so tmdb_GetMovieInfos does not request them again.
          If dt.Rows.Count = 1 Then
            Dim dsTmp As DataSet = If(xml2ds(JSon2XML(WebRequest(wr.MovieInfo.Replace("$id$", drGetValue(dr, "id")).Replace("$LANG$", strLang)))), New DataSet)
            ' The details count only when their title or original title matches the name.
            For Each dt2 As DataTable In dsTmp.Tables

              Select Case dt2.TableName.ToLower
                Case "objects"
                  If Vergleichen(dtGetValue(dt2, "title", 0), Movie.Titel) > 75 Or Vergleichen(dtGetValue(dt2, "original_title", 0), Movie.Titel) > 75 Then
                    Movie = tmdb_GetMovieInfos(ID, strLang, dsTmp)
                    Exit For
                  End If
              End Select

            Next
          End If
        End If
      Next
    End If

    ' A failed non-English search is retried once in English. The "en" call cannot recurse
    ' further.
    If Movie.idTMDB = "" AndAlso strLang <> "en" Then
      Movie = tmdb_FindMovie(strFilm, "en")
    End If

    Return Movie
  End Function

  ''' <summary>
  ''' Builds a cMovie from the TMDB detail response, or from dsTmp when the caller already fetched
  ''' it. Optional IMDb ratings and certification are added only when an NFO will be written.
  ''' </summary>
  Private Function tmdb_GetMovieInfos(ID As String, strLang As String, Optional dsTmp As DataSet = Nothing) As cMovie
    Dim ds As DataSet
    Dim Movie As New cMovie

    If IsNothing(dsTmp) Then
      ds = xml2ds(JSon2XML(WebRequest(wr.MovieInfo.Replace("$id$", ID).Replace("$LANG$", strLang))))
    Else
      ds = dsTmp
    End If

    Movie.Images.Web_Poster = ""
    Movie.Images.Web_Fanart = ""
    Movie.Images.Web_MovieSet_Fanart = ""
    Movie.Images.Web_MovieSet_Poster = ""

    ' Image tables are read in a first pass because the objects fallback below decides based on
    ' what this pass found.
    For Each dt As DataTable In ds.Tables
      Select Case dt.TableName.ToLower
        Case "backdrops"
          Movie.Images.Web_Fanart = "http://image.tmdb.org/t/p/original" & dtGetValue(dt, "file_path", 0)
        Case "posters"
          Movie.Images.Web_Poster = "http://image.tmdb.org/t/p/original" & dtGetValue(dt, "file_path", 0)
      End Select
    Next

    For Each dt As DataTable In ds.Tables
      Select Case dt.TableName.ToLower

        Case "objects"

          ' The URL prefix is 34 characters long, so a path under 6 characters leaves the URL
          ' below 40. An empty path gives 34 and triggers the fallback to backdrop_path, and if
          ' that is also short the URL is cleared.
          If Movie.Images.Web_Fanart.Length < 40 Then Movie.Images.Web_Fanart = "http://image.tmdb.org/t/p/original" & dtGetValue(dt, "backdrop_path", 0)
          If Movie.Images.Web_Fanart.Length < 40 Then Movie.Images.Web_Fanart = ""

          If Movie.Images.Web_Poster.Length < 40 Then Movie.Images.Web_Poster = "http://image.tmdb.org/t/p/original" & dtGetValue(dt, "poster_path", 0)
          If Movie.Images.Web_Poster.Length < 40 Then Movie.Images.Web_Poster = ""
          Movie.idIMDB = dtGetValue(dt, "imdb_id", 0)
          Movie.Original_Titel = dtGetValue(dt, "original_title", 0)
          ' Only a value that is exactly "null" becomes "0". The runtime below replaces "null"
          ' anywhere in the text.
          Movie.Beschreibung = Text.RegularExpressions.Regex.Replace(dtGetValue(dt, "overview", 0), "^null$", "0")
          Movie.Veröffentlicht = dtGetValue(dt, "release_date", 0)
          Movie.Tagline = Text.RegularExpressions.Regex.Replace(dtGetValue(dt, "tagline", 0), "^null$", "0")
          Movie.Laufzeit = dtGetValue(dt, "runtime", 0).Replace("null", "0")
          Movie.Titel = dtGetValue(dt, "title", 0)
          Movie.Sorttitle = Movie.Titel
          Movie.idTMDB = dtGetValue(dt, "id", 0)
          ' Only a parseable release_date gives a year; otherwise it stays 0.
          If IsDate(Movie.Veröffentlicht) Then Movie.Jahr = CDate(Movie.Veröffentlicht).Year
          Movie.tmdbRating = dtGetValue(dt, "vote_average", 0)
          Movie.tmdbVotes = dtGetValue(dt, "vote_count", 0)

        Case "genres"
          For Each dr As DataRow In dt.Rows
            ' Names are joined with a trailing "|", for example "Action|Drama|", which Split4XML
            ' later splits into one element each.
            Movie.Genres = Movie.Genres & drGetValue(dr, "name") & "|"
          Next

        Case "production_companies"
          For Each dr As DataRow In dt.Rows
            Movie.Produktion_Studio = Movie.Produktion_Studio & drGetValue(dr, "name") & "|"
          Next

        Case "production_countries"
          For Each dr As DataRow In dt.Rows
            Movie.Produktion_Land = Movie.Produktion_Land & drGetValue(dr, "name") & "|"
          Next

        Case "belongs_to_collection"

          ' Collection artwork paths are prefixed only when present, so an empty path stays empty
          ' and DownloadImage receives an empty URL.
          Movie.Collection = dtGetValue(dt, "name", 0)
          Movie.Images.Web_MovieSet_Fanart = dtGetValue(dt, "backdrop_path", 0)
          Movie.Images.Web_MovieSet_Poster = dtGetValue(dt, "poster_path", 0)

          If Movie.Images.Web_MovieSet_Fanart <> "" Then Movie.Images.Web_MovieSet_Fanart = "http://image.tmdb.org/t/p/original" & Movie.Images.Web_MovieSet_Fanart
          If Movie.Images.Web_MovieSet_Poster <> "" Then Movie.Images.Web_MovieSet_Poster = "http://image.tmdb.org/t/p/original" & Movie.Images.Web_MovieSet_Poster

        Case "cast"
          ' Clearing first keeps the list from doubling if a cast table appears more than once.
          Movie.Cast.Clear()
          For Each dr As DataRow In dt.Rows
            Dim c As New cCast
            c.Character = drGetValue(dr, "character")
            c.Name = drGetValue(dr, "name")
            c.Profil = drGetValue(dr, "profile_path")
            Movie.Cast.Add(c)
          Next


        Case "crew"
          Movie.Crew.Clear()
          For Each dr As DataRow In dt.Rows
            Dim c As New cCrew
            ' Job holds the department, so directors are matched by the value "Directing" in
            ' Create_NFO.
            c.Job = drGetValue(dr, "department")
            c.Name = drGetValue(dr, "name")
            c.Profil = drGetValue(dr, "profile_path")
            Movie.Crew.Add(c)
          Next

        Case "countries"
          Movie.FSK = ""
          For Each dr As DataRow In dt.Rows
            ' The certification comes from the country whose ISO code equals the language code,
            ' for example "de" for German. When no country matches, FSK stays empty.
            If drGetValue(dr, "iso_3166_1").ToLower = strLang.ToLower Then
              Movie.FSK = drGetValue(dr, "certification")
              Exit For
            End If
          Next


      End Select
    Next


    ' Movies in a collection sort by collection, year and month. "Some Collection" released
    ' 1999-03-31 becomes "Some Collection1999-03", so its parts sort in release order.
    If Movie.Collection <> "" AndAlso IsDate(Movie.Veröffentlicht) Then Movie.Sorttitle = Movie.Collection & Movie.Jahr & "-" & CDate(Movie.Veröffentlicht).Month.ToString("00")


    If Not File.Exists(strNFO_File) Or sCLI.OverWriteNFO Then
      If sCLI.IMDB Then
        ' OMDb supplies the IMDb rating and votes. Commas are removed, so "1,234" becomes "1234".
        ds = xml2ds(JSon2XML(WebRequest("http://www.omdbapi.com/?i=" & Movie.idIMDB)))
        Movie.imdbRating = dsGetValue(ds, "objects", "imdbRating", 0)
        Movie.imdbVotes = dsGetValue(ds, "objects", "imdbVotes", 0).Replace(",", "")

        ' The runtime from OMDb is used only when TMDB gave none; "N/A" becomes "0".
        If Movie.Laufzeit = "0" Or Movie.Laufzeit = "" Then
          Movie.Laufzeit = dsGetValue(ds, "objects", "Runtime", 0).Replace("min", "").Replace("N/A", "0")
        End If
      End If

      ' A missing or non-numeric certification is replaced by the "rated" value from a second
      ' lookup keyed by the IMDb ID.
      If Movie.FSK = "" Or Not IsNumeric(Movie.FSK) Then
        ds = xml2ds(JSon2XML(WebRequest("http://www.myapifilms.com/imdb?lang=" & strLang & "-" & strLang & "&idIMDB=" & Movie.idIMDB)))
        Movie.FSK = dsGetValue(ds, "objects", "rated", 0)

      End If

    End If

    Return Movie
  End Function


  ''' <summary>
  ''' Builds the NFO XML as text. Each element comes from SetXML with the given indent, and
  ''' "|"-joined lists become repeated elements through Split4XML.
  ''' </summary>
  Private Function Create_NFO(ByVal Movie As cMovie) As String

    Dim s As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbNewLine
    ' The header comment records creation time and application title; the German wording is part
    ' of the file's output.
    s &= "<!-- erstellt am " & Now.ToString & " von " & My.Application.Info.Title & " -->" & vbNewLine
    s &= "<movie>" & vbNewLine

    s &= SetXML(2, "id", Movie.idIMDB)

    s &= SetXML(2, "tmdbId", Movie.idTMDB)

    s &= SetXML(2, "title", Movie.Titel)

    s &= SetXML(2, "originaltitle", Movie.Original_Titel)

    s &= SetXML(2, "sorttitle", Movie.Sorttitle)

    s &= SetXML(2, "set", Movie.Collection)


    s &= SetXML(2, "year", Movie.Jahr.ToString)

    s &= SetXML(2, "releasedate", Movie.Veröffentlicht)

    s &= SetXML(2, "plot", Movie.Beschreibung)

    s &= SetXML(2, "tagline", Movie.Tagline)

    s = s & SetXML(2, "mpaa", Movie.FSK)
    s = s & SetXML(2, "certification", "Germany:" & Movie.FSK)

    s = s & SetXML(2, "language", Movie.MediaInfo.Sprache)

    ' The runtime comes from the video's media info, not from the value TMDB or OMDb returned.
    s = s & SetXML(2, "runtime", Movie.MediaInfo.Laufzeit.ToString)

    ' The IMDb command-line flag decides which source's rating and votes are written.
    If sCLI.IMDB Then
      s = s & SetXML(2, "rating", Movie.imdbRating)
      s = s & SetXML(2, "votes", Movie.imdbVotes)
    Else
      s = s & SetXML(2, "rating", Movie.tmdbRating)
      s = s & SetXML(2, "votes", Movie.tmdbVotes)
    End If

    s &= Split4XML("country", Movie.Produktion_Land)
    s &= Split4XML("studio", Movie.Produktion_Studio)

    s &= Split4XML("genre", Movie.Genres)


    ' Every crew member is written as credits, and those from the Directing department are also
    ' written as director.
    For Each crw As cCrew In Movie.Crew

      If crw.Job = "Directing" Then
        s &= SetXML(2, "director", crw.Name)
      End If


      s = s & SetXML(2, "credits", crw.Name)

    Next


    For Each actor As cCast In Movie.Cast
      s = s & "  <actor>" & vbNewLine
      s = s & SetXML(4, "name", actor.Name)
      s = s & SetXML(4, "role", actor.Character)
      s = s & SetXML(4, "thumb", actor.Profil)
      s = s & "  </actor>" & vbNewLine
    Next

    s = s & "</movie>"

    Return s
  End Function



  ''' <summary>
  ''' Splits a file name into a title and a trailing four-digit year. For "Heat (1995)" the last "("
  ''' is at 5 and 5+6 equals the length 11, so "1995" becomes the year, "Heat" the title, and the
  ''' query string "Heat&amp;year=1995".
  ''' </summary>
  Private Function SplitMovieName(strFilm As String) As cMovie
    Dim M As New cMovie
    ' Bracketed tags such as release details are removed first, so the year check sees the real
    ' end of the name.
    strFilm = RemoveParts(strFilm, "[", "]")

    M.Jahr = Nothing

    M.Titel = strFilm

    If strFilm.EndsWith(")") AndAlso strFilm.LastIndexOf("(") + 6 = strFilm.Length Then
      If IsNumeric(strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4)) Then M.Jahr = strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4)
      ' A non-numeric or zero year is discarded, and the whole name stays as the title.
      If M.Jahr > 0 Then
        M.Titel = strFilm.Substring(0, strFilm.LastIndexOf("(")).Trim
      Else
        M.Jahr = Nothing
      End If

    End If

    ' Any remaining parenthesised parts are dropped from the title before it is URL-encoded.
    M.Titel = RemoveParts(M.Titel, "(", ")")

    M.url_FindString = HttpUtility.UrlEncode(M.Titel)

    If M.Jahr > 0 Then
      M.url_FindString += "&year=" & M.Jahr
    End If

    Return M
  End Function

  ''' <summary>
  ''' Repeatedly cuts from a space followed by strStart up to the next strEnde and trims the result.
  ''' For example, "Alien [1080p] Extended" becomes "Alien Extended". A tag at the very start has no
  ''' leading space and stays.
  ''' </summary>
  Private Function RemoveParts(strContent As String, strStart As String, strEnde As String) As String
    Dim strTMP As String = strContent

    Dim z As Integer = -1

    While True
      z = strTMP.IndexOf(" " & strStart)
      If z = -1 Then Exit While
      Dim y As Integer = strTMP.IndexOf(strEnde, z)
      ' An unclosed part ends the loop, leaving the rest of the text unchanged.
      If y = -1 Then Exit While
      strTMP = strTMP.Substring(0, z) & strTMP.Substring(y + 1)
      strTMP = strTMP.Trim

    End While


    Return strTMP
  End Function

#End Region

End Module
