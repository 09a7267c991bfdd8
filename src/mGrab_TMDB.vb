' Fetches movie metadata from TMDB for every video file under a folder, downloads its artwork,
' writes an NFO file next to it and then renames the file. GetMovies walks the files and calls
' LeseFilminfos for each one. LeseFilminfos skips files whose artwork or NFO already exist unless
' a command-line switch forces a lookup. It then finds the movie either by an id from an existing
' NFO, by an IMDb id in the file name, or by a title search, and Create_NFO turns the result into
' XML. The module-level strNFO_File must be set before tmdb_Abfrage_durchführen or
' tmdb_GetMovieInfos run, because both read it.
Imports System.Text.RegularExpressions

Module mGrab_TMDB

    ''' <summary>
    ''' Supplies the FindMovie and MovieInfo URL templates, whose $query$, $id$ and $LANG$
    ''' placeholders are filled in by tmdb_FindMovie and tmdb_GetMovieInfos.
    ''' </summary>
    Dim wr As New cls_TMDB

    ''' <summary>
    ''' Set when the module loads and again every 30 lookups. The throttle in LeseFilminfos
    ''' measures elapsed time from here.
    ''' </summary>
    Dim datStart As DateTime = Now

    ''' <summary>
    ''' Counts lookups since datStart for the throttle in LeseFilminfos. It only goes up when a
    ''' query is actually performed, so skipped files do not count.
    ''' </summary>
    Dim intMovies As Integer = 0

    ''' <summary>
    ''' Carries the console row of the current file's status lines from one call to the next.
    ''' </summary>
    Dim pMovie As mMain.sPercent = New mMain.sPercent

    Public Sub GetMovies(ByVal strDir As String, Optional ByVal strLang As String = "en")
        Dim times = 1
        Dim pMain As mMain.sPercent = New mMain.sPercent
        Dim strFile As String
        mMain.SetStatus("Searching for files... ", 1, 0)
        ' Searches recursively through every subfolder. Sorting makes the files get processed in
        ' path order.
        Dim arrFiles As String() = IO.Directory.GetFiles(strDir, "*" & mMain.sCLI.Extension, IO.SearchOption.AllDirectories)
        Array.Sort(arrFiles)

        mMain.SetStatus(arrFiles.Count.ToString & " files found", 1, 23)

        pMovie.cTop = mMain.intStatus_List_Min

        For Each strFile In arrFiles
            ' The overall share grows by 30 / file count per file, so it reaches 30 after the last
            ' file.
            mMain.SetStatus("Overall percentage: ", 3, 1, 30, 30 / arrFiles.Count * times, False, False)
            times += 1
            LeseFilminfos(strFile, strLang)
            ' Renaming runs after the lookup, so the NFO and image paths derived from the old name
            ' have already been used.
            mRename.Rename(strFile, mMain.Einst.Rename_Movie)

        Next

    End Sub

    ''' <summary>
    ''' Set by LeseFilminfos for each file and read by tmdb_Abfrage_durchführen and
    ''' tmdb_GetMovieInfos, so it always refers to the file currently being handled.
    ''' </summary>
    Dim strNFO_File As String

    Private Sub LeseFilminfos(ByVal strFile As String, Optional ByVal strLang As String = "en")
        Dim strFilm As String = System.IO.Path.GetFileNameWithoutExtension(strFile)
        ' Whole seconds elapsed since the current 30-lookup window started.
        Dim Time_Check As Integer = DateDiff(DateInterval.Second, datStart, Now)
        Dim Movie As cMovie

        ' The {movie} placeholder in the configured NFO name becomes the video's base name, e.g.
        ' "{movie}.nfo" with "Film.mkv" gives Film.nfo in the same folder.
        strNFO_File = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), mMain.Einst.File_NFO.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))

        Movie = New cMovie

        ' When the counter reaches 30 within 10 seconds after datStart, the thread waits out the
        ' rest. If 4 seconds have passed, it sleeps 6000 ms.
        If intMovies = 30 And Time_Check < 10 Then
            Threading.Thread.Sleep((10 - Time_Check) * 1000)
        End If
        ' Every 30 lookups the counter and the 10-second window start again.
        If intMovies = 30 Then intMovies = 0 : datStart = Now

        ' Files that already have their artwork or NFO are skipped here entirely, unless a CLI
        ' switch forces the lookup.
        If tmdb_Abfrage_durchführen(strFile) Then
            pMovie = mMain.SetStatus("Get Infos: " & strFilm, pMovie.cTop, 1, False, True)
            intMovies += 1
            If IO.File.Exists(strNFO_File) Then
                ' An existing NFO's id element, which Create_NFO fills with the IMDb id, allows a
                ' direct lookup instead of a title search.
                Dim dsNFO As DataSet = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(strNFO_File))
                If mMain.dsGetValue(dsNFO, "movie", "id", 0) <> "" Then
                    Movie = tmdb_GetMovieInfos(mMain.dsGetValue(dsNFO, "movie", "id", 0), strLang)
                Else
                    Movie = tmdb_FindMovie(strFilm, strLang)
                End If
            Else
                Movie = tmdb_FindMovie(strFilm, strLang)
            End If
            ' An empty TMDB id means no match was found, so no images are fetched and no NFO is
            ' written.
            If Movie.idTMDB <> "" Then
                If mMain.sCLI.Images Then
                    pMovie = mMain.SetStatus("Searching for Images...", pMovie.cTop, 2, False, True)
                    ' Each image target path is built the same way as the NFO path, from a
                    ' configured template with {movie} replaced.
                    Movie.Images.File_Fanart = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), mMain.Einst.File_Backdrop.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_Poster = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), mMain.Einst.File_Cover.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_MovieSet_Fanart = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), mMain.Einst.File_MovieSet_Fanart.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_MovieSet_Poster = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), mMain.Einst.File_MovieSet_Poster.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))

                    ' Each download also depends on its own setting, and a movie outside a
                    ' collection has empty set URLs.
                    If mMain.Einst.Image_MovieBackdrop Then mMain.DownloadImage(Movie.Images.Web_Fanart, Movie.Images.File_Fanart)
                    If mMain.Einst.Image_MovieCover Then mMain.DownloadImage(Movie.Images.Web_Poster, Movie.Images.File_Poster)
                    If mMain.Einst.Image_MovieSet_Fanart Then mMain.DownloadImage(Movie.Images.Web_MovieSet_Fanart, Movie.Images.File_MovieSet_Fanart)
                    If mMain.Einst.Image_MovieSet_Poster Then mMain.DownloadImage(Movie.Images.Web_MovieSet_Poster, Movie.Images.File_MovieSet_Poster)

                    If CBool(mMain.sCLI.Images) Or CBool(mMain.sCLI.RefreshImages) Or Not mFanart.FanartExist(IO.Path.GetDirectoryName(strFile)) Then
                        ' Status output resumes from the current cursor row, so it lands below
                        ' whatever the earlier steps printed.
                        pMovie.cTop = Console.CursorTop
                        pMovie = mMain.SetStatus("Searching on Fanart.tv...", pMovie.cTop, 2, False, True)
                        nfo4MP.mFanart.GetFanart_Movie(Movie.idIMDB, IO.Path.GetDirectoryName(strFile), strLang)
                    End If
                End If

                ' This is the same condition that tmdb_GetMovieInfos uses to decide on its extra
                ' OMDb and rating requests, so those requests only happen when an NFO will be
                ' written.
                If Not IO.File.Exists(strNFO_File) Or mMain.sCLI.OverWriteNFO Then
                    pMovie.cTop = Console.CursorTop
                    pMovie = mMain.SetStatus("Collect Infos from File", pMovie.cTop, 2, False, True)
                    ' Media info is read from the video itself; Create_NFO takes the language and
                    ' runtime from it rather than from TMDB.
                    Movie.MediaInfo = mMediaInfo.GetMediaInfo(strFile)
                    pMovie = mMain.SetStatus("Writing nfo-File", pMovie.cTop, 2, False, True)
                    mMain.Schreibe_NFO(strNFO_File, Create_NFO(Movie))
                End If
            End If

        End If

        pMovie.cTop = Console.CursorTop

    End Sub

    ''' <summary>
    ''' Returns False when a backdrop, cover, NFO or fanart already exists for the file. Any of the
    ''' RefreshImages, OverWriteNFO or Images switches overrides this and returns True.
    ''' </summary>
    Private Function tmdb_Abfrage_durchführen(ByVal strFile As String) As Boolean
        Dim ReturnBool As Boolean = True
        Dim strDir As String = IO.Path.GetDirectoryName(strFile)

        If IO.File.Exists(IO.Path.Combine(strDir, mMain.Einst.File_Backdrop.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))) Then ReturnBool = False
        If IO.File.Exists(IO.Path.Combine(strDir, mMain.Einst.File_Cover.Replace("{movie}", System.IO.Path.GetFileNameWithoutExtension(strFile)))) Then ReturnBool = False
        ' Relies on strNFO_File having been set by LeseFilminfos for this same file.
        If IO.File.Exists(strNFO_File) Then ReturnBool = False
        If mFanart.FanartExist(strDir) Then ReturnBool = False

        If mMain.sCLI.RefreshImages Then ReturnBool = True
        If mMain.sCLI.OverWriteNFO Then ReturnBool = True
        If mMain.sCLI.Images Then ReturnBool = True

        Return ReturnBool
    End Function

    ''' <summary>
    ''' Searches TMDB by the cleaned title and year from SplitMovieName. It takes the first result
    ''' whose title scores at least 75 with mMain.Vergleichen. If nothing matches and the language
    ''' is not English, it retries the whole search in English.
    ''' </summary>
    Private Function tmdb_FindMovie(ByVal strFilm As String, ByVal strLang As String) As cMovie
        Dim Movie As cMovie = SplitMovieName(strFilm)
        Dim movieExtraInfo = Movie.ExtraInfo
        Dim ds As DataSet
        Dim strMovieFileName = System.IO.Path.GetFileNameWithoutExtension(strFilm)
        Dim m As Match = Nothing

        ' A seven-digit IMDb id such as tt followed by seven digits anywhere in the name skips the
        ' search and fetches details directly.
        m = Regex.Match(strMovieFileName, "tt\d{7}", RegexOptions.IgnoreCase)
        If m.Success Then
            Movie = tmdb_GetMovieInfos(m.Value, strLang)
            Return Movie
        End If

        ' url_FindString already holds the URL-encoded title plus an optional &year= part.
        Dim Json As String = mMain.WebRequest(wr.FindMovie.Replace("$query$", Movie.url_FindString).Replace("$LANG$", strLang))

        ds = mMain.xml2ds(mMain.JSon2XML(Json))

        If mMain.dsCheck(ds, "results", "", False) Then
            Dim dt As DataTable = ds.Tables("results")

            For Each myRow As DataRow In dt.Rows
                Dim strID = mMain.drGetValue(myRow, "id")
                Dim strTitel = mMain.drGetValue(myRow, "title")

                If mMain.Vergleichen(Movie.Titel, strTitel) >= 75 Then
                    Movie = tmdb_GetMovieInfos(strID, strLang)
                    Exit For
                Else
                    ' The id is cleared on every non-matching row, so a search without a match
                    ' ends with an empty id and triggers the English retry below.
                    Movie.idTMDB = ""

                    ' A lone search result gets a second chance: its full details are fetched and
                    ' compared on both title and original title.
                    If dt.Rows.Count = 1 Then
                        Dim strJSon2 As String = mMain.WebRequest(wr.MovieInfo.Replace("$id$", mMain.drGetValue(myRow, "id")).Replace("$LANG$", strLang))
                        ' A failed parse yields an empty DataSet here, so the loop below simply
                        ' finds no tables.
                        Dim ds2 As DataSet = If(mMain.xml2ds(mMain.JSon2XML(strJSon2)), New DataSet)

                        ' The details count only when their title or original title matches the
                        ' name.
                        For Each dtTmp As DataTable In ds2.Tables
                            Select Case dtTmp.TableName.ToLower
                                Case "objects"
                                    If mMain.Vergleichen(mMain.dtGetValue(dtTmp, "title", 0),
                                                         Movie.Titel) > 75 Or
                                        mMain.Vergleichen(mMain.dtGetValue(dtTmp, "original_title", 0),
                                                         Movie.Titel) > 75 Then

                                        ' The details already fetched are passed along, so
                                        ' tmdb_GetMovieInfos does not request them a second time.
                                        Movie = tmdb_GetMovieInfos(strID, strLang, ds2)
                                        Exit For
                                    End If
                            End Select
                        Next
                    End If
                End If
            Next
        End If

        ' tmdb_GetMovieInfos returns a new cMovie, so the bracketed extra info from the file name
        ' is put back here.
        Movie.ExtraInfo = movieExtraInfo

        If Movie.idTMDB = "" And Not (strLang = "en") Then
            ' This recursion stops after one level, because the retry runs with "en" and so does
            ' not meet this condition again.
            Movie = nfo4MP.mGrab_TMDB.tmdb_FindMovie(strFilm, "en")
        End If
        Return Movie
    End Function

    ''' <summary>
    ''' Builds a cMovie from TMDB details, either fetched by ID or taken from dsTmp when the caller
    ''' already has them. When an NFO is about to be written, it also adds IMDb ratings and an age
    ''' rating from two further services.
    ''' </summary>
    Private Function tmdb_GetMovieInfos(ByVal ID As String, ByVal strLang As String, Optional ByVal dsTmp As DataSet = Nothing) As cMovie
        Dim Movie As New cMovie
        Dim strJSon As String
        Dim ds As DataSet

        If IsNothing(dsTmp) Then
            strJSon = mMain.WebRequest(wr.MovieInfo.Replace("$id$", ID).Replace("$LANG$", strLang))
            ds = mMain.xml2ds(mMain.JSon2XML(strJSon))
        Else
            ds = dsTmp
        End If

        Movie.Images.Web_Poster = ""
        Movie.Images.Web_Fanart = ""
        Movie.Images.Web_MovieSet_Fanart = ""
        Movie.Images.Web_MovieSet_Poster = ""

        ' If the response could not be parsed, the movie comes back with only the empty image URLs
        ' set.
        If IsNothing(ds) Then
            Return Movie
        Else
            ' The backdrops and posters tables are read in their own pass first, so their images
            ' take precedence over the objects table whatever the table order is.
            For Each dtTmp As DataTable In ds.Tables
                Select Case dtTmp.TableName.ToLower
                    Case "backdrops"
                        Movie.Images.Web_Fanart = "http://image.tmdb.org/t/p/original" & mMain.dtGetValue(dtTmp, "file_path", 0)
                    Case "posters"
                        Movie.Images.Web_Poster = "http://image.tmdb.org/t/p/original" & mMain.dtGetValue(dtTmp, "file_path", 0)
                End Select
            Next

            For Each dtTmp As DataTable In ds.Tables
                Select Case dtTmp.TableName.ToLower
                    Case "objects"
                        ' The prefix is 34 characters long, so an empty path leaves a URL under 40
                        ' characters. Such a URL is treated as missing: it is replaced by the
                        ' objects value, and cleared if that is also too short.
                        If Movie.Images.Web_Fanart.Length < 40 Then Movie.Images.Web_Fanart = "http://image.tmdb.org/t/p/original" & mMain.dtGetValue(dtTmp, "backdrop_path", 0)
                        If Movie.Images.Web_Fanart.Length < 40 Then Movie.Images.Web_Fanart = ""
                        If Movie.Images.Web_Poster.Length < 40 Then Movie.Images.Web_Poster = "http://image.tmdb.org/t/p/original" & mMain.dtGetValue(dtTmp, "poster_path", 0)
                        If Movie.Images.Web_Poster.Length < 40 Then Movie.Images.Web_Poster = ""

                        Movie.idIMDB = mMain.dtGetValue(dtTmp, "imdb_id", 0)
                        Movie.Original_Titel = mMain.dtGetValue(dtTmp, "original_title", 0)
                        ' Only a value that is exactly "null" becomes "0". Runtime below instead
                        ' replaces "null" wherever it appears.
                        Movie.Beschreibung = Regex.Replace(mMain.dtGetValue(dtTmp, "overview", 0), "^null$", "0")
                        Movie.Veröffentlicht = mMain.dtGetValue(dtTmp, "release_date", 0)
                        Movie.Tagline = Regex.Replace(mMain.dtGetValue(dtTmp, "tagline", 0), "^null$", "0")
                        Movie.Laufzeit = mMain.dtGetValue(dtTmp, "runtime", 0).Replace("null", "0")
                        Movie.Titel = mMain.dtGetValue(dtTmp, "title", 0)
                        Movie.Sorttitle = Movie.Titel
                        Movie.idTMDB = mMain.dtGetValue(dtTmp, "id", 0)
                        ' The year comes from the release date, so "1999-03-31" gives 1999; without a
                        ' date it stays 0.
                        If IsDate(Movie.Veröffentlicht) Then Movie.Jahr = CDate(Movie.Veröffentlicht).Year
                        Movie.tmdbRating = mMain.dtGetValue(dtTmp, "vote_average", 0)
                        Movie.tmdbVotes = mMain.dtGetValue(dtTmp, "vote_count", 0)

                    Case "genres"
                        For Each drTmp As DataRow In dtTmp.Rows
                            ' Names are joined with a trailing "|", e.g. "Drama|Crime|";
                            ' Create_NFO splits this back into one element per name via Split4XML.
                            Movie.Genres &= mMain.drGetValue(drTmp, "name") & "|"
                        Next

                    Case "production_companies"
                        For Each drTmp As DataRow In dtTmp.Rows
                            Movie.Produktion_Studio &= mMain.drGetValue(drTmp, "name") & "|"
                        Next

                    Case "production_countries"
                        For Each drTmp As DataRow In dtTmp.Rows
                            Movie.Produktion_Land &= mMain.drGetValue(drTmp, "name") & "|"
                        Next

                    Case "belongs_to_collection"
                        ' Collection images get the URL prefix only when a path is present, so a
                        ' missing image stays an empty string.
                        Movie.Collection = mMain.dtGetValue(dtTmp, "name", 0)
                        Movie.Images.Web_MovieSet_Fanart = mMain.dtGetValue(dtTmp, "backdrop_path", 0)
                        Movie.Images.Web_MovieSet_Poster = mMain.dtGetValue(dtTmp, "poster_path", 0)
                        If Movie.Images.Web_MovieSet_Fanart <> "" Then Movie.Images.Web_MovieSet_Fanart = "http://image.tmdb.org/t/p/original" & Movie.Images.Web_MovieSet_Fanart
                        If Movie.Images.Web_MovieSet_Poster <> "" Then Movie.Images.Web_MovieSet_Poster = "http://image.tmdb.org/t/p/original" & Movie.Images.Web_MovieSet_Poster

                    Case "cast"
                        ' Clearing first ensures a repeated cast table does not add its actors
                        ' twice.
                        Movie.Cast.Clear()

                        For Each drTmp As DataRow In dtTmp.Rows
                            Dim Cast As New cCast

                            Cast.Character = mMain.drGetValue(drTmp, "character")
                            Cast.Name = mMain.drGetValue(drTmp, "name")
                            If mMain.drGetValue(drTmp, "profile_path") <> "" Then Cast.Profil = "http://image.tmdb.org/t/p/original" & mMain.drGetValue(drTmp, "profile_path")

                            Movie.Cast.Add(Cast)
                        Next

                    Case "crew"
                        Movie.Crew.Clear()

                        For Each drTmp As DataRow In dtTmp.Rows
                            Dim Crew As New cCrew

                            ' The department, not the job title, is stored; Create_NFO relies on
                            ' the value "Directing" to pick directors.
                            Crew.Job = mMain.drGetValue(drTmp, "department")
                            Crew.Name = mMain.drGetValue(drTmp, "name")
                            If mMain.drGetValue(drTmp, "profile_path") <> "" Then Crew.Profil = "http://image.tmdb.org/t/p/original" & mMain.drGetValue(drTmp, "profile_path")

                            Movie.Crew.Add(Crew)
                        Next

                    Case "countries"
                        Movie.FSK = ""

                        For Each drTmp As DataRow In dtTmp.Rows
                            ' The certification is taken from the first country whose code equals
                            ' the language ignoring case, e.g. strLang "de" matches "DE". If none
                            ' matches, FSK stays empty.
                            If mMain.drGetValue(drTmp, "iso_3166_1").ToLower = strLang.ToLower Then
                                Movie.FSK = mMain.drGetValue(drTmp, "certification")
                                Exit For
                            End If
                        Next

                End Select
            Next

            If Movie.Collection <> "" AndAlso IsDate(Movie.Veröffentlicht) Then
                ' Movies in a collection sort by collection, year and month, e.g. collection
                ' "Saga" released 1999-03-31 gives "Saga1999-03".
                Movie.Sorttitle = (Movie.Collection & Movie.Jahr) & "-" & CDate(Movie.Veröffentlicht).Month.ToString("00")
            End If

            If Not IO.File.Exists(strNFO_File) Or mMain.sCLI.OverWriteNFO Then
                If mMain.sCLI.IMDB Then
                    ' OMDb is queried by the IMDb id; commas are removed from the vote count, so
                    ' "1,234" becomes "1234".
                    ds = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest("http://www.omdbapi.com/?i=" & Movie.idIMDB)))
                    Movie.imdbRating = mMain.dsGetValue(ds, "objects", "imdbRating", 0)
                    Movie.imdbVotes = mMain.dsGetValue(ds, "objects", "imdbVotes", 0).Replace(",", "")

                    If Movie.Laufzeit = "0" Or Movie.Laufzeit = "" Then
                        ' The OMDb runtime is used only when TMDB had none, e.g. "136 min" becomes
                        ' "136 ", and "N/A" becomes "0".
                        Movie.Laufzeit = mMain.dsGetValue(ds, "objects", "Runtime", 0).Replace("min", "").Replace("N/A", "0")
                    End If
                End If

                If Movie.FSK = "" Or Not IsNumeric(Movie.FSK) Then
                    ' The language is sent doubled, e.g. "de" becomes lang=de-de. This runs
                    ' whenever the TMDB certification is empty or not numeric.
                    ds = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest("http://www.myapifilms.com/imdb?lang=" & strLang & "-" & strLang & "&idIMDB=" & Movie.idIMDB)))
                    Movie.FSK = mMain.dsGetValue(ds, "objects", "rated", 0)
                End If
            End If

        End If
        Return Movie
    End Function

    ''' <summary>
    ''' Builds the NFO XML as text, element by element, in a fixed order. Directors, credits and
    ''' actors come last.
    ''' </summary>
    Private Function Create_NFO(ByVal Movie As cMovie) As String
        Dim strNFO As String = ""
        Dim c As cCrew
        Dim a As cCast

        ' Bracketed extra info from the file name ends up in the title, e.g. "Some Movie
        ' [Extended]".
        If Not (IsNothing(Movie.ExtraInfo)) AndAlso Movie.ExtraInfo <> "" Then
            Movie.Titel &= " [" & Movie.ExtraInfo & "]"
        End If

        strNFO &= "<movie>" & vbCrLf
        strNFO &= mMain.SetXML(2, "id", Movie.idIMDB, False)
        strNFO &= mMain.SetXML(2, "tmdbId", Movie.idTMDB, False)
        strNFO &= mMain.SetXML(2, "title", Movie.Titel, False)
        strNFO &= mMain.SetXML(2, "originaltitle", Movie.Original_Titel, False)
        strNFO &= mMain.SetXML(2, "sorttitle", Movie.Sorttitle, False)
        strNFO &= mMain.SetXML(2, "set", Movie.Collection, False)
        strNFO &= mMain.SetXML(2, "year", Movie.Jahr.ToString, False)
        strNFO &= mMain.SetXML(2, "premiered", Movie.Veröffentlicht, False)
        strNFO &= mMain.SetXML(2, "plot", Movie.Beschreibung, False)
        strNFO &= mMain.SetXML(2, "tagline", Movie.Tagline, False)
        strNFO &= mMain.SetXML(2, "mpaa", Movie.FSK, False)
        ' The same FSK value is written again with a "Germany:" prefix.
        strNFO &= mMain.SetXML(2, "certification", "Germany:" & Movie.FSK, False)
        strNFO &= mMain.SetXML(2, "language", Movie.MediaInfo.Sprache, False)
        strNFO &= mMain.SetXML(2, "runtime", Movie.MediaInfo.Laufzeit.ToString, False)

        ' The ratings source follows the IMDB switch, which also controlled whether the OMDb
        ' values were fetched.
        If mMain.sCLI.IMDB Then
            strNFO &= mMain.SetXML(2, "rating", Movie.imdbRating, False)
            strNFO &= mMain.SetXML(2, "votes", Movie.imdbVotes, False)
        Else
            strNFO &= mMain.SetXML(2, "rating", Movie.tmdbRating, False)
            strNFO &= mMain.SetXML(2, "votes", Movie.tmdbVotes, False)
        End If

        strNFO &= mMain.Split4XML("country", Movie.Produktion_Land)
        strNFO &= mMain.Split4XML("studio", Movie.Produktion_Studio)
        strNFO &= mMain.Split4XML("genre", Movie.Genres)

        For Each c In Movie.Crew
            ' Every crew member is written as credits; those from the Directing department are
            ' also written as director.
            If c.Job = "Directing" Then strNFO &= mMain.SetXML(2, "director", c.Name, False)
            strNFO &= mMain.SetXML(2, "credits", c.Name, False)
        Next

        For Each a In Movie.Cast
            strNFO &= "  <actor>" & vbCrLf
            strNFO &= mMain.SetXML(4, "name", a.Name, False)
            strNFO &= mMain.SetXML(4, "role", a.Character, False)
            strNFO &= mMain.SetXML(4, "thumb", a.Profil, False)
            strNFO &= "  </actor>" & vbCrLf
        Next

        strNFO &= "</movie>"

        Create_NFO = strNFO
    End Function

    ''' <summary>
    ''' Turns a file name into a search title, year and URL query. For example, "Some Movie (1999)
    ''' [Extended]" gives ExtraInfo "Extended", Jahr 1999, Titel "Some Movie" and url_FindString
    ''' "Some+Movie&amp;year=1999".
    ''' </summary>
    Private Function SplitMovieName(ByVal strFilm As String) As cMovie
        SplitMovieName = New cMovie
        SplitMovieName.ExtraInfo = GetParts(strFilm, "[", "]")

        strFilm = RemoveParts(strFilm, "[", "]")

        SplitMovieName.Jahr = 0
        SplitMovieName.Titel = strFilm
        SplitMovieName.Titel = SplitMovieName.Titel.Replace(".", " ")

        If strFilm.EndsWith(")") Then
            ' This holds only when "(" is followed by exactly four characters and the closing ")"
            ' at the very end, as in "(1999)".
            If strFilm.LastIndexOf("(") + 6 = strFilm.Length Then
                If IsNumeric(strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4)) Then SplitMovieName.Jahr = CInt(strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4))

                If SplitMovieName.Jahr > 0 Then
                    SplitMovieName.Titel = strFilm.Substring(0, strFilm.LastIndexOf("(")).Trim
                Else
                    SplitMovieName.Jahr = 0
                End If
            End If
        End If
        ' Any remaining parenthesised parts that are preceded by a space are dropped from the
        ' title.
        SplitMovieName.Titel = RemoveParts(SplitMovieName.Titel, "(", ")")

        SplitMovieName.url_FindString = System.Web.HttpUtility.UrlEncode(SplitMovieName.Titel)

        If SplitMovieName.Jahr > 0 Then
            SplitMovieName.url_FindString &= "&year=" & SplitMovieName.Jahr
        End If

    End Function

    ''' <summary>
    ''' Repeatedly cuts out a part that starts with a space followed by strStart and runs up to the
    ''' next strEnde, trimming after each cut. For example, "Title (Cut) (2)" becomes "Title". It
    ''' stops when no opener remains or an opener has no closer.
    ''' </summary>
    Private Function RemoveParts(ByVal strContent As String, ByVal strStart As String, ByVal strEnde As String) As String
        Dim tmpString As String = strContent
        Dim Pos1 As Int32 = -1
        Dim Pos2 As Int32

        Do
            Pos1 = tmpString.IndexOf(" " & strStart)
            If Pos1 = -1 Then Exit Do
            Pos2 = tmpString.IndexOf(strEnde, Pos1)
            If Pos2 = -1 Then Exit Do
            tmpString = (tmpString.Substring(0, Pos1) & tmpString.Substring(Pos2 + 1)).Trim
        Loop

        Return tmpString
    End Function

    ''' <summary>
    ''' Returns the text inside the first strStart/strEnde pair that is preceded by a space,
    ''' trimmed. It returns an empty string when the opener or the closer is missing.
    ''' </summary>
    Private Function GetParts(ByVal strContent As String, ByVal strStart As String, ByVal strEnde As String) As String
        Dim Pos1 As Int32 = strContent.IndexOf(" " & strStart)
        Dim Pos2 As Int32

        If Pos1 = -1 Then Return ""

        Pos2 = strContent.IndexOf(strEnde, Pos1)
        If Pos2 = -1 Then Return ""

        ' The +2 skips the space and the opener, e.g. in "A [Ext]" Pos1 is 1 and Pos2 is 6, so the
        ' result is "Ext".
        Return strContent.Substring(Pos1 + 2, Pos2 - Pos1 - 2).Trim
    End Function

End Module
