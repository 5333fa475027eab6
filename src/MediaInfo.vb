Imports Zenvitor.CommUtilities

''' <summary>
''' Holds summary fields and a combined stream report for one media file. Instances come from
''' GetInfo, which reads them through MediaInfoWrapper and falls back to running the external
''' encoder when no numeric duration is given.
''' </summary>
Public Class MediaInfo

    Public Sub New()
    End Sub

    Public Property FileName As String = String.Empty
    Public Property [Format] As String = String.Empty
    Public Property FormatExtensions As String = String.Empty
    ''' <summary>
    ''' Whole seconds. It stays 0 when neither source yields a duration, and DurationString then
    ''' stays empty.
    ''' </summary>
    Public Property Duration As Integer = 0
    Public Property DurationString As String = String.Empty
    Public Property Size As Int64 = 0
    Public Property SizeString As String = String.Empty

    ''' <summary>
    ''' Set only at the very end of reading. An exception in any earlier step leaves it empty.
    ''' </summary>
    Friend Property Infomation As String = String.Empty

    Public Shared Function GetInfo(ByVal [file] As String) As MediaInfo
        ' Nothing only for a missing file. If reading throws, a partly filled instance is still
        ' returned.
        If Not System.IO.File.Exists([file]) Then
            Return Nothing
        End If

        Dim _info As New MediaInfo

        Try
            _info.FileName = [file]

            ' Only the first general stream supplies Format, extensions, PlayTime and FileSize. If
            ' there is no general entry, the exception lands in the Catch and only FileName is
            ' set.
            Dim mediainfo As New MediaInfoWrapper.MediaInfo([file])
            With mediainfo
                _info.Format = .General(0).Format
                _info.FormatExtensions = .General(0).FormatExtensions

                Dim s As String = .General(0).PlayTime
                If IsNumeric(s) Then
                    ' PlayTime is treated as milliseconds. For example, "215400" becomes 215
                    ' seconds.
                    _info.Duration = CInt(CDbl(s) / 1000)
                    _info.DurationString = CommUtilities.Utils.FormatTimeFromSecond2String(_info.Duration, False)
                Else
                    ' Fallback when PlayTime is not numeric. It is 0 when the encoder output holds
                    ' no duration.
                    _info.Duration = _info.GetDurationByFFmpeg([file])
                    If _info.Duration > 0 Then
                        _info.DurationString = CommUtilities.Utils.FormatTimeFromSecond2String(_info.Duration, False)
                    End If
                End If

                s = .General(0).FileSize
                If IsNumeric(s) Then
                    _info.Size = CLng(s)
                    _info.SizeString = CommUtilities.Utils.FormatSizeFromByte(_info.Size, 2)
                End If

                Dim sb As New System.Text.StringBuilder
                ' Collects the Inform text of every general, video, audio and text stream.
                For i As Integer = 0 To .GeneralCount - 1
                    sb.AppendLine(.General(i).Inform)
                Next
                If .VideoCount > 0 Then
                    For i As Integer = 0 To .VideoCount - 1
                        sb.AppendLine(.Video(i).Inform)
                    Next
                End If
                If .AudioCount > 0 Then
                    For i As Integer = 0 To .AudioCount - 1
                        sb.AppendLine(.Audio(i).Inform)
                    Next
                End If
                If .TextCount > 0 Then
                    For i As Integer = 0 To .TextCount - 1
                        sb.AppendLine(.Text(i).Inform)
                    Next
                End If
                _info.Infomation = sb.ToString
            End With
        Catch ex As Exception
            ' The error is logged, not rethrown, so the caller still gets whatever was filled in
            ' before it.
            Logger.Log.e(ex)
        End Try

        Return _info
    End Function


    ''' <summary>
    ''' Reset on each call and filled by OutputDataHandler from both streams.
    ''' </summary>
    Private m_ffmpegOutput As System.Text.StringBuilder = Nothing
    Private Function GetDurationByFFmpeg(ByVal file As String) As Integer
        Try
            ' Each call starts with a fresh builder, so output from an earlier run cannot leak
            ' into this parse.
            m_ffmpegOutput = New System.Text.StringBuilder

            Dim _process As New Process()
            With _process.StartInfo
                .FileName = Config.ffmpegName
                .UseShellExecute = False
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                .CreateNoWindow = True
                .WorkingDirectory = Windows.Forms.Application.StartupPath
                ' Gives only an input, so the encoder prints the input details and exits. Its exit
                ' code is not checked.
                .Arguments = String.Format("-i ""{0}""", file)
            End With

            ' Both streams feed one handler, so the parse below sees every line whichever stream
            ' carries the input details.
            AddHandler _process.OutputDataReceived, New DataReceivedEventHandler(AddressOf OutputDataHandler)
            AddHandler _process.ErrorDataReceived, New DataReceivedEventHandler(AddressOf OutputDataHandler)

            With _process
                .Start()

                ' These asynchronous reads must start after Start. Draining both pipes while
                ' waiting keeps the child from blocking on a full pipe.
                .BeginOutputReadLine()
                .BeginErrorReadLine()
                ' The parameterless WaitForExit also waits for the redirected streams to reach end
                ' of file, so the builder is complete before it is read. It has no timeout, so a
                ' process that never exits blocks here.
                .WaitForExit()
                .Dispose()
            End With

            If m_ffmpegOutput.Length > 0 Then
                Dim _s As String = m_ffmpegOutput.ToString()

                ' The first pattern finds the Duration line and the second keeps its h:m:s digits.
                Dim match As String = CommUtilities.Utils.RegexGet(_s, {"Duration[\s\:]+[\d\:]+", "\d+[\d\:]+\d"}, True)
           
                If Not String.IsNullOrEmpty(match) Then
                    Return CommUtilities.Utils.FormatTimeFromString2Second(match)
                End If
            End If

        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' Reached when there is no output, no match, or an error.
        Return 0
    End Function


    ''' <summary>
    ''' Called once per received line. At the end of a stream, Data is Nothing, and the empty check
    ''' skips it. Trimming removes the indentation of nested detail lines.
    ''' </summary>
    Private Sub OutputDataHandler(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
        Try
            If Not String.IsNullOrEmpty(outLine.Data) Then
                Dim data As String = outLine.Data.Trim
                m_ffmpegOutput.AppendLine(data)
            End If

        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub
End Class
