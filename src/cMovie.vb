''' <summary>
''' Collects what is gathered about one movie: titles, ids, texts, ratings and votes kept as
''' strings, plus cast and crew lists and an image record that start empty, and media info that
''' stays Nothing until assigned.
''' </summary>
Class cMovie

    Public Titel As String
    Public Jahr As Integer
    Public idTMDB As String
    Public idIMDB As String
    Public Original_Titel As String
    Public Sorttitle As String
    Public Beschreibung As String
    Public Veröffentlicht As String
    Public Tagline As String
    Public Genres As String
    Public Produktion_Studio As String
    Public Produktion_Land As String
    Public Laufzeit As String
    Public url_FindString As String
    Public imdbRating As String
    Public imdbVotes As String
    Public tmdbRating As String
    Public tmdbVotes As String
    Public FSK As String
    Public Collection As String
    Public ExtraInfo As String

    Public Cast As New List(Of cCast)
    Public Crew As New List(Of cCrew)

    Public MediaInfo As cMediaInfo
    Public Images As New cImages

End Class
