Imports System.IO

''' <summary>
''' Startet das gebaute nfo4MP.exe unter mono aus einer eigenen Kopie der Build-Ausgabe, so dass
''' jeder Lauf seine eigene nfo4MP.ini hat.
''' </summary>
Public Class Programm

    Public ReadOnly Ordner As String = Path.Combine(Path.GetTempPath, "nfo4MP-" & Guid.NewGuid.ToString("N"))

    Public Shared ReadOnly Projekt As String = SucheProjekt()

    ''' <summary>
    ''' Debug oder Release, wie der Build der Tests selbst.
    ''' </summary>
    Public Shared ReadOnly Konfiguration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name

    Public Sub New(Optional Web As Webdienste = Nothing)
        If Web IsNot Nothing Then Umgebung("http_proxy") = Web.Proxy
        Dim strBuild As String = Path.Combine(Projekt, "src", "bin", Konfiguration, "net48")
        Directory.CreateDirectory(Ordner)
        For Each strDatei As String In Directory.GetFiles(strBuild).Where(Function(d) {".exe", ".dll", ".config"}.Contains(Path.GetExtension(d)))
            File.Copy(strDatei, Path.Combine(Ordner, Path.GetFileName(strDatei)))
        Next
    End Sub

    Public ReadOnly Property INI As String
        Get
            Return Path.Combine(Ordner, "nfo4MP.ini")
        End Get
    End Property

    ''' <summary>
    ''' Führt das Programm mit den Schaltern aus und gibt zurück, was es ausgibt.
    ''' </summary>
    Public Function Starte(ParamArray Schalter As String()) As String
        Return Rufe("mono", Befehl(Schalter))
    End Function

    ''' <summary>
    ''' Führt das Programm in einem Terminal mit 80×24 Zeichen aus (script aus util-linux), so wie
    ''' ein Benutzer es sieht.
    ''' </summary>
    Public Function StarteImTerminal(ParamArray Schalter As String()) As String
        Return Rufe("script", "-qec ""stty rows 24 cols 80; mono " & Befehl(Schalter).Replace("""", "'") & """ /dev/null")
    End Function

    Private Function Befehl(Schalter As String()) As String
        Return """" & Path.Combine(Ordner, "nfo4MP.exe") & """ " & String.Join(" ", Schalter.Select(Function(s) """" & s & """"))
    End Function

    Private Function Rufe(strProgramm As String, strArgumente As String) As String
        Dim psi As New ProcessStartInfo(strProgramm, strArgumente)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.RedirectStandardInput = True
        psi.EnvironmentVariables("TERM") = "xterm"
        For Each kv In Umgebung
            psi.EnvironmentVariables(kv.Key) = kv.Value
        Next
        Using p As Process = Process.Start(psi)
            Dim fehler = p.StandardError.ReadToEndAsync()
            Dim ausgabe As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return ausgabe & fehler.Result
        End Using
    End Function

    Public Umgebung As New Dictionary(Of String, String)

    ''' <summary>
    ''' Setzt einen Schlüssel der INI-Datei, die der erste Start angelegt hat.
    ''' </summary>
    Public Sub SetzeINI(strKey As String, strWert As String)
        If Not File.Exists(INI) Then Starte()
        Dim lines = File.ReadAllLines(INI).Select(Function(l) If(l.StartsWith(strKey & "="), strKey & "=" & strWert, l))
        File.WriteAllLines(INI, lines)
    End Sub

    ''' <summary>
    ''' Legt eine leere Datei unter dem Ordner Medien an und gibt ihren Pfad zurück.
    ''' </summary>
    Public Function Datei(strPfad As String) As String
        Dim strDatei As String = Path.Combine(Medien, strPfad)
        Directory.CreateDirectory(Path.GetDirectoryName(strDatei))
        File.WriteAllText(strDatei, "")
        Return strDatei
    End Function

    Public ReadOnly Property Medien As String
        Get
            Return Path.Combine(Ordner, "Medien")
        End Get
    End Property

    ''' <summary>
    ''' Schreibt eine echte Matroska-Datei: zwei Minuten Stille mit deutscher Tonspur, aus einer WAV-
    ''' Datei mit mkvmerge.
    ''' </summary>
    Public Shared Sub Video(strDatei As String)
        Dim strWAV As String = strDatei & ".wav"
        Using w As New BinaryWriter(File.Create(strWAV))
            Dim intDaten As Integer = 120000
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + intDaten) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(1S) : w.Write(1S) : w.Write(1000) : w.Write(1000) : w.Write(1S) : w.Write(8S)
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(intDaten) : w.Write(Enumerable.Repeat(CByte(128), intDaten).ToArray)
        End Using
        Process.Start(New ProcessStartInfo("mkvmerge", "-q -o """ & strDatei & """ --language 0:ger """ & strWAV & """") With {.UseShellExecute = False}).WaitForExit()
        File.Delete(strWAV)
    End Sub

    Private Shared Function SucheProjekt() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(d.FullName, "src", "nfo4MP.vbproj"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

End Class
