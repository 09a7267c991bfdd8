''' <summary>
''' Fetches show and episode metadata from thetvdb.com and writes tvshow.nfo plus one .nfo per
''' episode beside the videos, optionally downloading artwork and renaming files. The folder
''' overload of GetSeries picks the show folders and resolves each show's ID, either from an
''' existing tvshow.nfo or through a name search in TVDB_GetID, then passes it to the ID overload.
''' That overload unpacks the series archive, writes the show NFO, then matches SxxEyy tags in .mkv
''' names to episode rows and renders each one through Erzeuge_NFO. The fields TV_Serie and pShow
''' carry the current show folder and console status row between these calls, so TV_Serie must be
''' filled before the ID overload runs.
''' </summary>
Module mTVDB
    ''' <summary>
    ''' Supplies URL templates: GetSerie contains a $id$ placeholder and GetSeries a $query$
    ''' placeholder, and the language code is appended after the substitution.
    ''' </summary>
    Private wr As New cls_TVDB
    ''' <summary>
    ''' Shared between both GetSeries overloads: the folder overload fills it, and the ID overload
    ''' reads Folder for every output path, so a direct call to the ID overload writes into whatever
    ''' folder was set last.
    ''' </summary>
    Private TV_Serie As New cTV_Serie
    ''' <summary>
    ''' Holds the console row (cTop) for the next status line; it is replaced by each SetStatus
    ''' result and reset from Console.CursorTop after downloads print.
    ''' </summary>
    Private pShow As sPercent

    Public Sub GetSeries(ByVal strFolder As String, Optional ByVal strLang As String = "en", Optional useIMDB As Boolean = False)
        Dim WalkINT As Integer
        SetStatus("Searching for TV-Shows... ", 1, 0)
        Dim Folders() As String = IO.Directory.GetDirectories(strFolder, "*.*", IO.SearchOption.TopDirectoryOnly)
        Dim foldersToWork As New List(Of String)
        Dim foldersSeason As New List(Of String)
        For Each Folder In Folders
            ' Season folders are recognised by a backslash, the configured season name and a
            ' trailing space, compared case-insensitively; with "Season", "C:\TV\Season 1" is
            ' skipped while "C:\TV\Lost" is kept.
            If Not Folder.ToLower.Contains("\" & Einst.Folder_Season.ToLower & " ") Then
                foldersToWork.Add(Folder)
            End If
        Next
        ' If every subfolder was a season folder, or there were none, strFolder itself is treated
        ' as the show, unless it is a season folder too.
        If foldersToWork.Count = 0 AndAlso Not strFolder.ToLower.Contains("\" & Einst.Folder_Season.ToLower & " ") Then
            foldersToWork.Add(strFolder)
        End If
        Dim intFolders As Integer = foldersToWork.Count
        SetStatus(intFolders.ToString & " found", 1, 26)

        ' The counter starts at 1 and is used before it is incremented, so the overall bar ends at
        ' exactly 30; with 4 folders it shows 7.5, 15, 22.5 and 30.
        WalkINT = 1
        pShow.cTop = intStatus_List_Min

        For Each strTV_Folder As String In foldersToWork
            SetStatus("Overall percentage: ", 3, 1, 30, 30 / foldersToWork.Count * WalkINT, False, False)
            SetStatus("TV-Show percentage: ", 4, 1, 30, 0, False, False)
            WalkINT += 1

            ' The show name is the last path segment, and it is used unchanged as the search text.
            TV_Serie.Name = strTV_Folder.Substring(strTV_Folder.LastIndexOf("\") + 1)
            TV_Serie.Folder = strTV_Folder
            TV_Serie.Language = strLang

            pShow = SetStatus("Grabbing Infos: " & TV_Serie.Name, pShow.cTop, 1, False, True)
            ' An id stored in an existing tvshow.nfo is preferred over a name search.
            If Not IO.File.Exists(IO.Path.Combine(strTV_Folder, "tvshow.nfo")) Then
                ' TVDB_GetID returns "0" when nothing matches, so the ID becomes 0 and the show is
                ' skipped below.
                TV_Serie.ID = CInt(TVDB_GetID(TV_Serie.Name, TV_Serie.Language))
            Else
                Dim ds As DataSet = xml2ds(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strTV_Folder, "tvshow.nfo")))
                ' Without an id in tvshow.nfo the show is searched by its name.
                If dsCheck(ds, "tvshow", "id", True) Then TV_Serie.ID = CInt(ds.Tables("tvshow").Rows(0).Item("id")) Else TV_Serie.ID = CInt(TVDB_GetID(TV_Serie.Name, TV_Serie.Language))
            End If
            ' Calls the ID overload; shows whose ID stayed 0 are skipped without a message.
            If TV_Serie.ID > 0 Then GetSeries(TV_Serie.ID, TV_Serie.Language, useIMDB)
        Next
    End Sub

    Public Sub GetSeries(ByVal ID As Integer, Optional ByVal strLang As String = "en", Optional useIMDB As Boolean = False)
        Dim DsSerie As DataSet
        Dim dsActor As DataSet
        Dim dsBanner As DataSet
        Dim SE As New cSeason_Episode
        Dim strNFOname As String
        Dim WalkINT As Integer

        ' IMDb ratings are only fetched when NFOs are being overwritten.
        If sCLI.OverWriteNFO = False Then useIMDB = False
        pShow = SetStatus("Get Show-Infos: ", pShow.cTop, 2, False, True)
        ' GetTempFileName creates an empty file whose name doubles as the archive path; the same
        ' name plus ".dir" becomes the extraction folder.
        Dim strZip As String = IO.Path.GetTempFileName
        Dim strTmpFolder As String = strZip & ".dir"
        ' Clears any leftover folder, because ExtractToDirectory fails when a file it extracts
        ' already exists.
        If IO.Directory.Exists(strTmpFolder) Then IO.Directory.Delete(strTmpFolder, True)

        ' For ID 12345 and "en", $id$ becomes "12345" and "en.zip" is appended to the template.
        Download(wr.GetSerie.Replace("$id$", ID.ToString) & strLang & ".zip", strZip)
        IO.Compression.ZipFile.ExtractToDirectory(strZip, strTmpFolder)
        IO.File.Delete(strZip)

        ' The archive must contain <lang>.xml, actors.xml and banners.xml; ReadAllText throws if
        ' any of them is missing.
        DsSerie = xml2ds(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strTmpFolder, strLang & ".xml")))
        dsActor = xml2ds(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strTmpFolder, "actors.xml")))
        dsBanner = xml2ds(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strTmpFolder, "banners.xml")))
        If IO.Directory.Exists(strTmpFolder) Then IO.Directory.Delete(strTmpFolder, True)

        'Serie eintragen
        strNFOname = ""
        ' The cast list is built once and attached to the show and to every episode NFO.
        Dim listCast As New List(Of cCast)
        Dim cCA As cCast
        If dsCheck(dsActor, "Actor", "", False) Then
            For Each drActor As DataRow In dsActor.Tables("Actor").Rows
                cCA = New cCast
                cCA.Name = drGetValue(drActor, "Name")
                cCA.Character = drGetValue(drActor, "Role")
                ' Actor image paths are relative, so the banners base URL is prefixed.
                cCA.Profil = "http://thetvdb.com/banners/" & drGetValue(drActor, "Image")
                listCast.Add(cCA)
            Next
        End If

        ' SE is overwritten by each Series row, and the single tvshow.nfo written after the loop
        ' takes the last row's values.
        If dsCheck(DsSerie, "Series", "", False) Then
            pShow = SetStatus("Reading Seasons...", pShow.cTop, 3, False, True)
            strNFOname = IO.Path.Combine(TV_Serie.Folder, "tvshow.nfo")
            For Each drSerie As DataRow In DsSerie.Tables("Series").Rows
                SE.Beschreibung = drGetValue(drSerie, "Overview")
                SE.FSK = drGetValue(drSerie, "ContentRating")
                SE.Genres = drGetValue(drSerie, "Genre")
                SE.idIMDB = drGetValue(drSerie, "IMDB_ID")
                SE.idTVDB = drGetValue(drSerie, "id")
                ' The year is set only when FirstAired parses as a date; otherwise it keeps its
                ' default.
                If IsDate(drGetValue(drSerie, "FirstAired")) Then SE.Jahr = CDate(drGetValue(drSerie, "FirstAired")).Year
                SE.Produktion_Studio = drGetValue(drSerie, "Network")
                SE.Titel = drGetValue(drSerie, "SeriesName")
                If IsDate(drGetValue(drSerie, "FirstAired")) Then SE.Erstaustrahlung = drGetValue(drSerie, "FirstAired")
                SE.Status = drGetValue(drSerie, "Status")
                SE.Rating = drGetValue(drSerie, "Rating")
                ' Thousands separators are stripped, so "1,234" becomes "1234".
                SE.Votes = drGetValue(drSerie, "RatingCount").Replace(",", "")
                SE.Actor = listCast
                ' The OMDb response is JSON converted to XML and read from the first row of
                ' "objects"; if reading fails, both values become empty, which makes Erzeuge_NFO
                ' fall back to the TVDB rating.
                If useIMDB Then
                    Dim ds As DataSet = xml2ds(JSon2XML(WebRequest("http://www.omdbapi.com/?i=" & SE.idIMDB)))
                    Try
                        SE.imdbRating = dsGetValue(ds, "objects", "imdbRating", 0)
                        SE.imdbVotes = dsGetValue(ds, "objects", "imdbVotes", 0).Replace(",", "")
                    Catch ex As Exception
                        SE.imdbRating = ""
                        SE.imdbVotes = ""
                    End Try
                End If

                If sCLI.Images Then
                    pShow = SetStatus("Searching for Images...", pShow.cTop, 4, False, True)
                    If Einst.Image_TVShowFanart Then tvdb_DownloadImage(drGetValue(drSerie, "fanart"), TV_Serie.Folder, "fanart")
                    If Einst.Image_TVShowPoster Then tvdb_DownloadImage(drGetValue(drSerie, "poster"), TV_Serie.Folder, "poster")
                    If Einst.Image_TVShowBanner Then tvdb_DownloadImage(drGetValue(drSerie, "banner"), TV_Serie.Folder, "banner")

                    ' The image downloads print lines, so the status row is moved below them.
                    pShow.cTop = Console.CursorTop

                    If sCLI.Images Or sCLI.RefreshImages Or FanartExist(IO.Path.GetDirectoryName(TV_Serie.Folder)) = False Then
                        pShow = SetStatus("Searching on Fanart.tv...", pShow.cTop, 4, False, True)
                        GetFanart_Series(SE.idTVDB, TV_Serie.Folder, strLang)
                    End If
                End If
                pShow.cTop = Console.CursorTop
            Next
            ' The show NFO gets the full header because setHeader defaults to True.
            Schreibe_NFO(strNFOname, Erzeuge_NFO(SE, True, useIMDB))
        End If

        If dsCheck(DsSerie, "Episode", "", False) Then
            pShow = SetStatus("Reading Episodes...", pShow.cTop, 3, False, True)
            ' Only .mkv files are searched, recursively through the season subfolders, and they
            ' are sorted so that progress follows path order.
            Dim arrstrFN() As String = IO.Directory.GetFiles(TV_Serie.Folder, "*.mkv", IO.SearchOption.AllDirectories)
            Array.Sort(arrstrFN)
            WalkINT = 1
            For Each strFN As String In arrstrFN
                ' Same scale as the overall bar: 30 / file count * position.
                SetStatus("TV-Show percentage: ", 4, 1, 30, 30 / arrstrFN.Count * WalkINT, False, False)
                WalkINT += 1
                ' The NFO sits beside the video with the same base name: "Show S01E02.mkv" becomes
                ' "Show S01E02.nfo".
                strNFOname = IO.Path.Combine(IO.Path.GetDirectoryName(strFN), IO.Path.GetFileNameWithoutExtension(strFN) & ".nfo")

                Dim strFileName As String = IO.Path.GetFileNameWithoutExtension(strFN)
                Dim m As System.Text.RegularExpressions.Match = Nothing
                ' S\d[0-9]+ needs at least two digits, so "S1E2" never matches while "S01E02"
                ' does. The alternatives are tried left to right: "S01E02E03" first, then
                ' "S01E02-E03" with any single separator, then plain "S01E02", so double-episode
                ' tags are captured whole.
                m = System.Text.RegularExpressions.Regex.Match(strFileName, "S\d[0-9]+E\d[0-9]+(E\d[0-9]+)|S\d[0-9]+E\d[0-9]+(.E\d[0-9]+)|S\d[0-9]+E\d[0-9]+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' The file must carry a tag and either lack an NFO or have overwrite or rename
                ' switched on. The inner test restricts NFO writing to a missing file or overwrite
                ' mode, so a rename-only run goes straight to Rename.
                If (IO.File.Exists(strNFOname) = False Or sCLI.OverWriteNFO Or sCLI.RenameFiles) AndAlso m.Success Then
                    If IO.File.Exists(strNFOname) = False Or sCLI.OverWriteNFO Then
                        Dim strTag As String = m.Groups(0).Value
                        ' Takes the digits after S, for example "01" from "S01E02E03"; CInt later
                        ' makes "01" equal to 1.
                        Dim strSeason As String = System.Text.RegularExpressions.Regex.Match(strTag, "S\d[0-9]+", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(0).Value.Substring(1)
                        ' Starts the working text at the season marker, so the E matches below see
                        ' only this tag.
                        Dim strWork As String = strTag.Substring(strTag.ToUpper.IndexOf("S" & strSeason))

                        ' Each E match is one episode: "S01E02E03" yields E02, then E03 through
                        ' NextMatch.
                        m = System.Text.RegularExpressions.Regex.Match(strWork, "E\d[0-9]+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        ' One header serves the whole file, and episodes are appended without
                        ' their own header, so a double episode gives one declaration followed by
                        ' two <episodedetails> elements.
                        Dim strNFO As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf _
                                            & "<!-- erstellt am " & Now.ToString & " von " & My.Application.Info.Title & " -->" & vbCrLf
                        Dim strEpisode As String
                        While m.Success
                            strEpisode = m.Value.Substring(1)
                            ' Scans every Episode row, comparing numbers rather than text; the
                            ' first match wins, and a tag with no matching row adds nothing.
                            For Each drEpisode As DataRow In DsSerie.Tables("Episode").Rows
                                If CInt(strSeason) = CInt(drGetValue(drEpisode, "SeasonNumber")) AndAlso CInt(strEpisode) = CInt(drGetValue(drEpisode, "EpisodeNumber")) Then
                                    pShow = SetStatus("Working on Season " & strSeason & " Episode " & strEpisode & "...", pShow.cTop, 4, False, True)
                                    Dim Episode As New cSeason_Episode
                                    Episode.ShowTitel = SE.Titel
                                    Episode.Titel = drGetValue(drEpisode, "EpisodeName")
                                    Episode.Rating = drGetValue(drEpisode, "Rating")
                                    Episode.Votes = drGetValue(drEpisode, "RatingCount")
                                    Episode.Season = CInt(drGetValue(drEpisode, "SeasonNumber"))
                                    Episode.Episode = CInt(drGetValue(drEpisode, "EpisodeNumber"))
                                    Episode.idIMDB = drGetValue(drEpisode, "IMDB_ID")
                                    Episode.idTVDB = SE.idTVDB
                                    Episode.idTVDB_Season = drGetValue(drEpisode, "id")
                                    Episode.Beschreibung = drGetValue(drEpisode, "Overview")
                                    Episode.Erstaustrahlung = drGetValue(drEpisode, "FirstAired")
                                    Episode.Produktion_Studio = SE.Produktion_Studio
                                    If IsDate(drGetValue(drEpisode, "FirstAired")) Then Episode.Jahr = CDate(drGetValue(drEpisode, "FirstAired")).Year
                                    ' Defaults that are replaced from an existing NFO, so
                                    ' overwriting keeps the play count and watched state.
                                    Episode.PlayCount = "0"
                                    Episode.Watched = "False"
                                    If IO.File.Exists(strNFOname) Then
                                        Dim ds As DataSet = xml2ds(My.Computer.FileSystem.ReadAllText(strNFOname))
                                        ' Row 0 is read, so both episodes of a double episode take
                                        ' their values from the first element of the old file.
                                        Episode.PlayCount = dsGetValue(ds, "episodedetails", "PlayCount", 0)
                                        Episode.Watched = dsGetValue(ds, "episodedetails", "Watched", 0)
                                    End If

                                    Episode.Actor = listCast

                                    If useIMDB Then
                                        Dim ds As DataSet = xml2ds(JSon2XML(WebRequest("http://www.omdbapi.com/?i=" & Episode.idIMDB)))
                                        Try
                                            Episode.imdbRating = dsGetValue(ds, "objects", "imdbRating", 0)
                                            Episode.imdbVotes = dsGetValue(ds, "objects", "imdbVotes", 0).Replace(",", "")
                                        Catch ex As Exception
                                            Episode.imdbRating = ""
                                            Episode.imdbVotes = ""
                                        End Try
                                    End If

                                    strNFO &= Erzeuge_NFO(Episode, False, useIMDB, False)
                                    ' The thumbnail is saved beside the video under its base name
                                    ' plus the image's extension; a .jpg path gives "Show
                                    ' S01E02.jpg".
                                    If sCLI.Images AndAlso Einst.Image_TVShowEpisode Then tvdb_DownloadImage(drGetValue(drEpisode, "filename"), IO.Path.GetDirectoryName(strFN), IO.Path.GetFileNameWithoutExtension(strFN))
                                    pShow.cTop = Console.CursorTop
                                    Exit For
                                End If
                            Next
                            m = m.NextMatch
                        End While
                        ' Written even if no episode row matched, in which case the file holds
                        ' only the header and comment.
                        Schreibe_NFO(strNFOname, strNFO)
                    End If
                    ' Reached by every tagged file that passed the outer test, including
                    ' rename-only runs where the NFO already existed.
                    Rename(strFN, Einst.Rename_TVShow)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the NFO text by concatenation; isSeason chooses between a &lt;tvshow&gt; and an
    ''' &lt;episodedetails&gt; root, and SortTitle or ShowTitle is written for one kind only.
    ''' </summary>
    Private Function Erzeuge_NFO(ByVal SE As cSeason_Episode, ByVal isSeason As Boolean, ByVal useIMDBRating As Boolean, Optional ByVal setHeader As Boolean = True) As String
        ' IMDb values are used only when both are non-empty; otherwise the TVDB Rating and Votes
        ' are written.
        If SE.imdbRating = "" Or SE.imdbVotes = "" Then useIMDBRating = False

        Dim nfo As String = ""
        If setHeader Then nfo &= "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf _
                                            & "<!-- erstellt am " & Now.ToString & " von " & My.Application.Info.Title & " -->" & vbCrLf

        If isSeason Then nfo &= "<tvshow>" & vbCrLf Else nfo &= "<episodedetails>" & vbCrLf
        nfo &= SetXML(2, "Title", SE.Titel, False)
        If isSeason Then nfo &= SetXML(2, "SortTitle", SE.Titel, False)
        If isSeason = False Then nfo &= SetXML(2, "ShowTitle", SE.ShowTitel, False)
        nfo &= SetXML(2, "Year", SE.Jahr.ToString, False)
        If useIMDBRating Then
            nfo &= SetXML(2, "Rating", SE.imdbRating, False)
            nfo &= SetXML(2, "Votes", SE.imdbVotes, False)
        Else
            nfo &= SetXML(2, "Rating", SE.Rating, False)
            nfo &= SetXML(2, "Votes", SE.Votes, False)
        End If

        ' Season, Episode and UniqueID are written for shows as well; for a show they hold
        ' whatever SE has by default.
        nfo &= SetXML(2, "Season", SE.Season.ToString, False)
        nfo &= SetXML(2, "Episode", SE.Episode.ToString, False)
        nfo &= SetXML(2, "UniqueID", SE.idTVDB_Season, False)
        nfo &= SetXML(2, "Plot", SE.Beschreibung, False)
        nfo &= SetXML(2, "MPAA", SE.FSK, False)
        nfo &= SetXML(2, "ID", SE.idTVDB, False)
        nfo &= SetXML(2, "Genre", SE.Genres, True)
        nfo &= SetXML(2, "Premiered", SE.Erstaustrahlung, False)
        nfo &= SetXML(2, "Status", SE.Status, False)
        nfo &= SetXML(2, "Studio", SE.Produktion_Studio, False)
        nfo &= SetXML(2, "PlayCount", SE.PlayCount, False)
        nfo &= SetXML(2, "Watched", SE.Watched, False)

        Dim cc As cCast
        ' Every cast member is repeated in each NFO, so a double episode lists the cast twice.
        For Each cc In SE.Actor
            nfo &= "  <actor>" & vbCrLf
            nfo &= SetXML(4, "name", cc.Name, False)
            nfo &= SetXML(4, "role", cc.Character, False)
            nfo &= SetXML(4, "thumb", cc.Profil, False)
            nfo &= "  </actor>" & vbCrLf
        Next
        If isSeason Then nfo &= "</tvshow>" & vbCrLf Else nfo &= "</episodedetails>" & vbCrLf

        Return nfo
    End Function

    ''' <summary>
    ''' An empty path skips the download. The file name is strFile plus the image's extension:
    ''' "fanart/1.jpg" with strFile "fanart" becomes "&lt;folder&gt;\fanart.jpg".
    ''' </summary>
    Private Sub tvdb_DownloadImage(strWeb As String, strPath As String, strFile As String)
        If strWeb = "" Then Exit Sub
        strWeb = "http://thetvdb.com/banners/" & strWeb
        strFile = IO.Path.Combine(strPath, strFile & IO.Path.GetExtension(strWeb))
        ' RefreshImages deletes an existing file to force a new download; otherwise an existing
        ' file is kept.
        If IO.File.Exists(strFile) AndAlso sCLI.RefreshImages Then IO.File.Delete(strFile)
        If IO.File.Exists(strFile) = False Then
            Status("     Downloade " & IO.Path.GetFileNameWithoutExtension(strFile), 0)
            Download(strWeb, strFile)
        End If
    End Sub

    ''' <summary>
    ''' Returns the seriesid of the first result whose SeriesName, or failing that AliasNames,
    ''' scores at least 75 with Vergleichen. Rows are checked in response order.
    ''' </summary>
    Private Function TVDB_GetID(strFilm As String, strLang As String) As String
        ' The name is escaped before substitution, so "Doctor Who" becomes "Doctor%20Who", and the
        ' language code is appended.
        Dim urlRES As String = WebRequest(wr.GetSeries.Replace("$query$", Uri.EscapeDataString(strFilm)) & strLang)
        Dim ds As DataSet = xml2ds(urlRES)
        If dsCheck(ds, "Series", "", True) Then
            Dim serie As DataRow
            For Each serie In ds.Tables("Series").Rows
                If dsCheck(ds, "Series", "SeriesName", False) AndAlso Vergleichen(serie.Item("SeriesName").ToString, strFilm) >= 75 Then
                    Return serie.Item("seriesid").ToString
                End If
                If dsCheck(ds, "Series", "AliasNames", False) AndAlso Vergleichen(serie.Item("AliasNames").ToString, strFilm) >= 75 Then
                    Return serie.Item("seriesid").ToString
                End If
            Next
        End If
        ' Returns "0" rather than an empty string so that the caller's CInt yields 0, which means
        ' not found.
        Return "0"
    End Function

End Module
