''' <summary>
''' URL templates for movie search and movie details; callers replace $query$, $LANG$ and $id$.
''' Details always request German text plus releases, credits and images.
''' </summary>
Class cls_TMDB

    Public API_Key As String = "api_key=YOUR_TMDB_API_KEY"
    Public FindMovie As String = "https://api.themoviedb.org/3/search/movie?" & API_Key & "&query=$query$&search_type=phrase&language=$LANG$&include_adult=true"
    Public MovieInfo As String = "https://api.themoviedb.org/3/movie/$id$?" & API_Key & "&language=de&include_image_language=de,null&append_to_response=releases,credits,images"

End Class
