''' <summary>
''' Web address to fetch from and local file path to save to, for each fanart and poster of a movie
''' and its collection.
''' </summary>
Class cImages

    Public Web_Fanart As String
    Public Web_Poster As String

    Public Web_MovieSet_Fanart As String
    Public Web_MovieSet_Poster As String

    Public File_Fanart As String
    Public File_Poster As String

    Public File_MovieSet_Fanart As String
    Public File_MovieSet_Poster As String

End Class
