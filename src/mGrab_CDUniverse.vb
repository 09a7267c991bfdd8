''' <summary>
''' Holds URL templates as public string fields; callers replace the $query$ or $id$ markers with a
''' search term or product id. A second class pairs a key string with a chapter search template.
''' </summary>
Class cls_CDUniverse
    Public AllowAdult As String = "http://www.cduniverse.com/warning.asp?wps=cb23&Decision=I+Agree+%2D+ENTER&CrossOver=&Referer=default%2Easp%3Fstyle%3Dice"
    Public FindMovies As String = "http://www.cduniverse.com/sresult.asp?HT_Search=TITLE&HT_Search_Info=$query$&style=ice"
    Public FindMovie As String = "http://www.cduniverse.com/productinfo.asp?pid=$id$&style=ice"
End Class
Class cls_ChapterDB
    Public API_Key As String = "YOUR_CHAPTERDB_API_KEY"
    Public FindChapters As String = "http://chapters-mock.example/chapters/search{$title$,sourceHash,duration,chapterCount,secondChapterTime}"
End Class
