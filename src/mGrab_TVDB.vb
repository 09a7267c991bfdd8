' Fills a media library's TV-show folders with Kodi-style metadata. The folder overload picks the
' show folders and resolves each one to a TVDB id, either from an existing tvshow.nfo or from a
' name search. It then calls the id overload, which downloads the zipped series data to a
' temporary folder and writes tvshow.nfo. It also writes one .nfo per episode file whose name
' carries an SxxEyy tag, and can add IMDb ratings through OMDb, download images and rename files.
' The module-level show object and status cursor are shared, so the id overload relies on the
' folder overload having set TV_Serie.Folder first.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Module mGrab_TVDB
    ''' <summary>
    ''' Supplies the GetSerie (zip download) and GetSeries (name search) URL templates.
    ''' </summary>
    Dim wr As New cls_TVDB
    ''' <summary>
    ''' The current show; the folder overload sets Name, Folder and Language, and the id overload
    ''' reads Folder to find where to write the NFO and images.
    ''' </summary>
    Dim TV_Serie As New cTV_Serie
    ''' <summary>
    ''' Tracks the console row for status output; cTop is moved down after each block of printed
    ''' lines so later messages don't overwrite them.
    ''' </summary>
    Dim pShow As New mMain.sPercent

    ''' <summary>
    ''' Collects the direct subfolders that are not season or specials folders and treats each one
    ''' as a show. If none remain, the folder itself is used, unless it is a season folder. For
    ''' example, "\TV\Lost" holding only "Season 1" is processed as the show "Lost".
    ''' </summary>
    Sub GetSeries(ByVal strFolder As String, Optional strLang As String = "en", Optional ByVal useIMDB As Boolean = False)
        mMain.SetStatus("Searching for TV-Shows... ", 1, 0)
        If mMain.IgnoreFolder(strFolder) = True Then Exit Sub

        Dim iStep As Int32
        Dim strDir() As String = System.IO.Directory.GetDirectories(strFolder, "*.*", SearchOption.TopDirectoryOnly)
        Dim strShows As New List(Of String)
        Dim strIDs As New List(Of String)

        For Each strdir1 In strDir
            If mMain.IgnoreFolder(strdir1) = True Then Continue For
            ' Matches a path segment that starts with the season folder name plus a space, e.g.
            ' "\season 2" when Folder_Season is "Season"; the whole lowered path is checked, not
            ' just the last segment.
            If strdir1.ToLower.Contains(Path.DirectorySeparatorChar & mMain.Einst.Folder_Season.ToLower & " ") Then Continue For
            If strdir1.ToLower.Contains(Path.DirectorySeparatorChar & mMain.Einst.Folder_Season_Special.ToLower) Then Continue For
            strShows.Add(strdir1)
        Next

        If strShows.Count = 0 Then
            If strFolder.ToLower.Contains(Path.DirectorySeparatorChar & mMain.Einst.Folder_Season.ToLower & " ") = False Then strShows.Add(strFolder)
        End If
        Dim iSum As Int32 = strShows.Count
        Dim strShow As String
        Dim ds As System.Data.DataSet

        mMain.SetStatus(iSum.ToString & " found", 1, 26)
        iStep = 1
        pShow.cTop = mMain.intStatus_List_Min
        For Each strShow In strShows
            ' The value grows as 30 / count * step, so with 3 shows it reads 10, 20 and then 30 on
            ' the last show.
            mMain.SetStatus("Overall percentage: ", 3, 1, 30, 30 / strShows.Count * iStep, False, False)
            mMain.SetStatus("TV-Show percentage: ", 4, 1, 30, 0, False, False)
            iStep += 1

            ' The folder name is the search term used for the TVDB lookup.
            TV_Serie.Name = Path.GetFileName(strShow)
            TV_Serie.Folder = strShow
            TV_Serie.Language = strLang
            pShow = mMain.SetStatus("Grabbing Infos: " & TV_Serie.Name, pShow.cTop, 1, False, True)

            If File.Exists(Path.Combine(strShow, "tvshow.nfo")) = False Then
                ' TVDB_GetID returns "0" when nothing scores high enough, and the check at the end
                ' of the loop then skips the download.
                TV_Serie.ID = TVDB_GetID(TV_Serie.Name, TV_Serie.Language)
            Else
                ' An id from an existing tvshow.nfo is preferred over a name search. Val turns a
                ' non-numeric or empty id into 0, which falls back to the search, as a missing id
                ' does.
                ds = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(Path.Combine(strShow, "tvshow.nfo")))
                If mMain.dsCheck(ds, "tvshow", "id", True) = True Then
                    TV_Serie.ID = Val(ds.Tables("tvshow").Rows(0).Item("id"))
                    If TV_Serie.ID = 0 Then TV_Serie.ID = TVDB_GetID(TV_Serie.Name, TV_Serie.Language)
                Else
                    TV_Serie.ID = TVDB_GetID(TV_Serie.Name, TV_Serie.Language)
                End If
            End If
            ' Only a positive id reaches the id overload, which uses TV_Serie.Folder as set above.
            If TV_Serie.ID > 0 Then GetSeries(TV_Serie.ID, TV_Serie.Language, useIMDB)
        Next

    End Sub

    ''' <summary>
    ''' Downloads "&lt;GetSerie with $id$ replaced&gt;&lt;lang&gt;.zip", e.g. id 12345 and "en"
    ''' gives a URL ending in "en.zip". It extracts the archive beside a temp file, reads the
    ''' series, actor and banner XML, and deletes both the zip and the folder. It then writes the
    ''' show NFO and walks the episode files. IMDb ratings are only fetched when NFOs are being
    ''' overwritten.
    ''' </summary>
    Sub GetSeries(ByVal ID As Int32, Optional ByVal strLang As String = "en", Optional ByVal useIMDB As Boolean = False)
        If mMain.sCLI.OverWriteNFO = False Then useIMDB = False

        pShow = mMain.SetStatus("Get Show-Infos: ", pShow.cTop, 2, False, True)

        Dim tmpSerie As String = Path.GetTempFileName
        Dim tmpFolder As String = tmpSerie & ".dir"

        ' A leftover folder from an earlier run is removed so extraction does not collide with
        ' existing files.
        If System.IO.Directory.Exists(tmpFolder) = True Then System.IO.Directory.Delete(tmpFolder, True)
        mMain.Download(wr.GetSerie.Replace("$id$", ID.ToString) & strLang & ".zip", tmpSerie)

        System.IO.Compression.ZipFile.ExtractToDirectory(tmpSerie, tmpFolder)
        System.IO.File.Delete(tmpSerie)

        ' All three XML files must be read before the temp folder is deleted a few lines below.
        Dim dsSeries As System.Data.DataSet = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(Path.Combine(tmpFolder, strLang & ".xml")))
        Dim dsCast As System.Data.DataSet = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(Path.Combine(tmpFolder, "actors.xml")))
        Dim dsBanner As System.Data.DataSet = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(Path.Combine(tmpFolder, "banners.xml")))

        If System.IO.Directory.Exists(tmpFolder) = True Then System.IO.Directory.Delete(tmpFolder, True)

        Dim strShowNFO As String = ""

        Dim SerieEpisode As New cSeason_Episode

        Dim listCast As New List(Of cCast)

        Dim drActor As System.Data.DataRow
        ' One cast list is built and the same instance is given to the show and to every episode
        ' NFO.
        If mMain.dsCheck(dsCast, "Actor", "", False) = True Then
            For Each drActor In dsCast.Tables("Actor").Rows
                Dim tmpCast As New cCast
                tmpCast.Name = mMain.drGetValue(drActor, "Name")
                tmpCast.Character = mMain.drGetValue(drActor, "Role")
                ' Image is a relative path on the TVDB banner host; an actor without one gets only
                ' the base path.
                tmpCast.Profil = "http://thetvdb.com/banners/" & mMain.drGetValue(drActor, "Image")
                listCast.Add(tmpCast)
            Next
        End If

        Dim dr As System.Data.DataRow
        If mMain.dsCheck(dsSeries, "Series", "", False) = True Then
            pShow = mMain.SetStatus("Reading Seasons...", pShow.cTop, 3, False, True)

            ' The show NFO path is set only when a Series table exists, which is also the only
            ' case in which it is written.
            strShowNFO = Path.Combine(TV_Serie.Folder, "tvshow.nfo")

            ' A single SerieEpisode object is filled per row, so if several rows exist the last
            ' one wins; its idTVDB and Titel are reused later for season fanart and episode
            ' titles.
            For Each dr In dsSeries.Tables("Series").Rows
                SerieEpisode.Beschreibung = mMain.drGetValue(dr, "Overview")
                SerieEpisode.FSK = mMain.drGetValue(dr, "ContentRating")
                SerieEpisode.Genres = mMain.drGetValue(dr, "Genre")
                SerieEpisode.idIMDB = mMain.drGetValue(dr, "IMDB_ID")
                SerieEpisode.idTVDB = mMain.drGetValue(dr, "id")
                ' Jahr and Erstaustrahlung are set only when FirstAired parses as a date;
                ' otherwise they keep their defaults.
                If IsDate(mMain.drGetValue(dr, "FirstAired")) = True Then
                    SerieEpisode.Jahr = CDate(mMain.drGetValue(dr, "FirstAired")).Year
                End If
                SerieEpisode.Produktion_Studio = mMain.drGetValue(dr, "Network")
                SerieEpisode.Titel = mMain.drGetValue(dr, "SeriesName")
                If IsDate(mMain.drGetValue(dr, "FirstAired")) = True Then
                    SerieEpisode.Erstaustrahlung = mMain.drGetValue(dr, "FirstAired")
                End If
                SerieEpisode.Status = mMain.drGetValue(dr, "Status")

                SerieEpisode.Rating = mMain.drGetValue(dr, "Rating")
                ' Thousands separators are removed, e.g. "1,234" becomes "1234".
                SerieEpisode.Votes = mMain.drGetValue(dr, "RatingCount").Replace(",", "")

                SerieEpisode.Actor = listCast

                If useIMDB = True Then
                    ' The OMDb JSON reply is converted to XML and then to a DataSet. Any failure
                    ' reading it clears both values, which makes Erzeuge_NFO fall back to the TVDB
                    ' rating.
                    Dim dsIMDB As System.Data.DataSet = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest("http://www.omdbapi.com/?i=" & SerieEpisode.idIMDB)))
                    Dim e As Exception
                    Try
                        SerieEpisode.imdbRating = mMain.dsGetValue(dsIMDB, "objects", "imdbRating", 0)
                        SerieEpisode.imdbVotes = mMain.dsGetValue(dsIMDB, "objects", "imdbVotes", 0).Replace(",", "")
                    Catch e
                        SerieEpisode.imdbRating = ""
                        SerieEpisode.imdbVotes = ""
                    End Try
                End If


                If mMain.sCLI.Images = True Then
                    pShow = mMain.SetStatus("Searching for Images...", pShow.cTop, 4, False, True)
                    If mMain.Einst.Image_TVShowFanart = True Then
                        tvdb_DownloadImage(mMain.drGetValue(dr, "fanart"), TV_Serie.Folder, "fanart")
                    End If
                    If mMain.Einst.Image_TVShowPoster = True Then
                        tvdb_DownloadImage(mMain.drGetValue(dr, "poster"), TV_Serie.Folder, "poster")
                    End If
                    If mMain.Einst.Image_TVShowBanner = True Then
                        tvdb_DownloadImage(mMain.drGetValue(dr, "banner"), TV_Serie.Folder, "banner")
                    End If
                    ' Image downloads print lines, so the status row is moved to the current
                    ' cursor row.
                    pShow.cTop = Console.CursorTop
                    If mMain.sCLI.Images = True Or mMain.sCLI.RefreshImages = True Or mFanart.FanartExist(Path.GetDirectoryName(TV_Serie.Folder)) = False Then
                        pShow = mMain.SetStatus("Searching on Fanart.tv...", pShow.cTop, 4, False, True)
                        mFanart.GetFanart_Series(SerieEpisode.idTVDB, TV_Serie.Folder, strLang)
                    End If
                End If

                pShow.cTop = Console.CursorTop
            Next
            ' Written with isSeason True, giving a tvshow root with SortTitle and no ShowTitle.
            mMain.Schreibe_NFO(strShowNFO, mGrab_TVDB.Erzeuge_NFO(SerieEpisode, True, useIMDB))
        End If

        Dim SeasonOLD As String = ""
        If mMain.dsCheck(dsSeries, "Episode", "", False) = True Then
            pShow = mMain.SetStatus("Reading Episodes...", pShow.cTop, 3, False, True)
            ' Searches all files with the chosen extension below the show folder, recursively.
            ' Sorting groups them by season folder, so the season-change check below usually fires
            ' once per season.
            Dim eps() As String = System.IO.Directory.GetFiles(TV_Serie.Folder, "*" & mMain.sCLI.Extension, SearchOption.AllDirectories)
            Array.Sort(eps)
            Dim iCount As Integer = 1
            For Each ep As String In eps
                ' Uses the same 30-based scale as the overall bar, reaching 30 on the last file.
                SetStatus("TV-Show percentage: ", 4, 1, 30, 30 / eps.Count * iCount, False, False)
                iCount += 1

                ' The episode NFO sits beside the video with the same base name.
                Dim strFSNfo As String = Path.Combine(Path.GetDirectoryName(ep), Path.GetFileNameWithoutExtension(ep) & ".nfo")
                Dim strFileName As String = Path.GetFileNameWithoutExtension(ep)

                Dim rFind As Match = Nothing
                ' Tags such as S01E02, S01E02E03 or S01E02-E03 are matched. Each number after S or
                ' E needs at least two digits, so S1E2 is not found. The multi-episode
                ' alternatives come first so they win over the single form.
                rFind = Text.RegularExpressions.Regex.Match(strFileName, "S\d[0-9]+E\d[0-9]+(E\d[0-9]+)|S\d[0-9]+E\d[0-9]+(.E\d[0-9]+)|S\d[0-9]+E\d[0-9]+", RegexOptions.IgnoreCase)

                ' A file is handled if it has a tag and its NFO is missing, overwriting is on, or
                ' renaming is on; files without a tag are skipped entirely, including renaming.
                If (File.Exists(strFSNfo) = False Or mMain.sCLI.OverWriteNFO = True Or mMain.sCLI.RenameFiles = True) AndAlso rFind.Success = True Then
                    Dim strTag As String = rFind.Groups.Item(0).Value
                    ' For example, the tag "S01E02E03" yields "S01" and then the season "01".
                    Dim strSeason As String = Text.RegularExpressions.Regex.Match(strTag, "S\d[0-9]+", RegexOptions.IgnoreCase).Groups.Item(0).Value.Substring(1)
                    Dim sPart As String = strTag.Substring(strTag.ToUpper.IndexOf("S" & strSeason))
                    ' Finds every episode number in the tag; for "S01E02E03" the matches are "E02"
                    ' and then "E03".
                    rFind = Text.RegularExpressions.Regex.Match(sPart, "E\d[0-9]+", RegexOptions.IgnoreCase)

                    Dim nfoSeasonEpisode As String = ""

                    ' When the season changes, season fanart is fetched into that episode's folder
                    ' and one status row is consumed.
                    If strSeason <> SeasonOLD Then
                        Console.SetCursorPosition(1, pShow.cTop)
                        mFanart.GetFanart_Series_Season(SerieEpisode.idTVDB, Path.GetDirectoryName(ep), strLang, strSeason)
                        pShow.cTop += 1
                        SeasonOLD = strSeason
                    End If

                    ' In rename-only runs with an existing NFO this block is skipped and only the
                    ' rename below happens.
                    If File.Exists(strFSNfo) = False Or mMain.sCLI.OverWriteNFO = True Then
                        While rFind.Success = True
                            ' "E02" becomes "02"; both sides go through CInt, so "02" matches
                            ' EpisodeNumber 2.
                            Dim strEpisode As String = rFind.Value.Substring(1)

                            Dim dr2 As System.Data.DataRow
                            For Each dr2 In dsSeries.Tables("Episode").Rows
                                If CInt(strSeason) = CInt(mMain.drGetValue(dr2, "SeasonNumber")) Then
                                    If CInt(strEpisode) = CInt(mMain.drGetValue(dr2, "EpisodeNumber")) Then
                                        pShow = mMain.SetStatus("Working on Season " & strSeason & " Episode " & strEpisode & "...", pShow.cTop, 4, False, True)
                                        Dim SE_Item As New cSeason_Episode
                                        SE_Item.ShowTitel = SerieEpisode.Titel
                                        SE_Item.Titel = mMain.drGetValue(dr2, "EpisodeName")

                                        SE_Item.Rating = mMain.drGetValue(dr2, "Rating")
                                        SE_Item.Votes = mMain.drGetValue(dr2, "RatingCount")

                                        SE_Item.Season = CInt(mMain.drGetValue(dr2, "SeasonNumber"))
                                        SE_Item.Episode = CInt(mMain.drGetValue(dr2, "EpisodeNumber"))
                                        SE_Item.idIMDB = mMain.drGetValue(dr2, "IMDB_ID")
                                        SE_Item.idTVDB = SerieEpisode.idTVDB


                                        SE_Item.idTVDB_Season = mMain.drGetValue(dr2, "id")

                                        SE_Item.Beschreibung = mMain.drGetValue(dr2, "Overview")
                                        If IsDate(mMain.drGetValue(dr2, "FirstAired")) = True Then
                                            SE_Item.Erstaustrahlung = mMain.drGetValue(dr2, "FirstAired")
                                        End If
                                        SE_Item.Produktion_Studio = SerieEpisode.Produktion_Studio
                                        If IsDate(mMain.drGetValue(dr2, "FirstAired")) = True Then
                                            SE_Item.Jahr = CDate(mMain.drGetValue(dr2, "FirstAired")).Year
                                        End If
                                        SE_Item.PlayCount = "0"
                                        SE_Item.Watched = "False"
                                        ' When overwriting, PlayCount and Watched are carried over
                                        ' from the existing NFO instead of the "0"/"False"
                                        ' defaults.
                                        If File.Exists(strFSNfo) = True Then
                                            Dim dsNFO As System.Data.DataSet = mMain.xml2ds(My.Computer.FileSystem.ReadAllText(strFSNfo))
                                            SE_Item.PlayCount = mMain.dsGetValue(dsNFO, "episodedetails", "PlayCount", 0)
                                            SE_Item.Watched = mMain.dsGetValue(dsNFO, "episodedetails", "Watched", 0)
                                        End If

                                        SE_Item.Actor = listCast

                                        If useIMDB = True Then
                                            Dim dsIMDB As System.Data.DataSet = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest("http://www.omdbapi.com/?i=" & SE_Item.idIMDB)))
                                            Dim e As Exception
                                            Try
                                                SE_Item.imdbRating = mMain.dsGetValue(dsIMDB, "objects", "imdbRating", 0)
                                                SE_Item.imdbVotes = mMain.dsGetValue(dsIMDB, "objects", "imdbVotes", 0).Replace(",", "")
                                            Catch e
                                                SE_Item.imdbRating = ""
                                                SE_Item.imdbVotes = ""
                                            End Try
                                        End If

                                        ' Each matched episode adds its own episodedetails block,
                                        ' so a multi-episode file gets several blocks in one NFO.
                                        nfoSeasonEpisode = nfoSeasonEpisode & Erzeuge_NFO(SE_Item, False, useIMDB)

                                        If mMain.sCLI.Images = True Then
                                            If mMain.Einst.Image_TVShowEpisode = True Then
                                                tvdb_DownloadImage(mMain.drGetValue(dr2, "filename"), Path.GetDirectoryName(ep), Path.GetFileNameWithoutExtension(ep))
                                            End If
                                        End If
                                        pShow.cTop = Console.CursorTop
                                        ' Stops scanning rows after the first match. An episode
                                        ' with no matching row also falls through to next2, so the
                                        ' next E-number is tried either way.
                                        GoTo next2
                                    End If
                                End If
                            Next
next2:
                            rFind = rFind.NextMatch
                        End While
                        ' If no episode matched, an empty string is written.
                        mMain.Schreibe_NFO(strFSNfo, nfoSeasonEpisode)
                    End If
                    ' Runs for every tagged file that passed the first check, whether or not an
                    ' NFO was written.
                    mRename.Rename(ep, mMain.Einst.Rename_TVShow)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the NFO text by string concatenation. isSeason picks the tvshow or episodedetails
    ''' root and chooses between SortTitle and ShowTitle; every other field is always written,
    ''' including Season and Episode for a show. IMDb values replace the TVDB rating only when the
    ''' flag is set and both IMDb strings are non-empty.
    ''' </summary>
    Private Function Erzeuge_NFO(ByVal SE As cSeason_Episode, ByVal isSeason As Boolean, ByVal useIMDBRating As Boolean) As String
        ' For example, imdbRating "7.9" with imdbVotes "" switches back to the TVDB Rating and
        ' Votes.
        If SE.imdbRating = "" Or SE.imdbVotes = "" Then useIMDBRating = False

        Dim strNFO As String = ""
        If isSeason = True Then
            strNFO = strNFO & "<tvshow>" & vbNewLine
        Else
            strNFO = strNFO & "<episodedetails>" & vbNewLine
        End If
        strNFO = strNFO & mMain.SetXML(2, "Title", SE.Titel, False)
        If isSeason = True Then strNFO = strNFO & mMain.SetXML(2, "SortTitle", SE.Titel, False)
        If isSeason = False Then strNFO = strNFO & mMain.SetXML(2, "ShowTitle", SE.ShowTitel, False)
        strNFO = strNFO & mMain.SetXML(2, "Year", SE.Jahr.ToString, False)
        If useIMDBRating = True Then
            strNFO = strNFO & mMain.SetXML(2, "Rating", SE.imdbRating, False)
            strNFO = strNFO & mMain.SetXML(2, "Votes", SE.imdbVotes, False)
        Else
            strNFO = strNFO & mMain.SetXML(2, "Rating", SE.Rating, False)
            strNFO = strNFO & mMain.SetXML(2, "Votes", SE.Votes, False)
        End If
        strNFO = strNFO & mMain.SetXML(2, "Season", SE.Season.ToString, False)
        strNFO = strNFO & mMain.SetXML(2, "Episode", SE.Episode.ToString, False)
        strNFO = strNFO & mMain.SetXML(2, "UniqueID", SE.idTVDB_Season, False)
        strNFO = strNFO & mMain.SetXML(2, "Plot", SE.Beschreibung, False)
        strNFO = strNFO & mMain.SetXML(2, "MPAA", SE.FSK, False)
        strNFO = strNFO & mMain.SetXML(2, "ID", SE.idTVDB, False)
        strNFO = strNFO & mMain.SetXML(2, "Genre", SE.Genres, True)
        strNFO = strNFO & mMain.SetXML(2, "Premiered", SE.Erstaustrahlung, False)
        strNFO = strNFO & mMain.SetXML(2, "Status", SE.Status, False)
        strNFO = strNFO & mMain.SetXML(2, "Studio", SE.Produktion_Studio, False)
        strNFO = strNFO & mMain.SetXML(2, "PlayCount", SE.PlayCount, False)
        strNFO = strNFO & mMain.SetXML(2, "Watched", SE.Watched, False)

        Dim cast As cCast
        ' Actor must be set before this call; both callers assign the shared cast list, which may
        ' be empty. Actor blocks are indented by two spaces and their fields by four.
        For Each cast In SE.Actor
            strNFO = strNFO & "  <actor>" & vbNewLine
            strNFO = strNFO & mMain.SetXML(4, "name", cast.Name, False)
            strNFO = strNFO & mMain.SetXML(4, "role", cast.Character, False)
            strNFO = strNFO & mMain.SetXML(4, "thumb", cast.Profil, False)
            strNFO = strNFO & "  </actor>" & vbNewLine
        Next

        If isSeason = True Then
            strNFO = strNFO & "</tvshow>" & vbNewLine
        Else
            strNFO = strNFO & "</episodedetails>" & vbNewLine
        End If
        Return strNFO
    End Function

    ''' <summary>
    ''' The local name is the given base name plus the URL's extension, e.g. "fanart/x.jpg" with
    ''' "fanart" becomes "&lt;folder&gt;\fanart.jpg". An existing file is kept unless images are
    ''' being refreshed, in which case it is deleted and downloaded again.
    ''' </summary>
    Private Sub tvdb_DownloadImage(ByVal strWeb As String, ByVal strPath As String, ByVal strFile As String)
        If strWeb = "" Then Exit Sub
        strWeb = "http://thetvdb.com/banners/" & strWeb

        strFile = Path.Combine(strPath, strFile & Path.GetExtension(strWeb))

        If File.Exists(strFile) = True AndAlso mMain.sCLI.RefreshImages = True Then File.Delete(strFile)
        If File.Exists(strFile) = False Then
            mMain.Status("     Downloade " & Path.GetFileNameWithoutExtension(strFile), 0)
            mMain.Download(strWeb, strFile)
        End If

    End Sub

    ''' <summary>
    ''' Sends the escaped name and the language to the search template. It returns the seriesid of
    ''' the first row whose SeriesName or AliasNames scores at least 75 against the name, and "0"
    ''' otherwise. The column checks apply to the whole table, so a missing column skips that
    ''' comparison for every row.
    ''' </summary>
    Private Function TVDB_GetID(ByVal strFilm As String, ByVal strLang As String) As String
        ' If(strFilm, "") passes an empty string instead of Nothing to EscapeDataString.
        Dim result As String = mMain.WebRequest(mGrab_TVDB.wr.GetSeries.Replace("$query$", Uri.EscapeDataString(If(strFilm, ""))) & strLang)
        Dim ds As System.Data.DataSet = mMain.xml2ds(result)
        If mMain.dsCheck(ds, "Series", "", True) = True Then
            Dim dr As System.Data.DataRow
            For Each dr In ds.Tables("Series").Rows
                If mMain.dsCheck(ds, "Series", "SeriesName", False) = True Then
                    If mMain.Vergleichen(dr.Item("SeriesName").ToString, strFilm) >= 75 Then
                        Return dr.Item("seriesid").ToString
                    End If
                End If
                If mMain.dsCheck(ds, "Series", "AliasNames", False) = True Then
                    If mMain.Vergleichen(dr.Item("AliasNames").ToString, strFilm) >= 75 Then
                        Return dr.Item("seriesid").ToString
                    End If
                End If
            Next
        End If

        Return "0"
    End Function
End Module
