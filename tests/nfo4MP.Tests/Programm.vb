Imports System.IO

''' <summary>
''' Startet das gebaute nfo4MP.exe unter mono aus einer eigenen Kopie der Build-Ausgabe, so dass
''' jeder Lauf seine eigene nfo4MP.ini hat.
''' </summary>
Public Class Programm

    Public ReadOnly Ordner As String = Path.Combine(Path.GetTempPath, "nfo4MP-" & Guid.NewGuid.ToString("N"))

    Public Shared ReadOnly Projekt As String = SucheProjekt()

    Public Sub New()
        Dim strBuild As String = Path.Combine(Projekt, "src", "bin", New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name, "net48")
        Directory.CreateDirectory(Ordner)
        For Each strDatei As String In Directory.GetFiles(strBuild)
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
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Ordner, "nfo4MP.exe") & """ " & String.Join(" ", Schalter.Select(Function(s) """" & s & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.RedirectStandardInput = True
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

    Private Shared Function SucheProjekt() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(d.FullName, "src", "nfo4MP.vbproj"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

End Class
