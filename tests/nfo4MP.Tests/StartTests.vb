Imports System.IO
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub OhneSchalterOderMitUnbekanntemTypKommtDieHilfe()
        Dim p As New Programm
        Dim strOhne As String = p.Starte()
        Assert.Matches("nfo4MP v1\.0\.\d+ \(\d\d\.\d\d\.\d{4}\), © 2014", strOhne)
        Assert.Contains("Folgende Parameter sind nötig:", strOhne)
        Assert.Contains("--Extension:[.mkv]", strOhne)

        ' IMDB is not an accepted --Type, and --Folder without any --Type is not enough either;
        ' both give the same help text as a start with no switches.
        Dim strUnbekannt As String = p.Starte("--Type:IMDB", "--Folder:" & p.Ordner)
        Assert.Contains("Folgende Parameter sind nötig:", strUnbekannt)
        Assert.Contains("Folgende Parameter sind nötig:", p.Starte("--Folder:" & p.Ordner))
    End Sub

    <Fact>
    Public Sub ErsterStartSchreibtDieINIUndLeereSchluesselBekommenIhrenStandard()
        Dim p As New Programm
        ' The first run writes nfo4MP.ini with its defaults into the copied folder, even though it
        ' only prints the help.
        p.Starte()
        Dim strINI As String = File.ReadAllText(p.INI)
        Assert.Contains("Rename_Movie={title} ({year})\{title}", strINI)
        Assert.Contains("Folder_Season_Special=Specials", strINI)
        Assert.Contains("Image_TVShow_Season_Poster=True", strINI)

        ' SetzeINI matches the prefix "Folder_Season=", so Folder_Season_Special keeps its value.
        ' The next start must then refill the emptied key with Staffel.
        p.SetzeINI("Folder_Season", "")
        p.Starte()
        Assert.Contains("Folder_Season=Staffel", File.ReadAllText(p.INI))
    End Sub

    <Fact>
    Public Sub EinBackslashInRename_TVShowBeendetDasUmbenennen()
        Dim p As New Programm
        p.SetzeINI("Rename_TVShow", "{Title}\S{Season}")
        ' The backslash check applies only when renaming is on: the same INI passes with
        ' --RenameFiles:false.
        Assert.Contains("darf keinen", p.Starte("--RenameFiles:true"))
        Assert.DoesNotContain("darf keinen", p.Starte("--RenameFiles:false"))
    End Sub

    <Fact>
    Public Sub EinFalscherWahrheitswertLandetImFehlerprotokoll()
        Dim p As New Programm
        p.SetzeINI("Image_ClearArt", "vielleicht")
        p.Starte()
        ' The expected text is the wording of Visual Basic's failed string-to-Boolean conversion,
        ' written to Fehlerprotokoll.log beside the copied exe.
        Assert.Contains("Conversion from string ""vielleicht""", File.ReadAllText(Path.Combine(p.Ordner, "Fehlerprotokoll.log")))
    End Sub

End Class
