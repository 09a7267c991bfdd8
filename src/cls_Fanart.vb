''' <summary>
''' URL templates for fanart requests; callers replace $ID$, and the key is joined in at
''' construction.
''' </summary>
Class cls_Fanart

    Public API_Key As String = "api_key=YOUR_FANART_API_KEY"

    Public GetFanart_Movie As String = "http://webservice.fanart.tv/v3/movies/$ID$?" & API_Key
    Public GetFanart_Series As String = "http://webservice.fanart.tv/v3/tv/$ID$?" & API_Key

End Class
