' Renames a media file and every sibling sharing its base name after a naming schema whose
' {column} placeholders are filled from the neighbouring .nfo file. The .nfo is parsed into a
' DataSet, and either its movie table or its episodedetails table supplies the values. A backslash
' in the filled schema splits off a folder name, and the folder is moved after its files. Failed
' moves are silently ignored, so a run can leave some files renamed and others not.
Imports System.IO
Imports System.Text.RegularExpressions

Module mRename
    ' Benennt Datei um
    Sub Rename(strFile As String, strSchema As String)
        ' Does nothing unless the command-line rename switch converts to True.
        If Not CBool(sCLI.RenameFiles) Then Exit Sub
        Dim dsNFO As DataSet
        Dim strOrdner As String = Path.GetDirectoryName(strFile)
        Dim strNFO As String = Path.Combine(strOrdner, Path.GetFileNameWithoutExtension(strFile) + ".nfo")
        ' A file whose movie was not found has no .nfo and keeps its name.
        If Not File.Exists(strNFO) Then Exit Sub
        dsNFO = xml2ds(My.Computer.FileSystem.ReadAllText(strNFO))
        Dim strNewname As String = ""
        Dim bRenamed As Boolean = False
        ' Select Case True runs the first branch whose dsCheck is True, so movie wins over
        ' episodedetails; if neither matches, strNewname stays empty and the method exits below.
        Select Case True
            Case dsCheck(dsNFO, "movie", "", False)
                strNewname = strSchema
                For i As Integer = 0 To dsNFO.Tables("movie").Columns.Count - 1
                    Dim strSpalte As String = dsNFO.Tables("movie").Columns(i).ColumnName
                    ' Only the first row supplies movie values.
                    Dim strValue As String = dsNFO.Tables("movie").Rows(0)(strSpalte).ToString
                    ' Doubling "$" stops Regex.Replace from reading it as a substitution; the
                    ' match ignores case, so {Title} and {title} both fill.
                    strNewname = Regex.Replace(strNewname, "{" & strSpalte & "}", strValue.Replace("$", "$$"), RegexOptions.IgnoreCase)
                Next
            Case dsCheck(dsNFO, "episodedetails", "", False)
                strNewname = strSchema
                For i As Integer = 0 To dsNFO.Tables("episodedetails").Columns.Count - 1
                    Dim strSpalte As String = dsNFO.Tables("episodedetails").Columns(i).ColumnName
                    Dim strValue As String = dsNFO.Tables("episodedetails").Rows(0)(strSpalte).ToString
                    If strSpalte.ToLower = "season" Then
                        ' Pads seasons to two digits, e.g. "3" becomes "03"; a non-numeric value
                        ' makes CInt throw.
                        strValue = Format(CInt(strValue), "00")
                    End If
                    Dim strEPI_Length As String = "00"
                    ' More than one row means a multi-episode file, and every episode number is
                    ' joined with the configured separator.
                    If strSpalte.ToLower = "episode" AndAlso dsNFO.Tables("episodedetails").Rows.Count > 1 Then
                        strValue = ""
                        For Each row As DataRow In dsNFO.Tables("episodedetails").Rows
                            ' A number longer than two digits widens the padding, and the wider
                            ' width stays for the later rows.
                            If CStr(row(strSpalte)).Length > 2 Then strEPI_Length = New String("0"c, CStr(row(strSpalte)).Length)
                            strValue &= Einst.Rename_TVShow_EpisodeChar & Format(CInt(row(strSpalte)), strEPI_Length)
                        Next
                        ' Drops the first character, so with separator "E" episodes 1 and 2 give
                        ' "E01E02" and then "01E02".
                        strValue = strValue.Substring(1)
                    Else
                        ' A single episode is padded the same way: "7" becomes "07", "101" stays
                        ' "101".
                        If strValue.Length > 2 Then strEPI_Length = New String("0"c, strValue.Length)
                        If strSpalte.ToLower = "episode" Then strValue = Format(CInt(strValue), strEPI_Length)
                    End If
                    strNewname = Regex.Replace(strNewname, "{" & strSpalte & "}", strValue.Replace("$", "$$"), RegexOptions.IgnoreCase)
                Next
                strNewname = Regex.Replace(strNewname, "{Folder_Season}", Einst.Folder_Season.Replace("$", "$$"), RegexOptions.IgnoreCase)
        End Select
        If strNewname = "" Then Exit Sub
        Dim strDirTargetname As String = ""
        ' With "Show\S01E01", the folder becomes "Show" beside the current folder, and the file
        ' name becomes "S01E01".
        If strNewname.IndexOf("\") > -1 Then
            strDirTargetname = Path.Combine(Path.GetDirectoryName(strOrdner), CheckFileFolder(strNewname.Substring(0, strNewname.LastIndexOf("\"))))
            strNewname = CheckFileFolder(strNewname.Substring(strNewname.LastIndexOf("\") + 1))
        End If
        Dim dateien() As String = Directory.GetFiles(strOrdner, Path.GetFileNameWithoutExtension(strFile) + ".*")
        For Each sFile As String In dateien
            ' Everything after the base name is kept, so "Film.de.srt" keeps ".de.srt".
            Dim strEndung As String = Path.GetFileName(sFile).Substring(Path.GetFileNameWithoutExtension(strFile).Length)
            ' Targets stay in the original folder; the folder itself is moved only after all
            ' files.
            Dim strZiel As String = Path.Combine(strOrdner, CheckFileFolder(strNewname + strEndung))
            ' An existing target is never overwritten, so that file keeps its old name.
            If Not File.Exists(strZiel) Then
                If Not bRenamed Then
                    Status("Benenne um...", 6)
                    bRenamed = True
                End If
                Status("Alt: " & Path.GetFileName(sFile), 8)
                Status("Neu: " & Path.GetFileName(strNewname) & strEndung, 8)
                Try
                    ' A failed move is ignored and the loop continues with the next file.
                    File.Move(sFile, strZiel)
                Catch ex As Exception

                End Try
            End If
        Next
        ' Runs only when a folder part was derived and no folder of that name exists yet; a
        ' failure leaves the folder in place.
        If strDirTargetname <> "" AndAlso Not Directory.Exists(strDirTargetname) Then
            Try
                Directory.Move(strOrdner, strDirTargetname)
            Catch ex As Exception

            End Try
        End If
    End Sub

End Module
