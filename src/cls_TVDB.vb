''' <summary>
''' URL templates for series lookups; callers replace $query$ and $id$, and GetSeries expects a
''' language code appended at its end.
''' </summary>
Class cls_TVDB
    Public API_Key As String = "/api/YOUR_TVDB_API_KEY/"
    Public Language As String = "http://thetvdb.com" & API_Key & "languages.xml"
    Public GetSeries As String = "http://thetvdb.com/api/GetSeries.php?seriesname=$query$&language="
    Public GetSerie As String = "http://thetvdb.com" & API_Key & "series/$id$/all/"
End Class
