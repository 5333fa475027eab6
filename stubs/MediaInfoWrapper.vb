' Stand-in for MediaInfoWrapper, a .NET wrapper of the MediaInfo library: only what
' MediaInfo.GetInfo calls, handed on to Debian's libmediainfo (libmediainfo.so.0).
Imports System.Runtime.InteropServices

Namespace Global.MediaInfoWrapper
    Public Class MediaInfo
        Public ReadOnly General, Video, Audio, Text As List(Of StreamInfo)
        Public ReadOnly GeneralCount, VideoCount, AudioCount, TextCount As Integer

        Public Sub New(ByVal File As String)
            Dim handle As IntPtr = MediaInfoA_New()
            Try
                MediaInfoA_Open(handle, File)
                General = ReadStreams(handle, 0, "General")
                Video = ReadStreams(handle, 1, "Video")
                Audio = ReadStreams(handle, 2, "Audio")
                Text = ReadStreams(handle, 3, "Text")
            Finally
                MediaInfoA_Close(handle)
                MediaInfoA_Delete(handle)
            End Try
            GeneralCount = General.Count
            VideoCount = Video.Count
            AudioCount = Audio.Count
            TextCount = Text.Count
        End Sub

        Private Shared Function ReadStreams(ByVal handle As IntPtr, ByVal kind As Integer, ByVal title As String) As List(Of StreamInfo)
            Dim streams As New List(Of StreamInfo)
            For n As Integer = 0 To MediaInfoA_Count_Get(handle, kind, New IntPtr(-1)).ToInt32 - 1
                Dim stream As New IntPtr(n)
                Dim field = Function(parameter As String) Marshal.PtrToStringAnsi(MediaInfoA_Get(handle, kind, stream, parameter, 1, 0))
                Dim item = Function(i As Integer, infoKind As Integer) Marshal.PtrToStringAnsi(MediaInfoA_GetI(handle, kind, stream, New IntPtr(i), infoKind))
                Dim s As New StreamInfo With {.Format = field("Format"), .FormatExtensions = field("Format/Extensions"), .PlayTime = field("Duration"), .FileSize = field("FileSize")}
                ' The stream's report: each field that MediaInfo shows in its own report (options
                ' starting with "Y") and that has a value.
                Dim sb As New System.Text.StringBuilder(title & vbCrLf)
                For i As Integer = 0 To MediaInfoA_Count_Get(handle, kind, stream).ToInt32 - 1
                    If item(i, 1) <> "" AndAlso item(i, 3).StartsWith("Y") Then sb.AppendLine(item(i, 4).PadRight(32) & ": " & item(i, 1))
                Next
                s.Inform = sb.ToString
                streams.Add(s)
            Next
            Return streams
        End Function

        Private Declare Ansi Function MediaInfoA_New Lib "libmediainfo.so.0" () As IntPtr
        Private Declare Ansi Function MediaInfoA_Open Lib "libmediainfo.so.0" (ByVal handle As IntPtr, ByVal file As String) As IntPtr
        Private Declare Ansi Sub MediaInfoA_Close Lib "libmediainfo.so.0" (ByVal handle As IntPtr)
        Private Declare Ansi Sub MediaInfoA_Delete Lib "libmediainfo.so.0" (ByVal handle As IntPtr)
        Private Declare Ansi Function MediaInfoA_Count_Get Lib "libmediainfo.so.0" (ByVal handle As IntPtr, ByVal kind As Integer, ByVal stream As IntPtr) As IntPtr
        Private Declare Ansi Function MediaInfoA_Get Lib "libmediainfo.so.0" (ByVal handle As IntPtr, ByVal kind As Integer, ByVal stream As IntPtr, ByVal parameter As String, ByVal infoKind As Integer, ByVal searchKind As Integer) As IntPtr
        Private Declare Ansi Function MediaInfoA_GetI Lib "libmediainfo.so.0" (ByVal handle As IntPtr, ByVal kind As Integer, ByVal stream As IntPtr, ByVal parameter As IntPtr, ByVal infoKind As Integer) As IntPtr
    End Class

    Public Class StreamInfo
        Public Format, FormatExtensions, PlayTime, FileSize, Inform As String
    End Class
End Namespace
