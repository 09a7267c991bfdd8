''' <summary>
''' Holds one crew entry's Name, Job and Profil as plain strings.
''' </summary>
Friend Class cCrew
    Public Name As String
    Public Job As String
    Public Profil As String
End Class
