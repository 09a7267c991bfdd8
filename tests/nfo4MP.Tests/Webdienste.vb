Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Startet den Stand-in der Webdienste (stubs/web) einmal für alle Tests, die ihn brauchen, auf
''' einem freien Port; die Programmläufe erreichen ihn über http_proxy.
''' </summary>
Public Class Webdienste
    Implements IDisposable

    Private ReadOnly Server As Process
    Public ReadOnly Proxy As String

    Public Sub New()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim intPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim strExe As String = Path.Combine(Programm.Projekt, "stubs", "web", "bin", Programm.Konfiguration, "net48", "Webdienste.exe")
        Server = Process.Start(New ProcessStartInfo("mono", """" & strExe & """ " & intPort) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Bereit As String = Server.StandardOutput.ReadLine()
        If Bereit Is Nothing Then Throw New Exception("Der Stand-in der Webdienste startet nicht.")
        Server.StandardOutput.ReadToEndAsync()
        Proxy = "http://127.0.0.1:" & intPort
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub

End Class

<CollectionDefinition("Webdienste")>
Public Class WebdiensteSammlung
    Implements ICollectionFixture(Of Webdienste)
End Class
