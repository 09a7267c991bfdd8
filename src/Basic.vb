' Holds three groups of helpers: an exception logger, an HTTP GET helper and a 64-bit movie file
' hash. Both error entry points pass the exception to one private formatter, so an
' unhandled-exception event and a caught exception written by hand give the same kind of entry,
' appended to a log file in the program's directory. The HTTP helper sends a GET with an API key
' header and returns the whole response body as a string. The hash adds the file length to the
' 64-bit sums of the first and last 64 KiB, using a wrapping add so no overflow is raised, and
' returns the result as eight bytes with the most significant byte first.
Option Explicit On
Imports System.Text.RegularExpressions
Imports nfo4MP.mMain

''' <summary>
''' Formats an exception into a plain-text entry and appends it to a log file next to the program.
''' </summary>
Module mError
    ''' <summary>
    ''' Its parameter list matches the AppDomain UnhandledException event, so it can be attached
    ''' directly as that event's handler.
    ''' </summary>
    Public Sub Fehlerbehandlung(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        ' ExceptionObject is typed as Object, and DirectCast throws InvalidCastException if the
        ' thrown object is not an Exception.
        Fehlerbehandlung_Msg(DirectCast(e.ExceptionObject, Exception))
    End Sub
    ''' <summary>
    ''' Entry point for exceptions that were caught in a Try block; it writes the same entry as the
    ''' event handler.
    ''' </summary>
    Public Sub Fehlerbehandlung_ex(ByVal ex As Exception)
        Fehlerbehandlung_Msg(ex)
    End Sub
    Private Sub Fehlerbehandlung_Msg(ByVal ex As Exception)
        ' Passing True asks the stack trace to collect file names and line numbers, which are only
        ' present when debug symbols are available.
        Dim st As New StackTrace(ex, True)
        ' Frame 0 is the innermost frame of the exception's trace, where the exception was raised,
        ' so the line number reported below points there.
        Dim sf As StackFrame = st.GetFrame(0)
        Dim user As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
        ' Removes the domain or machine prefix from the account name, so "DOMAIN\name" becomes
        ' "name". When there is no backslash, IndexOf returns -1, the start index becomes 0 and
        ' the whole name is kept.
        Dim strUser As String = user.Identity.Name.Substring(user.Identity.Name.IndexOf("\") + 1)
        ' The entry has a local long date and time, computer and user, the exception details, the
        ' full stack trace and the line of frame 0. That line number is 0 when no symbol
        ' information was found. Each entry ends with a row of 80 dashes and a blank line, so
        ' consecutive entries stay visually separated in the appended file.
        Dim strMessage As String = Now.ToLongDateString & ", " & Now.ToLongTimeString & vbCrLf & _
                                       "Computer:   " & My.Computer.Name & "\" & strUser & vbCrLf & _
                                       "Source:     " & ex.Source & vbCrLf & _
                                       "TargetSite: " & ex.TargetSite.ToString & vbCrLf & _
                                       "Message:    " & ex.Message & vbCrLf & _
                                       "StackTrace: " & vbCrLf & ex.StackTrace & vbCrLf & _
                                       "ErrorLine:  " & sf.GetFileLineNumber().ToString() & vbCrLf & _
                                       StrDup(80, "-") & vbCrLf & vbCrLf
        ' The third argument True appends to the file instead of overwriting it, and WriteAllText
        ' creates the file on first use.
        My.Computer.FileSystem.WriteAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, "Fehlerprotokoll.log"), strMessage, True)
    End Sub
End Module

#If False Then ' mGrab_CDUniverse wird nirgends aufgerufen und bleibt außerhalb des Builds.
Module mGrab_CDUniverse
    Dim strNFO_File As String
    Private wr As New cls_CDUniverse
    Private datStart As Date = Now
    Private pMovie As New sPercent
    Public Sub GetAdult(strDir As String)
        Dim pMovie As New sPercent
        SetStatus("Searching for files... ", 1, 0)
        Dim colMovies() As String = IO.Directory.GetFiles(strDir, "*" & sCLI.Extension, IO.SearchOption.AllDirectories)
        Array.Sort(colMovies)
        SetStatus(colMovies.Count.ToString & " files found", 1, 23)
        Dim intMovieC As Integer = 1
        mGrab_CDUniverse.pMovie.cTop = intStatus_List_Min
        For Each strFile As String In colMovies
            SetStatus("Overall percentage: ", 3, 1, 30, CInt(30 / colMovies.Count * intMovieC), False, False)
            LeseFilminfos(strFile)
            intMovieC += 1
            mRename.Rename(strFile, Einst.Rename_Movie)
        Next
    End Sub
    Private Sub LeseFilminfos(strFile As String)
        Dim strMovieName As String = IO.Path.GetFileNameWithoutExtension(strFile)
        Dim Zeit As Integer = CInt(DateDiff(DateInterval.Second, datStart, Now))
        strNFO_File = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), Einst.File_NFO.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
        Dim Movie As New cMovie
        If cduniverse_Abfrage_durchführen(strFile) Then
            pMovie = SetStatus("Get Infos: " & strMovieName, pMovie.cTop, 1, False, True)
            If IO.File.Exists(strNFO_File) Then
                Dim xml As System.Data.DataSet = xml2ds(My.Computer.FileSystem.ReadAllText(strNFO_File))
                If dsGetValue(xml, "movie", "id", 0) <> "" Then
                    Movie = cduniverse_GetMovieInfos(dsGetValue(xml, "movie", "id", 0), dsGetValue(xml, "movie", "title", 0))
                Else
                    Movie = cduniverse_FindMovie(strMovieName)
                End If
            Else
                Movie = cduniverse_FindMovie(strMovieName)
            End If
            If Movie.idCDUniverse <> "" Then
                ' Bilder herunterladen
                If CBool(sCLI.Images) Then
                    pMovie = SetStatus("Searching for Images...", pMovie.cTop, 2, False, True)
                    Movie.Images.File_Fanart = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), Einst.File_Backdrop.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_Poster = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), Einst.File_Cover.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_MovieSet_Fanart = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), Einst.File_MovieSet_Fanart.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
                    Movie.Images.File_MovieSet_Poster = IO.Path.Combine(IO.Path.GetDirectoryName(strFile), Einst.File_MovieSet_Poster.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
                    If Einst.Image_MovieBackdrop = True Then DownloadImage(Movie.Images.Web_Fanart, Movie.Images.File_Fanart)
                    If Einst.Image_MovieCover = True Then DownloadImage(Movie.Images.Web_Poster, Movie.Images.File_Poster)
                    If Einst.Image_MovieSet_Fanart = True Then DownloadImage(Movie.Images.Web_MovieSet_Fanart, Movie.Images.File_MovieSet_Fanart)
                    If Einst.Image_MovieSet_Poster = True Then DownloadImage(Movie.Images.Web_MovieSet_Poster, Movie.Images.File_MovieSet_Poster)

                    If CBool(sCLI.Images) Or CBool(sCLI.RefreshImages) Or Not FanartExist(IO.Path.GetDirectoryName(strFile)) Then
                        pMovie.cTop = Console.CursorTop
                        pMovie = SetStatus("Searching on Fanart.tv...", pMovie.cTop, 2, False, True)
                    End If

                End If
                ' Infos in das NFO schreiben
                If Not IO.File.Exists(strNFO_File) Or CBool(sCLI.OverWriteNFO) Then
                    pMovie.cTop = Console.CursorTop
                    pMovie = SetStatus("Collect Infos from File", pMovie.cTop, 2, False, True)
                    Movie.MediaInfo = GetMediaInfo(strFile)
                    pMovie = SetStatus("Writing nfo-File", pMovie.cTop, 2, False, True)
                    Schreibe_NFO(strNFO_File, Create_NFO(Movie))
                End If

            End If
        End If
        pMovie.cTop = Console.CursorTop
    End Sub

    Private Function cduniverse_FindMovie(strFilm As String) As cMovie
        Dim Movie As cMovie = SplitMovieName(strFilm)
        GetFromBrowser(wr.AllowAdult)
        Dim BrowserText As String
        BrowserText = GetFromBrowser(wr.FindMovies.Replace("$query$", Movie.url_FindString))
        Dim strListAll As String = GetPart(BrowserText, " id=""superchunky"">", "Search Harder for More Matches")
        Dim arrListResults() As String = strListAll.Replace("/productinfo.asp?pid", "|").Split("|"c)
        Dim searchResult As String
        Dim strLinkID As String = ""
        Dim ListTitel As String = ""
        For Each searchResult In arrListResults
            If searchResult.ToLower.IndexOf(".jpg"" alt=""") > -1 Then
                strLinkID = searchResult.Substring(1, searchResult.IndexOf("&") - 1)
                ListTitel = GetPart(searchResult, ".jpg"" alt=""", """")
                Dim Dist As Double = Vergleichen(Movie.Titel, ListTitel)
                If Dist >= 75 Then
                    Movie = cduniverse_GetMovieInfos(strLinkID, ListTitel)
                    Exit For
                End If
            End If
        Next
        Return Movie
    End Function

    Private Function GetPart(strText As String, strStart As String, strEnd As String) As String
        ' Gibt einen Textabschnitt anhand von Start- und Endbegriff zurück
        Dim strValue As String = ""
        Dim intPos As Integer = strText.ToLower.IndexOf(strStart.ToLower)
        If intPos > -1 Then
            strValue = strText.Substring(intPos + strStart.Length)
            Dim intEnd As Integer = strValue.ToLower.IndexOf(strEnd.ToLower)
            If intEnd > -1 Then strValue = strValue.Substring(0, intEnd)
        End If
        strValue = System.Text.RegularExpressions.Regex.Replace(strValue, " {2,}", " ")
        Return strValue
    End Function

    Private Function cduniverse_GetMovieInfos(ID As String, strTitel As String) As cMovie
        Dim Movie As New cMovie
        GetFromBrowser(wr.AllowAdult)
        Dim BrowserText As String
        BrowserText = GetFromBrowser(wr.FindMovie.Replace("$id$", ID))

        strTitel = System.Text.RegularExpressions.Regex.Replace(strTitel, " {2,}", " ")

        Movie.idCDUniverse = ID
        Movie.Titel = strTitel
        Movie.Original_Titel = Movie.Titel
        Movie.FSK = "18"
        Movie.Genres = "Adult"

        Dim strDatum As String = GetPart(BrowserText, "Release Date</td><td>", "<").Trim
        strDatum = FindDate(strDatum)
        If IsDate(strDatum) Then
            Movie.Jahr = CDate(strDatum).Year
            Movie.Veröffentlicht = CDate(strDatum).ToString("yyyy-MM-dd")
        End If
        ' Production Studios
        Movie.Produktion_Studio = GetPart(GetPart(BrowserText, "Studio</td><td>", "</td>"), ">", "<")

        Movie.Beschreibung = GetPart(BrowserText, String.Concat("<span itemprop=""description"">"), "</span>")
        If Movie.Beschreibung.Length >= strTitel.Length Then
            Movie.Beschreibung = Movie.Beschreibung.Substring(strTitel.Length).Trim()
        End If
        ' Poster 
        Movie.Images.Web_Poster = GetPart(BrowserText, "<a onmouseover=""UpdateLinkForJS(this, '", "'")

        Movie.Crew.Clear()
        Dim Cast As New cCrew
        Cast.Job = "Directing"
        Cast.Name = GetPart(GetPart(BrowserText, "Director</td><td>", "</td>"), ">", "<")
        Movie.Crew.Add(Cast)

        Movie.Cast.Clear()
        Dim strDarsteller As String = StripTags(GetPart(BrowserText, "Starring</td><td>", "</td>"))
        ' Splitten
        Dim arrCast() As String = strDarsteller.Replace(", ", "|").Split("|"c)
        Dim Darsteller As String
        For Each Darsteller In arrCast
            Dim oCast As New cCast
            oCast.Name = Darsteller
            oCast.Character = Darsteller
            Movie.Cast.Add(oCast)
        Next

        Return Movie
    End Function

    Private Function Create_NFO(Movie As cMovie) As String
        Dim strNFO As String = ""

        strNFO &= "<movie>" & vbCrLf
        strNFO &= SetXML(2, "id", Movie.idCDUniverse, False)
        strNFO &= SetXML(2, "cduniverseId", Movie.idCDUniverse, False)

        strNFO &= SetXML(2, "title", Movie.Titel, False)
        strNFO &= SetXML(2, "originaltitle", Movie.Original_Titel, False)
        strNFO &= SetXML(2, "sorttitle", Movie.Sorttitle, False)
        strNFO &= SetXML(2, "set", Movie.Collection, False)
        strNFO &= SetXML(2, "year", Movie.Jahr.ToString, False)
        strNFO &= SetXML(2, "premiered", Movie.Veröffentlicht, False)
        strNFO &= SetXML(2, "plot", Movie.Beschreibung, False)
        strNFO &= SetXML(2, "tagline", Movie.Tagline, False)
        strNFO &= SetXML(2, "mpaa", Movie.FSK, False)
        strNFO &= SetXML(2, "certification", "Germany:" & Movie.FSK, False)
        If CBool(sCLI.IMDB) Then
            strNFO &= SetXML(2, "rating", Movie.imdbRating, False)
            strNFO &= SetXML(2, "votes", Movie.imdbVotes, False)
        Else
            strNFO &= SetXML(2, "rating", Movie.tmdbRating, False)
            strNFO &= SetXML(2, "votes", Movie.tmdbVotes, False)
        End If

        ' Produktionsland
        strNFO &= Split4XML("country", Movie.Produktion_Land)
        ' Produktionsstudio
        strNFO &= Split4XML("studio", Movie.Produktion_Studio)
        strNFO &= Split4XML("genre", Movie.Genres)

        Dim Crew As cCrew
        For Each Crew In Movie.Crew
            If Crew.Job = "Directing" Then strNFO &= SetXML(2, "director", Crew.Name, False)
            strNFO &= SetXML(2, "credits", Crew.Name, False)
        Next

        Dim Cast As cCast
        For Each Cast In Movie.Cast
            strNFO &= "  <actor>" & vbCrLf
            strNFO &= SetXML(4, "name", Cast.Name, False)
            strNFO &= SetXML(4, "role", Cast.Character, False)
            strNFO &= SetXML(4, "thumb", Cast.Profil, False)
            strNFO &= "  </actor>" & vbCrLf
        Next

        strNFO &= "</movie>"

        Return strNFO
    End Function

    Private Function cduniverse_Abfrage_durchführen(strFile As String) As Boolean
        Dim Filmverzeichnis As String = IO.Path.GetDirectoryName(strFile)
        cduniverse_Abfrage_durchführen = True
        If IO.File.Exists(IO.Path.Combine(Filmverzeichnis, Einst.File_Backdrop.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))) Then cduniverse_Abfrage_durchführen = False
        If IO.File.Exists(IO.Path.Combine(Filmverzeichnis, Einst.File_Cover.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))) Then cduniverse_Abfrage_durchführen = False
        If IO.File.Exists(strNFO_File) Then cduniverse_Abfrage_durchführen = False
        If FanartExist(Filmverzeichnis) Then cduniverse_Abfrage_durchführen = False
        If CBool(sCLI.RefreshImages) Then cduniverse_Abfrage_durchführen = True
        If CBool(sCLI.OverWriteNFO) Then cduniverse_Abfrage_durchführen = True
        If CBool(sCLI.Images) Then cduniverse_Abfrage_durchführen = True
    End Function

    Private Function SplitMovieName(strFilm As String) As cMovie
        Dim Movie As New cMovie
        ' Text in Klammern entfernen
        strFilm = RemoveParts(strFilm, "[", "]")
        Movie.Jahr = 0
        Movie.Titel = strFilm
        If strFilm.EndsWith(")") Then
            If strFilm.LastIndexOf("(") + 6 = strFilm.Length Then
                If IsNumeric(strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4)) Then Movie.Jahr = CInt(strFilm.Substring(strFilm.LastIndexOf("(") + 1, 4))
                If Movie.Jahr > 0 Then
                    Movie.Titel = strFilm.Substring(0, strFilm.LastIndexOf("(")).Trim
                Else
                    Movie.Jahr = 0
                End If
            End If
        End If
        Movie.Titel = RemoveParts(Movie.Titel, "(", ")")
        Movie.url_FindString = System.Web.HttpUtility.UrlEncode(Movie.Titel)
        Return Movie
    End Function

    Private Function RemoveParts(strContent As String, _
                               strStart As String, _
                               strEnde As String) As String
        ' Teile zwischen den beiden Parametern entfernen
        Dim strText As String = strContent
        Dim intPos As Integer = -1
        Do
            intPos = strText.IndexOf(" " & strStart)
            If intPos = -1 Then Exit Do
            Dim intEnd As Integer = strText.IndexOf(strEnde, intPos)
            If intEnd = -1 Then Exit Do
            strText = (strText.Substring(0, intPos) & strText.Substring(intEnd + 1)).Trim
        Loop
        Return strText
    End Function

End Module
#End If

''' <summary>
''' Sends authenticated GET requests to an endpoint that comes from the wr object.
''' </summary>
Module mGrab_ChapterDB
    Private wr As New cls_ChapterDB
    Public Sub GetChapter()
        Dim strURL As String = wr.FindChapters.Replace("$title$", "?avatar")
        HTTPrequest_Handler(strURL)
    End Sub

    ''' <summary>
    ''' Returns the response body as one string. Errors are not caught here: Create throws for a
    ''' malformed URL, and GetResponse throws a WebException for a failed connection or an error
    ''' status code.
    ''' </summary>
    Private Function HTTPrequest_Handler(strURL As String) As String
        ' This will contain the strResponse we get back from the server.
        Dim strResponse As String = ""
        Dim objRequest As System.Net.HttpWebRequest
        Dim objResponse As System.Net.HttpWebResponse
        ' Both have barely useful default constructors we will not use.
        objRequest = DirectCast(System.Net.HttpWebRequest.Create(strURL), System.Net.HttpWebRequest)

        ' GET is also the default method, and it is stated here explicitly.
        objRequest.Method = "GET"
        ' The key travels in a custom "ApiKey" request header, not in the query string.
        objRequest.Headers.Add("ApiKey", wr.API_Key)

        ' Here we actually submit the request to the server.
        objResponse = DirectCast(objRequest.GetResponse(), System.Net.HttpWebResponse)

        ' This gets what was received back by the server (if anything was returned).
        Dim objResponseStream As IO.Stream = objResponse.GetResponseStream
        ' This takes the raw stream data (in bytes) and converts it to a string.
        Dim objResponseStreamReader As New IO.StreamReader(objResponseStream)
        ' ReadToEnd consumes the whole stream on the first pass, so the loop body runs at most
        ' once. When Peek finds nothing to read, the empty string set above is returned.
        While objResponseStreamReader.Peek >= 0
            strResponse = objResponseStreamReader.ReadToEnd
        End While
        ' Closing the response also releases its stream, so the reader needs no separate disposal.
        objResponse.Close()

        'Return the resulting XML as a string to the procedure that asked for it.
        Return strResponse
    End Function
End Module

''' <summary>
''' Computes the 64-bit hash used by OpenSubtitles to identify a video file by its length and its
''' first and last 64 KiB.
''' </summary>
Module mGrab_OpenSubtitles
    ''' <summary>
    ''' Public entry point: it opens the file read-only, and the Using block releases the handle
    ''' even if hashing throws.
    ''' </summary>
    Public Function ComputeMovieHash(ByVal filename As String) As Byte()
        Using input As System.IO.Stream = System.IO.File.OpenRead(filename)
            Return ComputeMovieHash(input)
        End Using
    End Function

    ''' <summary>
    ''' The hash starts from the file length in bytes. The first 65536 bytes and then the last 65536
    ''' bytes are read as 8-byte integers and each one is added with wraparound.
    ''' </summary>
    Private Function ComputeMovieHash(ByVal input As System.IO.Stream) As Byte()
        Dim lhash, streamsize As Long


        streamsize = input.Length()
        lhash = streamsize

        Dim i As Long = 0
        ' Marshal.SizeOf(Long) is 8, so the buffer holds exactly one 64-bit word. The loop limit
        ' 65536 / 8 evaluates to 8192 words per block.
        Dim buffer As Byte() = New Byte(System.Runtime.InteropServices.Marshal.SizeOf(GetType(Long)) - 1) {}
        ' A pass stops after 8192 words or when Read returns 0 at end of stream. BitConverter
        ' decodes each word in the platform's byte order.
        While (i < 65536 / System.Runtime.InteropServices.Marshal.SizeOf(GetType(Long))) AndAlso (input.Read(buffer, 0, System.Runtime.InteropServices.Marshal.SizeOf(GetType(Long))) > 0)
            i += 1
            lhash = AddWrapped(lhash, System.BitConverter.ToInt64(buffer, 0))
        End While

        ' Moves to 64 KiB before the end. For a file shorter than that, Max clamps the position to
        ' 0 and the same bytes are summed a second time. For example, a 1000-byte file contributes
        ' its 125 words twice. Files between 64 KiB and 128 KiB have overlapping head and tail
        ' blocks.
        input.Position = System.Math.Max(0, streamsize - 65536)
        i = 0
        While (i < 65536 / System.Runtime.InteropServices.Marshal.SizeOf(GetType(Long))) AndAlso (input.Read(buffer, 0, System.Runtime.InteropServices.Marshal.SizeOf(GetType(Long))) > 0)
            i += 1
            lhash = AddWrapped(lhash, System.BitConverter.ToInt64(buffer, 0))
        End While

        ' Closes the stream passed in. The filename overload's Using block disposes it again
        ' afterwards, which a closed stream accepts.
        input.Close()
        ' GetBytes returns the platform's byte order, which is least significant byte first on
        ' little-endian machines. Reversing the array puts the most significant byte first, so
        ' writing the bytes in order as hex gives the usual hexadecimal form of the 64-bit number.
        Dim result As Byte() = System.BitConverter.GetBytes(lhash)
        Array.Reverse(result)
        Return result
    End Function

    ''' <summary>
    ''' Adds two Longs modulo 2^64. A plain Long addition in Visual Basic raises OverflowException
    ''' on overflow unless overflow checks are turned off, so this method adds the two 32-bit halves
    ''' separately in ULong.
    ''' </summary>
    Private Function AddWrapped(ByVal value1 As Long, ByVal value2 As Long) As Long
        ' Adds the two low 32-bit halves. The sum fits in 33 bits, so bit 32 holds the carry.
        Dim lo As ULong = CULng(value1 And &HFFFFFFFFL) + CULng(value2 And &HFFFFFFFFL)
        ' The arithmetic shift sign-extends negative values, but the mask keeps only the original
        ' upper 32 bits. Adding lo >> 32 carries the overflow from the low half into the high
        ' half.
        Dim hi As ULong = CULng((value1 >> 32) And &HFFFFFFFFL) + CULng((value2 >> 32) And &HFFFFFFFFL) + (lo >> 32)
        ' Masking hi discards any carry past bit 63, which gives the wraparound. For example, -1 +
        ' 1 gives lo = &H100000000 and hi = &HFFFFFFFF + 0 + 1 = &H100000000. Masking leaves both
        ' halves 0, so the sum is 0.
        Dim sum As ULong = ((hi And &HFFFFFFFFUL) << 32) Or (lo And &HFFFFFFFFUL)
        ' Converting through bytes reinterprets the ULong bits as a Long. CLng would throw for any
        ' sum above Long.MaxValue, so the byte conversion is used instead.
        Return System.BitConverter.ToInt64(System.BitConverter.GetBytes(sum), 0)
    End Function

    Private Function ToHexadecimal(ByVal bytes As Byte()) As String
        Dim hexBuilder As New System.Text.StringBuilder()
        For i As Integer = 0 To bytes.Length - 1
            hexBuilder.Append(bytes(i).ToString("x2"))
        Next
        Return hexBuilder.ToString()
    End Function

End Module
