Imports System
Imports MediaInfoDotNet
Module mMediaInfo

    Public Function GetMediaInfo(strFile As String) As cMediaInfo
        Dim MediaInfo As New MediaInfo
        Dim miifo As New cMediaInfo
        MediaInfo.Open(strFile)
        MediaInfo.Option_("Language", "de")

        Try
            ' Duration is in milliseconds, so 5400000 / 1000 / 60 gives 90 minutes. A non-numeric
            ' value leaves 0 and an empty language.
            miifo.Laufzeit = CInt(CInt(MediaInfo.Get_(StreamKind.General, 0, "Duration", _
                InfoKind.Text, InfoKind.Name)) / 1000 / 60)

            miifo.Sprache = MediaInfo.Get_(StreamKind.Audio, 0, "Language/String", _
                InfoKind.Text, InfoKind.Name)

        Catch ex As Exception
            miifo.Laufzeit = 0
            miifo.Sprache = ""
        End Try

        MediaInfo.Close()
        Return miifo
    End Function

End Module
