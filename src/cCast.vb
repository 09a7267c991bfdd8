''' <summary>
''' Holds one cast entry's Name, Character and Profil as plain strings.
''' </summary>
Friend Class cCast
    Public Name As String
    Public Character As String
    Public Profil As String
End Class
