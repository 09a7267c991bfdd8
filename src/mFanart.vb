' Fetches artwork listings for a series or movie by id, turns the JSON reply into a DataSet
' through mMain helpers, picks image URLs from it and downloads them into a folder under fixed
' file names. The public fetch methods build the request from the shared cls_Fanart URL templates,
' then pass the DataSet to GetFanart or, for season posters, straight to GetFanartURL. The
' mMain.Einst image switches decide both what is downloaded and what FanartExist looks for.
Imports System.IO
Module mFanart
    Private wr As New cls_Fanart

    Public Sub GetFanart_Series(id As String, strFolder As String, strLang As String)
        ' The id fills every "$ID$" placeholder in the series template.
        Dim ds As DataSet = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest(wr.GetFanart_Series.Replace("$ID$", id))))
        GetFanart(ds, strFolder, strLang)
    End Sub

    Public Sub GetFanart_Movie(id As String, strFolder As String, strLang As String)
        Dim ds As DataSet = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest(wr.GetFanart_Movie.Replace("$ID$", id))))
        GetFanart(ds, strFolder, strLang)
    End Sub


    Public Sub GetFanart_Series_Season(id As String, strFolder As String, strLang As String, strSeason As String)
        ' Season posters are skipped when either the setting or the command-line image flag is
        ' off.
        If mMain.Einst.Image_TVShow_Season_Poster = False Or mMain.sCLI.Images = False Then Exit Sub
        Dim ds As DataSet = mMain.xml2ds(mMain.JSon2XML(mMain.WebRequest(wr.GetFanart_Series.Replace("$ID$", id))))
        If IsNothing(ds) Then Return

        ' Appending "|en" makes English the fallback: for "de" the lookup tries "de" rows, then
        ' "en".
        If strLang.ToLower <> "en" Then strLang += "|en"
        mMain.DownloadImage(GetFanartURL(ds, "seasonposter", strLang, strSeason), Path.Combine(strFolder, "poster.jpg"))
    End Sub

    Private Sub GetFanart(ds As DataSet, strFolder As String, strLang As String)
        If IsNothing(ds) Then Return

        If strLang.ToLower <> "en" Then strLang += "|en"
        ' Candidate tables are visited in the DataSet's own table order, not in the order written
        ' in this list.
        Dim strClearart As String = GetFanartURL(ds, "hdclearart|hdmovieclearart|clearart|movieclearart", strLang)
        Dim strClearlogo As String = GetFanartURL(ds, "hdmovielogo|hdtvlogo|movielogo|clearlogo", strLang)
        Dim strDisc As String = GetFanartURL(ds, "moviedisc|cdart", strLang)

        If strClearart <> "" AndAlso mMain.Einst.Image_ClearArt = True Then
            mMain.DownloadImage(strClearart, Path.Combine(strFolder, "clearart.png"))
        End If

        If strClearlogo <> "" AndAlso mMain.Einst.Image_ClearLogo = True Then
            mMain.DownloadImage(strClearlogo, Path.Combine(strFolder, "clearlogo.png"))
        End If

        If strDisc <> "" AndAlso mMain.Einst.Image_MovieDisc = True Then
            mMain.DownloadImage(strDisc, Path.Combine(strFolder, "disc.png"))
        End If
    End Sub


    ''' <summary>
    ''' With strSeason only rows of that season number are taken.
    ''' </summary>
    Private Function GetFanartURL(ds As DataSet, strSearch As String, strLang As String, Optional strSeason As String = "") As String
        Dim strURL As String = ""
        ' A table is searched when its name occurs anywhere in this pipe-delimited list, ignoring
        ' case.
        strSearch = "|" & strSearch & "|"
        For Each table As DataTable In ds.Tables
            If strSearch.ToLower.IndexOf(table.TableName.ToLower) > -1 Then
                ' Languages are tried in order within each table, so a later table with a
                ' first-language row loses to an earlier table with an English row.
                For Each strL As String In strLang.Split("|"c)
                    For Each dataRow As DataRow In table.Rows
                        ' The season is normalised through CInt, so "01" matches a row season of
                        ' "1"; a non-numeric season throws.
                        If mMain.drGetValue(dataRow, "lang").ToLower = strL.ToLower AndAlso (strSeason = "" OrElse mMain.drGetValue(dataRow, "season") = CInt(strSeason).ToString) Then
                            strURL = CStr(dataRow.Item("url"))
                            Return strURL
                        End If
                    Next
                Next
            End If
        Next
        ' Reached only without a match, returning "".
        Return strURL
    End Function

    ''' <summary>
    ''' Returns True when no art type is enabled, or when any one enabled type's file already exists
    ''' in strDir.
    ''' </summary>
    Public Function FanartExist(strDir As String) As Boolean
        Dim bolExist As Boolean = False

        If mMain.Einst.Image_ClearArt = False And mMain.Einst.Image_ClearLogo = False And mMain.Einst.Image_MovieDisc = False Then
            bolExist = True
        End If

        If (mMain.Einst.Image_ClearArt = True) AndAlso (File.Exists(Path.Combine(strDir, "clearart.png"))) Then
            bolExist = True
        End If

        If (mMain.Einst.Image_ClearLogo = True) AndAlso (File.Exists(Path.Combine(strDir, "clearlogo.png"))) Then
            bolExist = True
        End If

        If (mMain.Einst.Image_MovieDisc = True) AndAlso (File.Exists(Path.Combine(strDir, "disc.png"))) Then
            bolExist = True
        End If

        Return bolExist
    End Function

End Module
