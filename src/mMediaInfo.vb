Imports System
Imports MediaInfoDotNet
''' <summary>
''' Reads a media file's running time in minutes and its first audio stream's language through
''' MediaInfo, returning both in a cMediaInfo and falling back to 0 and an empty language if reading
''' throws.
''' </summary>
Module mMediaInfo

    Public Function GetMediaInfo(strFile As String) As cMediaInfo
        Dim MediaInfo As New MediaInfo
        Dim miInfo As New cMediaInfo
        MediaInfo.Open(strFile)
        MediaInfo.Option_("Language", "de")

        Try
            ' Duration is in milliseconds, so 5400000 / 1000 / 60 gives 90 minutes. A non-numeric
            ' value leaves 0 and an empty language.
            miInfo.Laufzeit = CInt(CInt(MediaInfo.Get_(StreamKind.General, 0, "Duration", _
                InfoKind.Text, InfoKind.Name)) / 1000 / 60)

            miInfo.Sprache = MediaInfo.Get_(StreamKind.Audio, 0, "Language/String", _
                InfoKind.Text, InfoKind.Name)

        Catch ex As Exception
            miInfo.Laufzeit = 0
            miInfo.Sprache = ""
        End Try

        ' Runs after the Try, so the file is closed on both the normal and the fallback path.
        MediaInfo.Close()
        Return miInfo
    End Function

End Module
