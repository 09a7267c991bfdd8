''' <summary>
''' Holds a media item's Laufzeit as an integer and its Sprache.
''' </summary>
Friend Class cMediaInfo
    Public Laufzeit As Integer
    Public Sprache As String
End Class
