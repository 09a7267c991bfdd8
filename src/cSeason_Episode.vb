''' <summary>
''' Gathers one season or episode's metadata as public fields: titles, ids, ratings, season and
''' episode numbers and viewing state. Actor and GuestStars start as empty lists, ready for adding,
''' while MediaInfo starts as Nothing until assigned.
''' </summary>
Friend Class cSeason_Episode
    Public ShowTitel As String
    Public Titel As String
    Public Jahr As Integer
    Public idTVDB As String
    Public idIMDB As String
    Public idTVDB_Season As String
    Public Beschreibung As String
    Public Erstaustrahlung As String
    Public Genres As String
    Public Produktion_Studio As String
    Public Rating As String
    Public Votes As String
    Public imdbRating As String
    Public imdbVotes As String
    Public FSK As String
    Public Status As String
    Public Season As Integer
    Public Episode As Integer
    Public PlayCount As String
    Public Watched As String
    Public Actor As New List(Of cCast)
    Public GuestStars As New List(Of cCast)
    Public MediaInfo As cMediaInfo
End Class
