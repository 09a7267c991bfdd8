' Drives the program: Main reads the command-line switches into sCLI, fills defaults, loads
' settings into Einst from the INI file, then hands the folder to the movie or series grabber or
' prints help. The other routines are helpers shared with those grabbers: downloads into temp or
' image files, nfo text built from XML element lines, JSON and XML turned into DataSets with
' lookups that return empty text on misses, positioned console status output, word-based title
' similarity and INI access. sCLI and Einst are module-wide state, so they must be set before any
' download or nfo write, whose behavior depends on the Images, RefreshImages and OverWriteNFO
' switches.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Module mMain

    ''' <summary>
    ''' Shared switch values; Main fills them before dispatch, and DownloadImage and Schreibe_NFO
    ''' read them during the scan.
    ''' </summary>
    Public sCLI As New structCLI

    ''' <summary>
    ''' Read once when the module initializes; GetCLI scans it for each switch.
    ''' </summary>
    Private cli As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

    ''' <summary>
    ''' Carries cursor position, text and progress-bar counts between SetStatus and SetStatusLine;
    ''' the returned copy tells the caller where output stopped.
    ''' </summary>
    Public Structure sPercent
        Dim cLeft As Integer
        Dim cTop As Integer
        Dim cText As String
        Dim cPercentMax As Integer
        Dim cPercentValue As Integer
    End Structure

    ''' <summary>
    ''' Stellt alle möglichen Schalter des Programms als Strings zur Verfügung.
    ''' </summary>
    Public Structure structCLI
        ''' <summary>
        ''' [tmdb|tvdb] tmdb = The Movie Database; tvdb = The TV Database
        ''' </summary>
        Dim Type As String
        ''' <summary>
        ''' [Ordner] Der Ordner in welchem die Filme bzw. Serien gescannt werden.
        ''' </summary>
        Dim Folder As String
        ''' <summary>
        ''' [true|false] Überschreibt eine ggf. bereits vorhandene .nfo-Datei
        ''' </summary>
        Dim OverWriteNFO As String
        ''' <summary>
        ''' All switches are held as text. Main replaces missing ones with "False" (Extension with
        ''' ".mkv"), and they are converted to Boolean where they are tested.
        ''' </summary>
        Dim Images As String
        Dim RefreshImages As String
        Dim RenameFiles As String
        Dim Language As String
        Dim IMDB As String
        Dim Extension As String
    End Structure

    ''' <summary>
    ''' Seconds; Download multiplies by 1000 because DownloadFile takes milliseconds.
    ''' </summary>
    Public intTimeout_Sec As Integer = 100
    ''' <summary>
    ''' Settings are read from, and defaults written to, nfo4MP.ini in the program's folder.
    ''' </summary>
    Public strINIFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "nfo4MP.ini")
    Public Einst As New Einstellungen

    ''' <summary>
    ''' Statuszeilen ab denen gemeldet werden soll
    ''' </summary>
    Public intStatus_List_Min As Integer = 6
    ''' <summary>
    ''' Statuszeilen bis denen gemeldet werden soll
    ''' </summary>
    Public intStatus_List_Max As Integer = 20

    Public Sub Main()

        Dim blnNoExit As Boolean = True

        ' Registered before anything else, so exceptions from parsing, settings or the scan all
        ' reach this handler.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf mError.Fehlerbehandlung

        ' A switch that is not given leaves its field Nothing.
        GetCLI("--Type:", sCLI.Type)
        GetCLI("--Folder:", sCLI.Folder)
        GetCLI("--Language:", sCLI.Language)
        GetCLI("--Images:", sCLI.Images)
        GetCLI("--RefreshImages:", sCLI.RefreshImages)
        GetCLI("--OverWriteNFO:", sCLI.OverWriteNFO)
        GetCLI("--RenameFiles:", sCLI.RenameFiles)
        GetCLI("--IMDB:", sCLI.IMDB)
        GetCLI("--Extension:", sCLI.Extension)

        ' In VB, Nothing = "" is True, so a missing switch and one given with an empty value both
        ' get the default.
        If sCLI.OverWriteNFO = "" Then
            sCLI.OverWriteNFO = "False"
        End If

        If sCLI.RefreshImages = "" Then
            sCLI.RefreshImages = "False"
        End If

        If sCLI.RenameFiles = "" Then
            sCLI.RenameFiles = "False"
        End If

        If sCLI.Images = "" Then
            sCLI.Images = "False"
        End If

        If sCLI.IMDB = "" Then
            sCLI.IMDB = "False"
        End If

        If sCLI.Extension = "" Then
            sCLI.Extension = ".mkv"
        End If


        ' Refreshing needs downloads switched on, because DownloadImage exits early when Images is
        ' off.
        If sCLI.RefreshImages = True Then
            sCLI.Images = "True"
        End If

        Status(My.Application.Info.Title & " v" & GetVersion() & ", © 2014 by garsaren.")

        ' Settings must be loaded here, before the Rename_TVShow check below reads Einst.
        Einstellungen_lesen()

        ' Only a missing switch falls back to English; "--Language:" with no value stays an empty
        ' string.
        If IsNothing(sCLI.Language) Then
            sCLI.Language = "en"
        End If

        sCLI.Language = sCLI.Language.ToLower

        If sCLI.RefreshImages = True Then
            sCLI.Images = "True"
        End If

        ' The check runs once, up front, so a bad pattern ends the program before any folder is
        ' scanned; End stops the process at once.
        If sCLI.RenameFiles = True Then
            If Einst.Rename_TVShow.IndexOf("\") > -1 Then
                Status("Der Parameter 'Rename_TVShow' in der Einstellungsdatei darf keinen")
                Status("Backslash (\) beinhalten.")
                End
            End If
        End If

        ' A missing or nonexistent folder skips the scan and leaves blnNoExit True, so the help
        ' text follows.
        If sCLI.Folder <> "" Then
            If Directory.Exists(sCLI.Folder) Then

                ' Type is matched without regard to case. An unknown or missing type leaves
                ' blnNoExit True, so the help text is shown.
                Select Case LCase(sCLI.Type)
                    Case "tmdb"
                        mGrab_TMDB.GetMovies(sCLI.Folder, sCLI.Language)
                        blnNoExit = False
                    Case "tvdb"
                        ' IMDB defaults to "False", so CBool gets a value even when the switch is
                        ' omitted.
                        mGrab_TVDB.GetSeries(sCLI.Folder, sCLI.Language, CBool(sCLI.IMDB))
                        blnNoExit = False
                End Select

            End If
        End If

        If blnNoExit Then
            Status("")
            Status("Dieses Programm erzeugt .nfo-Dateien aus Filmen und TV-Serien. Die Informationen")
            Status("werden über die Webseiten The Movie Database, TheTVDB und IMDB ermittelt.")
            Status("")
            Status("Folgende Parameter sind nötig:")
            Status("--Type:[TMDB|TVDB]  Gibt an welche Webseite zum Auslesen benutzt werden soll.")
            Status("--Folder:           Gibt den Ordner an welcher durchsucht werden soll.")
            Status("--Language:[en]     Hier wird die Sprache hinterlegt in welcher die Infos bei")
            Status("                    TheTVDB ermittelt werden sollen. Standard ist Englisch.")
            Status("                    en - Englisch; de - Deutsch; usw.")
            Status("")
            Status("Folgende Parameter sind nicht nötig (jeweils mit 'true' oder 'false'):")
            Status("--OverWriteNFO:     Überschreibt eine evtl. vorhandene nfo-Datei.")
            Status("--Images:           Bilder (Cover, Backdrop und ClearArts) werden herunter-")
            Status("                    geladen.")
            Status("--RefreshImages:    Alle Bilder werden erneut heruntergeladen.")
            Status("--RenameFiles:      Die Filmdateien werden nach dem in der Konfigurationsdatei")
            Status("                    angegebenen Schema umbenannt.")
            Status("--IMDB:             Bezieht die Bewertung und die Anzahl der Bewertungen von")
            Status("                    der Webseite IMDB.")
            Status("--Extension:[.mkv]  Dateiendung der Filmdateien, welche gesucht werden sollen.")
            Status("")
        End If

    End Sub

    ''' <summary>
    ''' Finds the first argument whose start matches strFind, ignoring case, and stores the trimmed
    ''' rest in strValue; e.g. "--type: TVDB" with "--Type:" gives "TVDB". When nothing matches,
    ''' strValue is left untouched and False is returned.
    ''' </summary>
    Private Function GetCLI(strFind As String, ByRef strValue As String) As Boolean

        Dim blnReturn As Boolean

        For Each str As String In cli
            If str.ToLower.StartsWith(strFind.ToLower) Then
                strValue = str.Substring(strFind.Length).Trim
                blnReturn = True
                Exit For
            End If

        Next

        Return blnReturn

    End Function


    ''' <summary>
    ''' Gibt die Version des Programmes aus
    ''' </summary>
    ''' <param name="withDate">Hängt das Datum an die Version, sofern auf TRUE gesetzt</param>
    ''' <returns>Versionsnummer [major.minor.Tage]</returns>
    Private Function GetVersion(Optional withDate As Boolean = True) As String

        Dim strVersion As String
        Dim strDate As String
        Dim dtDate As Date
        Dim intDays As Long

        ' The build number counts days from a fixed base date; adding it back gives the build
        ' date.
        dtDate = DateAdd(DateInterval.Day, My.Application.Info.Version.Build, CDate("01.01.2000"))
        strDate = Format(dtDate, "dd.MM.yyyy")
        ' Day of the year counted from zero: a build on the year's first day gives 0, one on its
        ' 32nd day gives 31. The result reads major.minor.day, plus the date in brackets when
        ' withDate is True.
        intDays = DateDiff(DateInterval.Day, New Date(dtDate.Year, 1, 1), dtDate)
        strVersion = intDays.ToString
        If withDate Then
            Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & strVersion & " (" & strDate & ")"
        Else
            Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & strVersion
        End If

    End Function

    ''' <summary>
    ''' Downloads into a fresh temp file, reads it as text and deletes it. Because Download swallows
    ''' every error, a failed request shows up as an empty or partial string, never as an exception.
    ''' </summary>
    Public Function WebRequest(strURL As String) As String

        Dim strDown As String
        Dim strReturn As String = ""

        strDown = System.IO.Path.GetTempFileName
        Download(strURL, strDown)

        If File.Exists(strDown) Then
            strReturn = My.Computer.FileSystem.ReadAllText(strDown)
        End If

        File.Delete(strDown)

        Return strReturn

    End Function

    Public Sub Download(strURL As String, strFile As String)

        Try
            ' No credentials, no progress dialog, the timeout in milliseconds, and an existing
            ' target file is overwritten.
            My.Computer.Network.DownloadFile(strURL, strFile, "", "", False, intTimeout_Sec * 1000, True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fetches one image unless the URL is empty or Images is off. An existing file is kept, except
    ''' with RefreshImages, where it is deleted first so the download below replaces it.
    ''' </summary>
    Public Sub DownloadImage(strWeb As String, strFile As String)

        If strWeb = "" Then Exit Sub
        If sCLI.Images = False Then Exit Sub

        If File.Exists(strFile) Then
            If sCLI.RefreshImages Then
                File.Delete(strFile)
            End If
        End If

        If Not File.Exists(strFile) Then
            Status("   Downloading: " & Path.GetFileNameWithoutExtension(strFile))

            Download(strWeb, strFile)
        End If

    End Sub

    ''' <summary>
    ''' Every "|"-separated entry becomes its own element indented by two spaces. Nothing gives
    ''' "".
    ''' </summary>
    Public Function Split4XML(strTree As String, objValues As Object) As String

        Dim strReturn As String = ""

        If IsNothing(objValues) = False Then

            ' Each piece is trimmed and passed through SetXML, which drops empty ones: "Drama |
            ' Action" with tree "Genre" gives two <genre> lines indented by two spaces.
            Dim arrValues = objValues.ToString.Split("|"c)
            For Each strValue In arrValues
                strReturn = strReturn & SetXML(2, strTree, strValue.Trim)
            Next

        End If

        Return strReturn

    End Function

    Public Function JSon2XML(strText As String) As String

        If strText = "" Then Return ""

        ' Wrapping the text as the value of a single objects property gives the XML one root
        ' element, which DeserializeXmlNode needs when the JSON object has several top-level
        ' properties.
        strText = "{objects: " & strText & "}"

        Return JsonConvert.DeserializeXmlNode(strText).InnerXml

    End Function

    ''' <summary>
    ''' Builds one element line: intPos spaces, the lowercased tag, the trimmed HTML-encoded value
    ''' and CRLF. E.g. SetXML(2, "Title", "Tom &amp; Jerry") gives "  &lt;title&gt;Tom &amp;amp;
    ''' Jerry&lt;/title&gt;" plus CRLF. Nothing or whitespace-only values give "", so optional
    ''' fields drop out of the nfo.
    ''' </summary>
    Public Function SetXML(intPos As Integer, strTree As String, strValue As String, Optional bolSplit As Boolean = False) As String

        Dim strReturn As String = ""

        If IsNothing(strValue) Then Return strReturn
        If strValue.Trim = "" Then Return strReturn

        strTree = strTree.ToLower

        ' With bolSplit each "|" piece becomes its own element at the same indent.
        If bolSplit Then
            Dim arrValues As String() = strValue.Split("|"c)
            For Each val As String In arrValues
                If val <> "" Then
                    strReturn = strReturn & Space(intPos) & "<" & strTree & ">" & HttpUtility.HtmlEncode(val.Trim) & "</" & strTree & ">" & vbCrLf
                End If
            Next
        Else
            strReturn = strReturn & Space(intPos) & "<" & strTree & ">" & HttpUtility.HtmlEncode(strValue.Trim) & "</" & strTree & ">" & vbCrLf
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' An existing nfo is left alone unless OverWriteNFO is set; then it is deleted and written
    ''' anew. The text is stored as UTF-16.
    ''' </summary>
    Public Sub Schreibe_NFO(strFile As String, strText As String)

        If File.Exists(strFile) Then
            If sCLI.OverWriteNFO Then
                File.Delete(strFile)
            End If
        End If

        If Not File.Exists(strFile) Then
            My.Computer.FileSystem.WriteAllText(strFile, strText, False, System.Text.Encoding.Unicode)
        End If

    End Sub

    ''' <summary>
    ''' Shortcut with no progress bar, no clearing and no new line.
    ''' </summary>
    Public Function SetStatus(strText As String, iTop As Integer, iLeft As Integer) As sPercent
        Return SetStatus(strText, iTop, iLeft, 0, 0, False, False)
    End Function

    ''' <summary>
    ''' Shortcut with no progress bar.
    ''' </summary>
    Public Function SetStatus(strText As String, iTop As Integer, iLeft As Integer, bolClear As Boolean, bolNewLine As Boolean) As sPercent
        Return SetStatus(strText, iTop, iLeft, 0, 0, bolClear, bolNewLine)
    End Function


    ''' <summary>
    ''' Gibt die Statusmeldungen in einer gewünschtern Zeile und Spalte aus und lässt den Cursor genau ab der Meldung stehen.
    ''' </summary>
    ''' <param name="strText">Auszugebender Text</param>
    ''' <param name="iTop">Bei welcher Zeile soll die Meldung ausgegeben werden</param>
    ''' <param name="iLeft">In welcher Spalte soll die Meldung ausgegeben werden</param>
    ''' <param name="perMax">Max-Wert einer Prozent-Anzeige (z.B. 200=Gesamt-) bzw. 0 = kein Prozent anzeigen</param>
    ''' <param name="perVal">Akt. Anzahl == perMax ==> 100% an</param>
    ''' <param name="bolClear">Bildschirm ab der Cursor-Zeile löschen</param>
    ''' <param name="bolNewLine">Am Ende noch eine neue Zeile beginnen (Cursor = 0)</param>
    ''' <returns>Liefert die Cursor-Position und den Text zurück</returns>
    Public Function SetStatus(strText As String, iTop As Integer, iLeft As Integer, perMax As Integer, perVal As Integer, bolClear As Boolean, bolNewLine As Boolean) As sPercent

        Dim p As New sPercent

        ' Clearing writes spaces from column 0 of row iTop through row 24, assuming 80 columns:
        ' for iTop 10 that is 80 × 14 = 1120 spaces.
        If bolClear Then
            p.cLeft = 0
            p.cTop = iTop
            p.cText = Space(80 * (24 - iTop))
            SetStatusLine(p, bolNewLine)
        End If

        ' Rows 20 and beyond wrap: the area from row 6 is blanked with 80 × 17 = 1360 spaces and
        ' the message moves to row 6, so the status list stays within rows 6 to 19.
        If iTop > intStatus_List_Max - 1 Then
            p.cLeft = 0
            p.cTop = intStatus_List_Min
            p.cText = Space(80 * (24 - (intStatus_List_Min + 1)))
            SetStatusLine(p, bolNewLine)
            iTop = intStatus_List_Min
        End If

        p.cLeft = iLeft
        p.cTop = iTop
        p.cText = strText
        p.cPercentMax = perMax
        p.cPercentValue = perVal

        Return SetStatusLine(p, bolNewLine)

    End Function

    ''' <summary>
    ''' Appends a bar of cPercentValue '#' and the remaining '-' up to cPercentMax when a maximum is
    ''' set; e.g. max 10, value 3 gives "[###-------]" two spaces after the trimmed text. Returns
    ''' the cursor after the text, or at the start of the next line when bolNewLine is True.
    ''' </summary>
    Public Function SetStatusLine(p As sPercent, bolNewLine As Boolean) As sPercent

        If p.cPercentMax > 0 Then
            Dim Percent As String = "[" & New String("#"c, p.cPercentValue) & New String("-"c, p.cPercentMax - p.cPercentValue) & "]"
            p.cText = p.cText.Trim & "  " & Percent
        End If

        Console.SetCursorPosition(p.cLeft, p.cTop)
        Console.Write(p.cText)

        p.cLeft = Console.CursorLeft
        p.cTop = Console.CursorTop

        If bolNewLine Then
            Console.WriteLine()
            p.cLeft = Console.CursorLeft
            p.cTop = Console.CursorTop
        End If

        Return p

    End Function

    ''' <summary>
    ''' Removes every character invalid in file names or paths, then trims; e.g. "Alien: Covenant?"
    ''' becomes "Alien Covenant" on Windows. A backslash is removed too, so the result is a single
    ''' name, not a path.
    ''' </summary>
    Public Function CheckFileFolder(strFile_Folder As String) As String

        ' The characters are escaped so they act as literals inside the regex character class.
        Dim regex As Regex = New Regex(String.Format("[{0}]", Regex.Escape(New String(Path.GetInvalidFileNameChars()) & New String(Path.GetInvalidPathChars()))))

        Return regex.Replace(strFile_Folder, "").Trim

    End Function

    ''' <summary>
    ''' Versteckte Ordner und Systemordner werden nicht als Serie behandelt.
    ''' </summary>
    Public Function IgnoreFolder(strFolder As String) As Boolean

        ' True when either the Hidden or the System attribute is set.
        Return (New DirectoryInfo(strFolder).Attributes And (FileAttributes.Hidden Or FileAttributes.System)) <> 0

    End Function

    Public Sub Status(strText As String, Optional intSpace As Integer = 0)

        Console.WriteLine(Space(intSpace) & strText)

    End Sub

    ''' <summary>
    ''' strWord is a regex pattern, not literal text; the count is of non-overlapping matches.
    ''' </summary>
    Public Function CountWords(strText As String, strWord As String) As Integer

        Dim regex As Regex = New Regex(strWord)

        Return regex.Matches(strText).Count

    End Function

    ''' <summary>
    ''' Each word of String1 found anywhere in String2 counts once, divided by the token count of
    ''' the longer list less all empty tokens. "The Matrix" against "Matrix": one match over two
    ''' words gives 50.
    ''' </summary>
    Public Function Vergleichen(String1 As String, String2 As String) As Double
        ' Findet prozentuale Übereinstimmung zweier Strings.
        ' Ergebnis : Die prozentuale Übereinstimmung der Strings als Double Zahl

        Vergleichen = 0 ' Ergebnis vorbereiten
        Dim Unterschied As Integer ' Anzahl leerer Wörter
        Dim ZaehlIdentisch As Integer = 0 ' Anzahl übereinstimmender Wörter
        Dim LoopVariable1 As Integer ' Loop Variable für Forschritt
        Dim LoopVariable2 As Integer ' Loop Variable innere Schleife

        String1 = Regex.Replace(String1, "[()\.,!?;:]", "") ' Sonderzeichen löschen.
        String2 = Regex.Replace(String2, "[()\.,!?;:]", "") ' Sonderzeichen löschen.

        ' Splitting on single spaces turns double spaces into empty tokens, which are counted in
        ' Unterschied rather than compared.
        Dim ARsourceWords = Split(String1.Trim.ToUpper, " ") ' Wörter des ersten Strings
        Dim ARcompWords = Split(String2.Trim.ToUpper, " ") ' Wörter des zweiten Strings

        ' Loop und hole Wort aus dem ersten Array
        For LoopVariable1 = 0 To ARsourceWords.Length() - 1 ' Belege das Wort aus dem ersten Array und suche es im zweiten

            If ARsourceWords(LoopVariable1) <> "" Then ' Prüfe ob es leer ist

                ' Jetzt loope in der zweiten Array Variable nach dem Wort
                For LoopVariable2 = 0 To ARcompWords.Length() - 1 ' Prüfe nach übereinstimmung 
                    ' Nur Vergleichen wenn der Wert in der String2 vorhanden ist

                    If ARcompWords(LoopVariable2) <> "" Then ' Prüfe, ob der Vergleichswert leer ist.  

                        ' Both words are upper-cased first, so the comparison ignores case.
                        If ARsourceWords(LoopVariable1) = ARcompWords(LoopVariable2) Then ' Prüfe ob Wort übereinstimmt               

                            ZaehlIdentisch = ZaehlIdentisch + 1 ' ZaehlIdentisch um 1 erhöhen

                            ' Leaving at the first hit counts a source word once even when String2
                            ' holds it several times; a word repeated in String1 counts each time.
                            Exit For

                        End If ' Übeprüfung

                    End If

                Next LoopVariable2 ' Wieder von vorne loopen

            Else ' Die Zeichenkette ist leer.

                ' Empty source tokens never match; they only shrink the divisor.
                Unterschied = Unterschied + 1 ' Die Differenz um einen erhöhen, weil die Zeichenkette leer ist.

            End If

        Next LoopVariable1 ' Nächstes Wort holen

        ' Jetzt noch einmal in LoopVariable2 loopen, um Leerstellen zu zählen
        For LoopVariable2 = 0 To ARcompWords.Length() - 1 ' Nochmals die 2. Schleife durchlaufen

            If ARcompWords(LoopVariable2) = "" Then ' Prüfen ob Zeichenkette leer ist  
                Unterschied = Unterschied + 1 ' Unterschied um 1 erhöhen, da leerstelle
            End If ' Überprüfung ob leer schließen

        Next LoopVariable2 ' von vorne Loopen

        ' The divisor comes from whichever string has more tokens, so extra words on either side
        ' lower the score.
        If ARsourceWords.Length >= ARcompWords.Length Then
            If (ARsourceWords.Length - Unterschied) > 0 Then
                Vergleichen = (ZaehlIdentisch * 100) / (ARsourceWords.Length - Unterschied)
            End If
        ElseIf (ARcompWords.Length - Unterschied) > 0 Then
            Vergleichen = (ZaehlIdentisch * 100) / (ARcompWords.Length - Unterschied)
        End If

        ' A prefix match lifts the score to 75: "Alien" against "Alien Covenant" scores 50 by
        ' words but is raised to 75. The tests use the strings after punctuation removal, and an
        ' empty string is a prefix of anything, so it also gets 75.
        If Vergleichen < 75 AndAlso String2.ToLower.StartsWith(String1.ToLower) Then
            Vergleichen = 75
        End If

        If Vergleichen < 75 AndAlso String1.ToLower.StartsWith(String2.ToLower) Then
            Vergleichen = 75
        End If


    End Function

    ''' <summary>
    ''' Parses nfo-style XML into a DataSet through a temp file. Returns Nothing for empty input or
    ''' any parse error.
    ''' </summary>
    Public Function xml2ds(strXML As String) As DataSet

        If strXML = "" Then
            Return Nothing
        End If

        Dim strFile As String = System.IO.Path.GetTempFileName

        ' A multi-episode nfo has several <episodedetails> roots; wrapping them in one
        ' <multiepisode> element makes a single-root document. Text before the first one, such as
        ' an XML declaration, stays in front.
        If CountWords(strXML, "<episodedetails>") > 1 Then
            Dim strNeu As String = strXML.Substring(0, strXML.IndexOf("<episodedetails>")) & "<multiepisode>" & vbCrLf
            strNeu = strNeu & strXML.Substring(strXML.IndexOf("<episodedetails>")) & "</multiepisode>"
            strXML = strNeu
        End If

        My.Computer.FileSystem.WriteAllText(strFile, strXML, False)

        Dim dataSet As DataSet = New DataSet("DataSet")
        Try
            Dim settings As New XmlReaderSettings()
            ' DTDs are skipped and no external resources are resolved while reading.
            settings.DtdProcessing = DtdProcessing.Ignore
            settings.XmlResolver = Nothing
            Using reader As XmlReader = XmlReader.Create(strFile, settings)
                dataSet.ReadXml(reader)
            End Using
        Catch ex As Exception
            dataSet = Nothing
        End Try

        ' Reached after a failed parse too, since the Catch does not leave the method.
        File.Delete(strFile)

        Return dataSet

    End Function

    ''' <summary>
    ''' False for a missing DataSet, table or named column, or an empty table; an empty strColumn
    ''' skips the column test.
    ''' </summary>
    Public Function dsCheck(ds As DataSet, strTable As String, strColumn As String, Optional bolRow As Boolean = False) As Boolean

        If IsNothing(ds) Then Return False
        If Not ds.Tables.Contains(strTable) Then Return False
        If strColumn <> "" Then
            If Not ds.Tables(strTable).Columns.Contains(strColumn) Then Return False
        End If
        If ds.Tables(strTable).Rows.Count = 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Returns the cell as text, or "" when dsCheck fails or intRow lies outside the rows; a DBNull
    ''' cell also yields "".
    ''' </summary>
    Public Function dsGetValue(ds As DataSet, strTable As String, strColumn As String, Optional intRow As Integer = 0) As String

        Dim strReturn As String = ""

        If dsCheck(ds, strTable, strColumn, True) Then
            If intRow >= 0 AndAlso intRow <= ds.Tables(strTable).Rows.Count - 1 Then
                Return ds.Tables(strTable).Rows(intRow)(strColumn).ToString
            End If
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Returns "" when the row's table has no such column.
    ''' </summary>
    Public Function drGetValue(dr As DataRow, strColumn As String) As String

        Dim strReturn As String = ""

        If dr.Table.Columns.Contains(strColumn) Then
            Return dr(strColumn).ToString
        End If

        Return strReturn

    End Function

    Public Function dtGetValue(dt As DataTable, strColumn As String, Optional intRow As Integer = 0) As String

        Dim strReturn As String = ""

        If dt.Columns.Contains(strColumn) Then
            Return dt.Rows(intRow)(strColumn).ToString
        End If

        Return strReturn

    End Function


    '*****************************
    '*  INI-Datei lesen / setzen
    '*****************************

    Friend Declare Function GetPrivateProfileString Lib "kernel32.dll" (lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer
    ''' <summary>
    ''' A byte buffer keeps the null characters that separate the names of a list.
    ''' </summary>
    Friend Declare Function GetPrivateProfileString Lib "kernel32.dll" (lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As Byte(), nSize As Integer, lpFileName As String) As Integer
    ''' <summary>
    ''' Declared without a character set, so strings pass as ANSI; the byte lists below are decoded
    ''' with Encoding.Default for that reason.
    ''' </summary>
    Friend Declare Function WritePrivateProfileString Lib "kernel32.dll" (lpApplicationName As String, lpKeyName As String, lpString As String, lpFileName As String) As Integer

    <ComVisibleAttribute(True)>
    Public Sub iniSetValue(INIFile As String, strSection As String, strKey As String, strEntry As String)
        ' Creates the file or section when it is missing.
        WritePrivateProfileString(strSection, strKey, strEntry, INIFile)
    End Sub

    <ComVisibleAttribute(True)>
    Public Function iniGetValue(INIFile As String, strSection As String, strKey As String) As String

        If Not File.Exists(INIFile) Then
            Return ""
        End If

        Dim res As Integer
        Dim resString As StringBuilder = New StringBuilder(65535)
        ' An absent key returns the empty default, so "" means missing or empty alike; the buffer
        ' holds up to 65535 characters.
        res = GetPrivateProfileString(strSection, strKey, "", resString, resString.Capacity, INIFile)
        Return resString.ToString

    End Function

    <ComVisibleAttribute(True)>
    Public Function iniGetSections(INIFile As String) As String()

        If Not File.Exists(INIFile) Then
            Return Nothing
        End If

        Dim res As Integer
        Dim resBytes(65535) As Byte
        ' A Nothing section asks for all section names, separated by null characters; the trailing
        ' null is trimmed before splitting. An empty file gives an array with one empty string.
        res = GetPrivateProfileString(Nothing, "", "", resBytes, resBytes.Length, INIFile)

        Return Encoding.Default.GetString(resBytes, 0, res).TrimEnd(Chr(0)).Split(Chr(0))

    End Function

    <ComVisibleAttribute(True)>
    Public Function iniGetValues(INIFile As String, strSection As String) As String()

        Dim res As Integer
        Dim resBytes(65535) As Byte
        ' A Nothing key returns the key names of the section, not their values, as a
        ' null-separated list.
        res = GetPrivateProfileString(strSection, Nothing, "", resBytes, resBytes.Length, INIFile)

        Return Encoding.Default.GetString(resBytes, 0, res).TrimEnd(Chr(0)).Split(Chr(0))

    End Function

    ''' <summary>
    ''' An absent or empty key is written with strDefault and that value returned, so the first run
    ''' fills the INI with every default; otherwise the stored value is read again and returned.
    ''' </summary>
    Public Function SetFromINI(strFile As String, strSection As String, strKey As String, strDefault As String) As String

        If iniGetValue(strFile, strSection, strKey) = "" Then
            iniSetValue(strFile, strSection, strKey, strDefault)
            Return strDefault
        Else
            Return iniGetValue(strFile, strSection, strKey)
        End If

    End Function


    ''' <summary>
    ''' Loads every setting from section nfo4MP through SetFromINI. Some key names differ from the
    ''' fields, e.g. Image_Disc fills Image_MovieDisc. The Image_ values go through CBool, so they
    ''' must read as True, False or a number.
    ''' </summary>
    Private Sub Einstellungen_lesen()

        Einst.File_Backdrop = SetFromINI(strINIFile, "nfo4MP", "File_Backdrop", "backdrop.jpg")
        Einst.File_Cover = SetFromINI(strINIFile, "nfo4MP", "File_Cover", "cover.jpg")
        Einst.File_MovieSet_Fanart = SetFromINI(strINIFile, "nfo4MP", "File_MovieSet_Fanart", "movieset-fanart.jpg")
        Einst.File_MovieSet_Poster = SetFromINI(strINIFile, "nfo4MP", "File_MovieSet_Poster", "movieset-poster.jpg")
        ' Brace tokens such as {movie}, {title} and {Season} are stored as plain text here;
        ' nothing in this module replaces them.
        Einst.File_NFO = SetFromINI(strINIFile, "nfo4MP", "File_NFO", "{movie}.nfo")
        Einst.Folder_Season = SetFromINI(strINIFile, "nfo4MP", "Folder_Season", "Staffel")
        Einst.Folder_Season_Special = SetFromINI(strINIFile, "nfo4MP", "Folder_Season_Special", "Specials")
        Einst.Rename_Movie = SetFromINI(strINIFile, "nfo4MP", "Rename_Movie", "{title} ({year})\{title}")
        Einst.Rename_TVShow = SetFromINI(strINIFile, "nfo4MP", "Rename_TVShow", "S{Season}E{Episode} - {Title}")
        Einst.Rename_TVShow_EpisodeChar = SetFromINI(strINIFile, "nfo4MP", "Rename_TVShow_EpisodeChar", "E")
        Einst.Image_MovieCover = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_Movie_Cover", "True"))
        Einst.Image_MovieBackdrop = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_Movie_Backdrop", "True"))
        Einst.Image_MovieSet_Fanart = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_MovieSet_Fanart", "True"))
        Einst.Image_MovieSet_Poster = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_MovieSet_Poster", "True"))
        Einst.Image_ClearLogo = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_ClearLogo", "True"))
        Einst.Image_ClearArt = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_ClearArt", "True"))
        Einst.Image_MovieDisc = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_Disc", "True"))
        Einst.Image_TVShowFanart = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_TVShow_Fanart", "True"))
        Einst.Image_TVShowPoster = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_TVShow_Poster", "True"))
        Einst.Image_TVShowBanner = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_TVShow_Banner", "True"))
        Einst.Image_TVShowEpisode = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_TVShow_Episode", "True"))
        Einst.Image_TVShow_Season_Poster = CBool(SetFromINI(strINIFile, "nfo4MP", "Image_TVShow_Season_Poster", "True"))

    End Sub


End Module
