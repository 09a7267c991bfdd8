''' <summary>
''' Holds the settings read from the INI file at startup: output file names, season folder names,
''' rename patterns and one on/off switch per image kind. Main fills one shared instance through
''' Einstellungen_lesen before any scan, so every field has a value from the file or its default.
''' </summary>
Class Einstellungen

    Public File_Backdrop As String
    Public File_Cover As String
    Public File_MovieSet_Poster As String
    Public File_MovieSet_Fanart As String
    Public File_NFO As String

    Public Folder_Season As String
    Public Folder_Season_Special As String

    Public Rename_Movie As String
    Public Rename_TVShow As String
    Public Rename_TVShow_EpisodeChar As String

    Public Image_MovieCover As Boolean
    Public Image_MovieBackdrop As Boolean
    Public Image_ClearLogo As Boolean
    Public Image_ClearArt As Boolean
    Public Image_MovieSet_Poster As Boolean
    Public Image_MovieSet_Fanart As Boolean
    Public Image_MovieDisc As Boolean

    Public Image_TVShowFanart As Boolean
    Public Image_TVShowPoster As Boolean
    Public Image_TVShowBanner As Boolean
    Public Image_TVShowEpisode As Boolean
    Public Image_TVShow_Season_Poster As Boolean

End Class
