' Stand-in for the MediaInfoDotNet wrapper, which no package registry serves: only the members that
' mMediaInfo calls, handing on to Debian's libmediainfo (package libmediainfo0v5) through its UTF-8
' entry points.
Imports nfo4MP

Namespace Global.MediaInfoDotNet

    Public Class MediaInfo

        Private Declare Function MediaInfoA_New Lib "libmediainfo.so.0" () As IntPtr
        Private Declare Function MediaInfoA_Open Lib "libmediainfo.so.0" (Handle As IntPtr, FileName As String) As UIntPtr
        Private Declare Function MediaInfoA_Option Lib "libmediainfo.so.0" (Handle As IntPtr, Option_ As String, Value As String) As IntPtr
        Private Declare Function MediaInfoA_Get Lib "libmediainfo.so.0" (Handle As IntPtr, StreamKind As Integer, StreamNumber As UIntPtr, Parameter As String, KindOfInfo As Integer, KindOfSearch As Integer) As IntPtr
        Private Declare Sub MediaInfoA_Close Lib "libmediainfo.so.0" (Handle As IntPtr)

        Private Handle As IntPtr = MediaInfoA_New()

        Public Function Open(FileName As String) As Integer
            Return CInt(MediaInfoA_Open(Handle, FileName).ToUInt32)
        End Function

        Public Function Option_(strOption As String, Optional Value As String = "") As String
            Return Runtime.InteropServices.Marshal.PtrToStringAnsi(MediaInfoA_Option(Handle, strOption, Value))
        End Function

        Public Function Get_(Kind As StreamKind, StreamNumber As Integer, Parameter As String, KindOfInfo As InfoKind, KindOfSearch As InfoKind) As String
            Return Runtime.InteropServices.Marshal.PtrToStringAnsi(MediaInfoA_Get(Handle, Kind, New UIntPtr(CUInt(StreamNumber)), Parameter, KindOfInfo, KindOfSearch))
        End Function

        Public Sub Close()
            MediaInfoA_Close(Handle)
        End Sub

    End Class

End Namespace
