Imports System.IO
Imports Xunit

''' <summary>
''' xUnit hands the test classes in the collection "Webdienste" the shared Webdienste fixture and
''' runs those classes one after another, not in parallel.
''' </summary>
<Collection("Webdienste")>
Public Class TMDBTests

    Private ReadOnly p As Programm

    Public Sub New(Web As Webdienste)
        p = New Programm(Web)
    End Sub

    <Fact>
    Public Sub FilmeBekommenIhreNFOMitLaufzeitUndSpracheAusDerDatei()
        Dim strHafen As String = p.Datei("Der gläserne Hafen (2011)/Der gläserne Hafen (2011).mkv")
        ' Only this file gets real content. 120000 bytes of 8-bit mono at 1000 samples per second
        ' is 120 s, hence <runtime>2</runtime>, and its German audio track gives
        ' <language>German</language>. The empty Heimfahrt file must still get an NFO.
        Programm.Video(strHafen)
        p.Datei("Heimfahrt (2016).mkv")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Language:de")

        Dim strNFO As String = File.ReadAllText(Path.ChangeExtension(strHafen, ".nfo"))
        ' Umlauts are written as character references (ä as &#228;). The sorttitle is the set name
        ' followed by the first seven characters of the premiere date, 2011-04.
        For Each strZeile In {"<id>tt1000001</id>", "<tmdbid>1001</tmdbid>", "<title>Der gl&#228;serne Hafen</title>",
                              "<originaltitle>The Glass Harbour</originaltitle>", "<sorttitle>Glass Harbour Collection2011-04</sorttitle>",
                              "<set>Glass Harbour Collection</set>", "<year>2011</year>", "<premiered>2011-04-15</premiered>",
                              "<plot>Ein Lotse findet ein Schiff aus Glas.</plot>", "<tagline>Nichts bleibt verborgen.</tagline>",
                              "<mpaa>12</mpaa>", "<certification>Germany:12</certification>", "<language>German</language>",
                              "<runtime>2</runtime>", "<rating>6.9</rating>", "<votes>412</votes>", "<country>Germany</country>",
                              "<studio>Northlight Pictures</studio>", "<genre>Drama</genre>", "<genre>Thriller</genre>",
                              "<director>Tomas Evander</director>", "<credits>Lea Norberg</credits>", "<name>Mara Lindqvist</name>",
                              "<role>Ilse Brandt</role>", "<thumb>http://image.tmdb.org/t/p/original/mara.jpg</thumb>"}
            Assert.Contains(strZeile, strNFO)
        Next
        Assert.Contains("<title>Heimfahrt</title>", File.ReadAllText(Path.Combine(p.Medien, "Heimfahrt (2016).nfo")))
    End Sub

    <Fact>
    Public Sub KeinJahrImNamenKeinDatumUndKeinFotoBrechenDenLaufNichtAb()
        p.Datei("Heimfahrt (Teil).mkv")
        p.Datei("Hafen 2/Der gläserne Hafen 2.mkv")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Language:de")

        ' A name whose brackets hold no year must still be matched, here to TMDB id 1003.
        Assert.Contains("<tmdbid>1003</tmdbid>", File.ReadAllText(Path.Combine(p.Medien, "Heimfahrt (Teil).nfo")))
        Dim strNFO As String = File.ReadAllText(Path.Combine(p.Medien, "Hafen 2", "Der gläserne Hafen 2.nfo"))
        ' As the test name says, this film has no date and an actor has no photo. The sorttitle
        ' falls back to the plain title instead of set name plus date, and the actor is still
        ' written.
        Assert.Contains("<sorttitle>Der gl&#228;serne Hafen 2</sorttitle>", strNFO)
        Assert.Contains("<set>Glass Harbour Collection</set>", strNFO)
        Assert.Contains("<name>Nils Berg</name>", strNFO)
    End Sub

    <Fact>
    Public Sub OhneTrefferKeineNFOUndDieSucheWirdAufEnglischWiederholt()
        p.Datei("Ahnungslos.mkv")
        p.Datei("Night Train.mkv")
        p.Datei("Glass (2011).mkv")
        p.Datei("The Glass Harbour (2011).mkv")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Language:de")

        Assert.False(File.Exists(Path.Combine(p.Medien, "Ahnungslos.nfo")))
        ' Ein einziger Treffer gilt nur, wenn sein Titel oder Originaltitel passt.
        Assert.False(File.Exists(Path.Combine(p.Medien, "Glass (2011).nfo")))
        Assert.Contains("<title>Der gl&#228;serne Hafen</title>", File.ReadAllText(Path.Combine(p.Medien, "The Glass Harbour (2011).nfo")))
        ' Auf Deutsch passt keiner der beiden Treffer (Nachtzug, Heimfahrt); auf Englisch gibt es
        ' keine Freigabe für das Land "en", also kommt sie von myapifilms.
        Dim strNFO As String = File.ReadAllText(Path.Combine(p.Medien, "Night Train.nfo"))
        Assert.Contains("<tmdbid>1002</tmdbid>", strNFO)
        Assert.Contains("<mpaa>PG</mpaa>", strNFO)
    End Sub

    <Fact>
    Public Sub EineTTNummerImNamenUndDieIDDerVorhandenenNFOWerdenDirektGesucht()
        p.Datei("Heat tt1000003.mkv")
        File.WriteAllText(p.Datei("Irgendwas.nfo"), "<movie><id>tt1000002</id></movie>")
        p.Datei("Irgendwas.mkv")
        ' --OverWriteNFO:true is needed because an existing NFO is otherwise kept. The tt number
        ' in the name and the <id> inside that NFO lead straight to films 1003 and 1002.
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--OverWriteNFO:true")

        Assert.Contains("<tmdbid>1003</tmdbid>", File.ReadAllText(Path.Combine(p.Medien, "Heat tt1000003.nfo")))
        Assert.Contains("<tmdbid>1002</tmdbid>", File.ReadAllText(Path.Combine(p.Medien, "Irgendwas.nfo")))
    End Sub

    <Fact>
    Public Sub EineVorhandeneNFOBleibtOhneOverWriteNFO()
        p.Datei("Heimfahrt (2016).mkv")
        Dim strNFO As String = p.Datei("Heimfahrt (2016).nfo")
        File.WriteAllText(strNFO, "<movie><title>alt</title></movie>")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien)
        ' The text is unchanged byte for byte: without --OverWriteNFO the file is not touched.
        Assert.Equal("<movie><title>alt</title></movie>", File.ReadAllText(strNFO))

        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--OverWriteNFO:true")
        Assert.Contains("<tmdbid>1003</tmdbid>", File.ReadAllText(strNFO))
    End Sub

    <Fact>
    Public Sub BilderNurMitEingeschaltetemImageSchluesselUndRefreshImagesHoltSieNeu()
        p.SetzeINI("Image_Disc", "False")
        Dim strOrdner As String = Path.GetDirectoryName(p.Datei("Hafen/The Glass Harbour (2011).mkv"))
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Images:true")
        For Each strBild In {"backdrop.jpg", "cover.jpg", "movieset-fanart.jpg", "movieset-poster.jpg", "clearart.png", "clearlogo.png"}
            Assert.True(File.ReadAllBytes(Path.Combine(strOrdner, strBild)).Length > 0, strBild)
        Next
        ' With Image_Disc set to False no disc.png is fetched, while the other image keys keep
        ' their defaults.
        Assert.False(File.Exists(Path.Combine(strOrdner, "disc.png")))

        Dim strCover As String = Path.Combine(strOrdner, "cover.jpg")
        File.WriteAllText(strCover, "alt")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Images:true")
        ' --Images:true alone leaves an existing cover in place; only --RefreshImages:true
        ' replaces it, even without --Images:true.
        Assert.Equal("alt", File.ReadAllText(strCover))
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--RefreshImages:true")
        Assert.NotEqual("alt", File.ReadAllText(strCover))
    End Sub

    <Fact>
    Public Sub IMDBSchreibtDieBewertungVonOMDb()
        p.Datei("Der gläserne Hafen (2011).mkv")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--IMDB:true")
        Dim strNFO As String = File.ReadAllText(Path.Combine(p.Medien, "Der gläserne Hafen (2011).nfo"))
        ' With --IMDB:true, OMDb's rating and votes replace the 6.9 and 412 from TMDB that the
        ' first test expects.
        Assert.Contains("<rating>7.2</rating>", strNFO)
        Assert.Contains("<votes>1234</votes>", strNFO)
    End Sub

    <Fact>
    Public Sub RenameFilesBenenntDateiUndOrdnerUm()
        p.Datei("a/Ahnungslos.mkv")
        p.Datei("x/Nachtzug (2009).mkv")
        p.Datei("x/Nachtzug (2009).de.srt")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Language:de", "--RenameFiles:true")
        ' The default Rename_Movie {title} ({year})\{title} moves the film into a new folder
        ' Nachtzug (2009) as Nachtzug.mkv. The subtitle keeps its .de.srt suffix and moves along
        ' with it, and the emptied folder x is removed.
        Assert.True(File.Exists(Path.Combine(p.Medien, "Nachtzug (2009)", "Nachtzug.mkv")))
        Assert.True(File.Exists(Path.Combine(p.Medien, "Nachtzug (2009)", "Nachtzug.de.srt")))
        Assert.True(File.Exists(Path.Combine(p.Medien, "Nachtzug (2009)", "Nachtzug.nfo")))
        Assert.False(Directory.Exists(Path.Combine(p.Medien, "x")))
        ' Ahnungslos has no match, so neither the file nor its folder is renamed.
        Assert.True(File.Exists(Path.Combine(p.Medien, "a", "Ahnungslos.mkv")))
    End Sub

    <Fact>
    Public Sub ExtensionWaehltDieDateiendung()
        p.Datei("Nachtzug (2009).avi")
        p.Datei("Heimfahrt (2016).mkv")
        p.Starte("--Type:TMDB", "--Folder:" & p.Medien, "--Extension:.avi")
        ' Only the .avi file is processed; the .mkv beside it gets no NFO.
        Assert.True(File.Exists(Path.Combine(p.Medien, "Nachtzug (2009).nfo")))
        Assert.False(File.Exists(Path.Combine(p.Medien, "Heimfahrt (2016).nfo")))
    End Sub

    <Fact>
    Public Sub ImTerminalZeichnetDerFortschrittSeineZeilenUndBalken()
        p.Datei("A/Nachtzug (2009).mkv")
        p.Datei("B/Heimfahrt (2016).mkv")
        ' script gives the program an 80×24 terminal, so the progress display draws its lines and
        ' bars as a user would see them.
        Dim strAusgabe As String = p.StarteImTerminal("--Type:TMDB", "--Folder:" & p.Medien, "--Images:true", "--RenameFiles:true")
        Assert.Contains("2 files found", strAusgabe)
        ' At the end the overall bar is full, with 30 '#' between the brackets.
        Assert.Contains("Overall percentage:  [##############################]", strAusgabe)
        ' The output is passed as the failure message, so a failing run shows what was drawn.
        Assert.False(File.Exists(Path.Combine(p.Ordner, "Fehlerprotokoll.log")), strAusgabe)
        Assert.True(File.Exists(Path.Combine(p.Medien, "Nachtzug (2009)", "Nachtzug.nfo")))
    End Sub

End Class
