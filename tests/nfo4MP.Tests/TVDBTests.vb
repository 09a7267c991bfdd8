Imports System.IO
Imports Xunit

''' <summary>
''' The collection attribute joins this class to the shared Webdienste fixture, so xUnit creates
''' that fixture once, hands it to every test's constructor and does not run tests of the collection
''' in parallel with each other.
''' </summary>
<Collection("Webdienste")>
Public Class TVDBTests

    Private ReadOnly p As Programm

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test works on its own Programm built
    ''' from the shared fixture.
    ''' </summary>
    Public Sub New(Web As Webdienste)
        p = New Programm(Web)
    End Sub

    ''' <summary>
    ''' Zwei Serien mit Staffelordnern und Specials: Brass Lanterns unter ihrem Namen, The Quiet
    ''' Orchard unter ihrem Alias; dazu ein versteckter Ordner.
    ''' </summary>
    Private Sub LegeSerienAn()
        ' Trailer.mkv carries no season and episode marker and .Versteckt is a dot-prefixed
        ' folder; the tests below expect neither of them to produce a series or an NFO.
        For Each strDatei In {"Brass Lanterns/Staffel 1/Brass Lanterns S01E01.mkv", "Brass Lanterns/Staffel 1/Brass Lanterns S01E02E03.mkv",
                              "Brass Lanterns/Staffel 1/Trailer.mkv", "Brass Lanterns/Staffel 2/Brass Lanterns S02E01-E02.mkv",
                              "Brass Lanterns/Specials/Brass Lanterns S00E01.mkv", "Orchard Tales/Staffel 1/S01E01.mkv",
                              "Orchard Tales/Staffel 2/S02E02.mkv", ".Versteckt/S01E01.mkv"}
            p.Datei(strDatei)
        Next
    End Sub

    Private Function NFO(strPfad As String) As String
        ' Paths are relative to p.Medien; if the expected NFO was never written, ReadAllText
        ' throws and the test fails.
        Return File.ReadAllText(Path.Combine(p.Medien, strPfad))
    End Function

    <Fact>
    Public Sub SerienUndFolgenBekommenIhreNFO()
        LegeSerienAn()
        ' Only Brass Lanterns and Orchard Tales count, so the hidden folder must add nothing to
        ' the count of 2.
        Assert.Contains("2 found", p.Starte("--Type:TVDB", "--Folder:" & p.Medien))

        Dim strShow As String = NFO("Brass Lanterns/tvshow.nfo")
        For Each strZeile In {"<title>Brass Lanterns</title>", "<year>2012</year>", "<rating>8.1</rating>", "<votes>1204</votes>",
                              "<plot>Lamplighters keep an old city alive.</plot>", "<mpaa>TV-14</mpaa>", "<id>80001</id>",
                              "<genre>Drama</genre>", "<genre>Mystery</genre>", "<premiered>2012-03-04</premiered>",
                              "<status>Ended</status>", "<studio>Kanal Nord</studio>", "<name>Greta Holm</name>",
                              "<thumb>http://thetvdb.com/banners/actors/90001.jpg</thumb>"}
            Assert.Contains(strZeile, strShow)
        Next
        ' An episode NFO sits beside its video with the same base name, only the extension changed
        ' to .nfo.
        Dim strFolge As String = NFO("Brass Lanterns/Staffel 1/Brass Lanterns S01E01.nfo")
        For Each strZeile In {"<title>First Light</title>", "<showtitle>Brass Lanterns</showtitle>", "<season>1</season>",
                              "<episode>1</episode>", "<uniqueid>600101</uniqueid>", "<rating>7.8</rating>", "<playcount>0</playcount>"}
            Assert.Contains(strZeile, strFolge)
        Next
        Assert.Contains("<title>Behind the Lanterns</title>", NFO("Brass Lanterns/Specials/Brass Lanterns S00E01.nfo"))
        Assert.Contains("<title>The Quiet Orchard</title>", NFO("Orchard Tales/tvshow.nfo"))
        Assert.Contains("<title>Cider</title>", NFO("Orchard Tales/Staffel 2/S02E02.nfo"))
        ' A video without an SxxEyy marker is skipped, so no NFO may appear next to it.
        Assert.False(File.Exists(Path.Combine(p.Medien, "Brass Lanterns/Staffel 1/Trailer.nfo")))
    End Sub

    <Fact>
    Public Sub EineDoppelfolgeBekommtEineNFOMitZweiBloecken()
        LegeSerienAn()
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien)
        For Each strPaar In {({"Brass Lanterns/Staffel 1/Brass Lanterns S01E02E03.nfo", "Oil and Wick", "The Dark Quarter"}),
                             ({"Brass Lanterns/Staffel 2/Brass Lanterns S02E01-E02.nfo", "Gas", "Last Round"})}
            Dim strNFO As String = NFO(strPaar(0))
            ' Splitting on the opening tag gives one piece more than there are occurrences, so
            ' Length - 1 counts the blocks; both the E02E03 and the E01-E02 naming must yield
            ' exactly 2.
            Assert.Equal(2, strNFO.Split({"<episodedetails>"}, StringSplitOptions.None).Length - 1)
            ' The earlier index shows that the blocks follow episode order; the file name is the
            ' failure message.
            Assert.True(strNFO.IndexOf("<title>" & strPaar(1) & "</title>") < strNFO.IndexOf("<title>" & strPaar(2) & "</title>"), strPaar(0))
        Next
    End Sub

    <Fact>
    Public Sub DieIDEinerVorhandenenTvshowNFOWirdOhneSucheGenommenOhneIDWirdGesucht()
        ' The folder name matches no series, so the id 80002 already stored in tvshow.nfo must be
        ' used, which leads to The Quiet Orchard.
        File.WriteAllText(p.Datei("Unbekannte Serie/tvshow.nfo"), "<tvshow><id>80002</id></tvshow>")
        p.Datei("Unbekannte Serie/Staffel 1/S01E02.mkv")
        ' This tvshow.nfo has a title but no id, so the series must still be found by searching.
        File.WriteAllText(p.Datei("Brass Lanterns/tvshow.nfo"), "<tvshow><title>Brass Lanterns</title></tvshow>")
        p.Datei("Brass Lanterns/Staffel 1/S01E01.mkv")
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien)
        Assert.Contains("<showtitle>The Quiet Orchard</showtitle>", NFO("Unbekannte Serie/Staffel 1/S01E02.nfo"))
        Assert.Contains("<title>First Light</title>", NFO("Brass Lanterns/Staffel 1/S01E01.nfo"))
    End Sub

    <Fact>
    Public Sub ImagesHoltDieBilderDerSerieDerFolgenUndDerStaffeln()
        LegeSerienAn()
        ' With --Images:true, the series folder needs its five artwork files, each episode a
        ' thumbnail named like its video, and each season folder, Specials included, its own
        ' poster.
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien, "--Images:true")
        For Each strBild In {"fanart.jpg", "poster.jpg", "banner.jpg", "clearart.png", "clearlogo.png", "Staffel 1/Brass Lanterns S01E01.jpg",
                             "Staffel 1/poster.jpg", "Staffel 2/poster.jpg", "Specials/poster.jpg"}
            Assert.True(File.Exists(Path.Combine(p.Medien, "Brass Lanterns", strBild)), strBild)
        Next
    End Sub

    <Fact>
    Public Sub IMDBGiltNurBeimUeberschreiben()
        LegeSerienAn()
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien, "--IMDB:true")
        ' In a first run without --OverWriteNFO, --IMDB:true leaves the episode rating at the
        ' TheTVDB value of 7.8.
        Assert.Contains("<rating>7.8</rating>", NFO("Brass Lanterns/Staffel 1/Brass Lanterns S01E01.nfo"))

        ' Only in this overwriting run do the IMDb values replace the earlier ones, giving 5432
        ' votes and a rating of 8.0.
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien, "--IMDB:true", "--OverWriteNFO:true")
        Assert.Contains("<votes>5432</votes>", NFO("Brass Lanterns/tvshow.nfo"))
        Assert.Contains("<rating>8.0</rating>", NFO("Brass Lanterns/Staffel 1/Brass Lanterns S01E01.nfo"))
        ' Das Special hat keine IMDb-Nummer und behält die Bewertung von TheTVDB.
        Assert.Contains("<rating>6.0</rating>", NFO("Brass Lanterns/Specials/Brass Lanterns S00E01.nfo"))
    End Sub

    <Fact>
    Public Sub EineVorhandeneFolgenNFOBleibtOhneOverWriteNFOUndBehaeltBeimUeberschreibenIhrenStatus()
        Dim strNFO As String = p.Datei("Brass Lanterns/Staffel 1/S01E01.nfo")
        ' This NFO exists before the video and carries its own title, play count and watched flag.
        File.WriteAllText(strNFO, "<episodedetails><title>alt</title><playcount>3</playcount><watched>true</watched></episodedetails>")
        p.Datei("Brass Lanterns/Staffel 1/S01E01.mkv")
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien)
        ' Without --OverWriteNFO the existing file is left as it was.
        Assert.Contains("<title>alt</title>", File.ReadAllText(strNFO))

        ' Overwriting replaces the metadata but must carry over the play count of 3 and the
        ' watched flag.
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien, "--OverWriteNFO:true")
        For Each strZeile In {"<title>First Light</title>", "<playcount>3</playcount>", "<watched>true</watched>"}
            Assert.Contains(strZeile, File.ReadAllText(strNFO))
        Next
    End Sub

    <Fact>
    Public Sub RenameFilesBenenntFolgenMitNFOUndVorschaubildUm()
        LegeSerienAn()
        ' Die erste Folge dieser Doppelfolge hat keine Inhaltsangabe, die zweite schon.
        p.Datei("Orchard Tales/Staffel 2/S02E01E02.mkv")
        p.Starte("--Type:TVDB", "--Folder:" & p.Medien, "--Images:true", "--RenameFiles:true")
        ' Renamed files take the form "SxxEyy - title", and the NFO and thumbnail follow their
        ' video. A double episode keeps both numbers and the title of its first episode.
        ' Trailer.mkv keeps its name. The Orchard double episode checks which title is used when
        ' the first episode has no plot.
        For Each strDatei In {"Brass Lanterns/Staffel 1/S01E01 - First Light.mkv", "Brass Lanterns/Staffel 1/S01E01 - First Light.nfo",
                              "Brass Lanterns/Staffel 1/S01E01 - First Light.jpg", "Brass Lanterns/Staffel 1/S01E02E03 - Oil and Wick.mkv",
                              "Brass Lanterns/Staffel 2/S02E01E02 - Gas.mkv", "Brass Lanterns/Staffel 1/Trailer.mkv",
                              "Orchard Tales/Staffel 2/S02E01E02 - Harvest.mkv"}
            Assert.True(File.Exists(Path.Combine(p.Medien, strDatei)), strDatei)
        Next
    End Sub

End Class
