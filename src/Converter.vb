' Converts one media file, or a batch of files, to audio by running an external encoder process
' with ffmpeg-style arguments, and can also join a batch into one file. A constructor stores the
' job in a single ConverterEventArgs. StartConvert then runs start_convert_file or
' start_convert_files, either inline or on a new thread. Each pass starts a process from
' CreateProcess and blocks until it exits. Meanwhile OutputDataHandler turns the process's output
' lines into TotalSeconds and CurrentSeconds, which UpdateProgress and UpdateState publish through
' the two events. In merge mode each input is first encoded into a temporary folder, and
' start_merge_files then concatenates the pieces and deletes that folder.
Imports System.Threading
Imports System.IO
Imports Zenvitor.CommUtilities

Imports Zenvitor.Utils.ID3

Public Class Converter
    ''' <summary>
    ''' Holds the process for the pass that is running now, so that StopConvert can kill it from
    ''' another thread.
    ''' </summary>
    Private m_process As Process = Nothing
    Private m_files As String() = Nothing
    ''' <summary>
    ''' Set only when StartConvert runs the work in the background; a call that waits leaves the
    ''' previous value here.
    ''' </summary>
    Private m_thread As Thread = Nothing
    ''' <summary>
    ''' Every event receives this same object, changed in place between events, so a listener that
    ''' keeps a reference sees later values.
    ''' </summary>
    Private m_eventArgs As ConverterEventArgs = Nothing
    ''' <summary>
    ''' Set by StopConvert and read by the batch loop only after each file's process has finished.
    ''' </summary>
    Private m_stopped As Boolean = False

    Public Shared ReadOnly Property OutputFormats() As String()
        Get
            ' A new array is built on each call, so changing a returned array does not affect
            ' later callers.
            Return New String() {"MP3", "MP2", "M4A", "WMA", "AAC", "AC3", "FLAC", "WAV"}
        End Get
    End Property

    Public Shared ReadOnly Property OutputQuality() As String()
        Get
            Return New String() {"High", "Standard", "Low"}
        End Get
    End Property

    ''' <summary>
    ''' 选择多个本地视频文件
    ''' </summary>
    Public Shared Function GetLocalFiles(Optional ByVal FormatDescription As String = "") As String()
        ' Returns the chosen paths, or Nothing when the dialog is cancelled or an exception is
        ' logged.
        Try
            Dim ofd As New Windows.Forms.OpenFileDialog
            With ofd
                .Filter = Config.AllMediaFilter("")
                .Multiselect = True
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Return .FileNames
                End If
            End With
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only files whose MediaInfo is readable and reports a positive duration. Returns an
    ''' empty array when none qualify, and Nothing for a null input or any exception.
    ''' </summary>
    Public Shared Function GetMediaInfos(ByVal Files As String()) As MediaInfo()
        Try
            If Not Files Is Nothing Then
                Dim infos As New List(Of MediaInfo)
                For Each file As String In Files
                    Dim _info As MediaInfo = MediaInfo.GetInfo(file)
                    If Not _info Is Nothing AndAlso _info.Duration > 0 Then
                        infos.Add(_info)
                    End If
                Next
                Return infos.ToArray()
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    Public Event onConvertStateChanged(ByVal sender As Converter, ByVal e As ConverterEventArgs)
    Public Event onConvertProgressChanged(ByVal sender As Converter, ByVal e As ConverterEventArgs)
    ''' <summary>
    ''' On STATE_COMPLETED the progress event is raised first, with Progress forced to 100, and the
    ''' state event follows; other states raise only the state event.
    ''' </summary>
    Private Sub UpdateState(ByVal state As enumConvertState)
        m_eventArgs.State = state
        If state = enumConvertState.STATE_COMPLETED Then
            m_eventArgs.Progress = 100
            RaiseEvent onConvertProgressChanged(Me, m_eventArgs)
        End If
        RaiseEvent onConvertStateChanged(Me, m_eventArgs)
    End Sub

    Private Sub UpdateProgress()
        Dim _Progress As Integer = 0
        If m_eventArgs.TotalSeconds > 0 Then
            ' For example, CurrentSeconds 45 of TotalSeconds 180 gives 25. One of three gives
            ' 33.33, which CInt makes 33. Progress stays 0 until a duration is known.
            _Progress = CInt(Math.Round(m_eventArgs.CurrentSeconds / m_eventArgs.TotalSeconds * 100, 2))
        End If
        m_eventArgs.Progress = _Progress

        RaiseEvent onConvertProgressChanged(Me, m_eventArgs)
    End Sub

    ''' <summary>
    ''' Shell execution is turned off because redirecting output needs it. Both streams go to one
    ''' handler because the encoder's duration and progress lines may arrive on either.
    ''' </summary>
    Private Function CreateProcess() As Process
        Dim _process As New Process
        With _process.StartInfo
            .FileName = Config.ffmpegName
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .CreateNoWindow = True
            .WorkingDirectory = Windows.Forms.Application.StartupPath
        End With

        AddHandler _process.OutputDataReceived, New DataReceivedEventHandler(AddressOf OutputDataHandler)
        AddHandler _process.ErrorDataReceived, New DataReceivedEventHandler(AddressOf OutputDataHandler)
        Return _process
    End Function


    ''' <summary>
    ''' Single-file job: it creates the output file's folder. FileName and OutputFile are set here,
    ''' which sends StartConvert to start_convert_file.
    ''' </summary>
    Public Sub New(ByVal InputFile As String, ByVal OutputFile As String, ByVal OutputFormat As String, ByVal Quality As enumOutputQuality, Optional ByVal AdditionalArgs As String = "")
        Dim _dir As String

        m_eventArgs = New ConverterEventArgs

        _dir = Path.GetDirectoryName(OutputFile)
        If Not Directory.Exists(_dir) Then
            Directory.CreateDirectory(_dir)
        End If

        m_eventArgs.OutputFormat = OutputFormat
        m_eventArgs.OutputTempFormat = OutputFormat
        m_eventArgs.Quality = Quality
        m_eventArgs.FileName = InputFile
        m_eventArgs.OutputFile = OutputFile
        m_eventArgs.MergeFiles = False
        m_eventArgs.AdditionalArgs = AdditionalArgs
    End Sub

    ''' <summary>
    ''' Batch job: it creates OutputDir. FileName is left unset, so StartConvert always goes to
    ''' start_convert_files.
    ''' </summary>
    Public Sub New(ByVal InputFiles As String(), ByVal OutputDir As String, ByVal OutputFormat As String, ByVal Quality As enumOutputQuality, ByVal MergeFiles As Boolean, Optional ByVal AdditionalArgs As String = "")
        m_eventArgs = New ConverterEventArgs

        If Not Directory.Exists(OutputDir) Then
            Directory.CreateDirectory(OutputDir)
        End If

        m_files = InputFiles

        m_eventArgs.OutputFormat = OutputFormat
        m_eventArgs.OutputTempFormat = OutputFormat
        m_eventArgs.Quality = Quality
        m_eventArgs.OutputDir = OutputDir
        m_eventArgs.MergeFiles = MergeFiles
        m_eventArgs.AdditionalArgs = AdditionalArgs
    End Sub
  

    ''' <summary>
    ''' These two values become the -ac and -ar options of every encoder pass, so set them before
    ''' StartConvert.
    ''' </summary>
    Public Property AudioChannel As Integer = 2
    Public Property AudioSamplingRate As Integer = 44100

    ''' <summary>
    ''' Clears the per-run counters and flags. With WaitForExit True the conversion, and any merge,
    ''' runs on the caller's thread and finishes before this returns.
    ''' </summary>
    Public Sub StartConvert(Optional ByVal WaitForExit As Boolean = False, Optional ByVal CopyID3Tags As Boolean = False)
        m_stopped = False
        m_eventArgs.CopyID3Tags = CopyID3Tags
        m_eventArgs.IsMerging = False
        m_eventArgs.CurrentSeconds = 0
        m_eventArgs.TotalSeconds = 0
        m_eventArgs.Progress = 0

        ' Only the single-file constructor sets FileName and OutputFile before a first start and
        ' leaves m_files empty. The array constructor goes to start_convert_files, every time.
        If m_files Is Nothing AndAlso Not String.IsNullOrEmpty(m_eventArgs.FileName) AndAlso Not String.IsNullOrEmpty(m_eventArgs.OutputFile) AndAlso Not m_eventArgs.MergeFiles Then
            If WaitForExit Then
                start_convert_file()
            Else
                m_thread = New Thread(New ThreadStart(AddressOf start_convert_file))
                m_thread.Start()
            End If
            Return
        End If
       
        If WaitForExit Then
            start_convert_files()
        Else
            m_thread = New Thread(New ThreadStart(AddressOf start_convert_files))
            m_thread.Start()
        End If
    End Sub

    Public Sub StopConvert()
        ' The batch ends after the current file. The process is killed before the thread is aborted
        ' so the worker's WaitForExit returns. STATE_STOPPED is raised even when nothing was running.
        m_stopped = True
        If Not m_process Is Nothing AndAlso Not m_process.HasExited Then
            m_process.Kill()
        End If
        Try
            If Not m_thread Is Nothing AndAlso m_thread.IsAlive Then
                m_thread.Abort()
            End If
        Catch ex As Exception

        End Try

        UpdateState(enumConvertState.STATE_STOPPED)
    End Sub

    ''' <summary>
    ''' Maps the quality setting to a bitrate option; for example, Standard with MP3 gives " -ab
    ''' 128k ".
    ''' </summary>
    Private Function get_audio_bitrate() As String
        Dim _audio_bitrate As String = ""
        Select Case m_eventArgs.Quality
            Case enumOutputQuality.High
                _audio_bitrate = String.Format(" -ab {0}k ", 320)
            Case enumOutputQuality.Standard
                _audio_bitrate = String.Format(" -ab {0}k ", 128)
            Case enumOutputQuality.Low
                _audio_bitrate = String.Format(" -ab {0}k ", 96)
        End Select


        ' These formats never get a bitrate option, whatever the quality.
        Select Case m_eventArgs.OutputFormat.ToLower
            Case "wav", "ogg", "flac"
                _audio_bitrate = ""
        End Select
        Return _audio_bitrate
    End Function

    Private Sub start_convert_files()
        Try
            Dim _audio_bitrate As String = get_audio_bitrate()
            Dim outputFiles As New List(Of String)

            ' This path is computed for every batch, but the folder is only created, used and
            ' deleted in merge mode.
            Dim _temp_dir As String = Path.Combine(m_eventArgs.OutputDir, "temp_" & CommUtilities.Utils.GetFilenameFromTime(True, ""))

            If m_eventArgs.MergeFiles Then
                UpdateState(enumConvertState.STATE_MERGEING)
                If Not Directory.Exists(_temp_dir) Then
                    Directory.CreateDirectory(_temp_dir)
                End If

                Dim notSureFormats As String() = {"aac", "m4a", "wma", "wav", "flac"}
                ' Pieces for these formats are encoded as mp3 first. start_merge_files then
                ' concatenates them and re-encodes the result to the requested format.
                ' StartConvert does not restore OutputTempFormat.
                If Array.IndexOf(notSureFormats, m_eventArgs.OutputFormat.ToLower.Trim) <> -1 Then
                    m_eventArgs.OutputTempFormat = "mp3"
                End If
            End If

            UpdateState(enumConvertState.STATE_CONVERTING)
            For Each file As String In m_files
                m_eventArgs.FileName = file
                m_process = CreateProcess()
                ' Raised again for each file so that listeners see the new FileName.
                UpdateState(enumConvertState.STATE_CONVERTING)

                Dim _real_output_file As String = ""
                If m_eventArgs.MergeFiles Then
                    ' Temporary piece names come from the time helper, with any apostrophes
                    ' removed.
                    Dim _filename As String = String.Format("{0}.{1}", CommUtilities.Utils.GetFilenameFromTime(True, ""), m_eventArgs.OutputTempFormat.ToLower).Replace("'", "")
                    _real_output_file = Path.Combine(_temp_dir, _filename)
                Else
                    Dim _filename As String = String.Format("{0}.{1}", IO.Path.GetFileNameWithoutExtension(file), m_eventArgs.OutputTempFormat.ToLower).Replace("'", "")
                    ' Keeps the input's base name and swaps the extension. For example, song.wav
                    ' converted to MP3 becomes OutputDir\song.mp3, and GetNoDuplicateName may
                    ' change that name.
                    _real_output_file = CommUtilities.Utils.GetNoDuplicateName(Path.Combine(m_eventArgs.OutputDir, _filename))
                End If

                Dim _exArgs As String = ""
                Select Case m_eventArgs.OutputTempFormat.ToLower
                    Case "aac"
                        ' AAC output is written in an mp4 container.
                        _exArgs = " -f mp4 "
                End Select
                ' -vn drops any video stream and -y overwrites an existing output file.
                Dim _args As String = String.Format("-i ""{0}"" {1} -ac {2} -ar {3} {4} -vn {5} -y ""{6}""", file, _audio_bitrate, AudioChannel, Me.AudioSamplingRate, m_eventArgs.AdditionalArgs, _exArgs, _real_output_file)
                With m_process
                    .StartInfo.Arguments = _args
                    .Start()

                    ' Asynchronous reads can only begin after Start; they feed OutputDataHandler
                    ' while WaitForExit blocks.
                    .BeginOutputReadLine()
                    .BeginErrorReadLine()
                    .WaitForExit()

                    Dim status As Integer = .ExitCode

                    ' If a file fails, STATE_ERROR is raised and the loop goes on, so a merge
                    ' joins only the pieces that succeeded.
                    If status = 0 Then
                        If m_eventArgs.MergeFiles Then
                            outputFiles.Add(_real_output_file)
                        Else
                            writeID3Tag(file, _real_output_file)
                        End If
                        ' Each successful file raises STATE_COMPLETED with Progress 100, even
                        ' inside a batch.
                        m_eventArgs.OutputFile = _real_output_file
                        UpdateState(enumConvertState.STATE_COMPLETED)
                    Else
                        UpdateState(enumConvertState.STATE_ERROR)
                    End If
                  
                End With

                m_process.Dispose()

                ' A stopped batch skips the remaining files and the merge.
                If m_stopped Then
                    Return
                End If
            Next

            If m_eventArgs.MergeFiles Then
                start_merge_files(outputFiles, _temp_dir)
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        
    End Sub

    ''' <summary>
    ''' Converts FileName to OutputFile in one pass, copying tags only when the exit code is 0.
    ''' </summary>
    Private Sub start_convert_file()
        Try
            m_process = CreateProcess()
            UpdateState(enumConvertState.STATE_CONVERTING)

            Dim _audio_bitrate As String = get_audio_bitrate()

            Dim _exArgs As String = ""
            Select Case m_eventArgs.OutputTempFormat.ToLower
                Case "aac"
                    _exArgs = " -f mp4 "
            End Select
            Dim _args As String = String.Format("-i ""{0}"" {1} -ac {2} -ar {3} {4} -vn {5} -y ""{6}""", m_eventArgs.FileName, _audio_bitrate, AudioChannel, Me.AudioSamplingRate, m_eventArgs.AdditionalArgs, _exArgs, m_eventArgs.OutputFile)
            With m_process
                .StartInfo.Arguments = _args
                .Start()

                .BeginOutputReadLine()
                .BeginErrorReadLine()
                .WaitForExit()

                Dim status As Integer = .ExitCode

                If status = 0 Then
                    writeID3Tag(m_eventArgs.FileName, m_eventArgs.OutputFile)
                    UpdateState(enumConvertState.STATE_COMPLETED)
                Else
                    UpdateState(enumConvertState.STATE_ERROR)
                End If

            End With

            m_process.Dispose()
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Joins the converted pieces into one output file. It uses either one pass with stream copy,
    ''' or two passes when the pieces were encoded in a different temporary format.
    ''' </summary>
    Private Sub start_merge_files(ByVal files As List(Of String), ByVal tempDir As String)
        m_eventArgs.IsMerging = True
        m_eventArgs.CurrentSeconds = 0
        m_eventArgs.FileName = String.Empty
        UpdateState(enumConvertState.STATE_MERGEING)

        Dim exArgs As String
        Dim _audio_bitrate As String = get_audio_bitrate()
        ' The output is named after the first original input. For example, song.mp4 merged to MP3
        ' gives OutputDir\song-merge.mp3, adjusted by GetNoDuplicateName.
        Dim _outputFilename As String = String.Format("{0}-merge.{1}", IO.Path.GetFileNameWithoutExtension(m_files(0)), m_eventArgs.OutputFormat.ToLower)
        _outputFilename = CommUtilities.Utils.GetNoDuplicateName(Path.Combine(m_eventArgs.OutputDir, _outputFilename))
        Dim _files As String = String.Empty
        Dim _totalseconds As Integer = 0
        Dim mediainfos As New List(Of MediaInfo)
        For Each file As String In files
            Dim _mediainfo As MediaInfo = MediaInfo.GetInfo(file)
            mediainfos.Add(_mediainfo)
            _totalseconds += _mediainfo.Duration
            ' Builds the concat input list; for example, pieces a.mp3 and b.mp3 give "a.mp3|b.mp3"
            ' once the trailing separator is trimmed.
            _files &= file & "|"
        Next
        _files = _files.Trim("|"c)
        ' The summed duration is set here because OutputDataHandler ignores duration lines while
        ' IsMerging is set.
        m_eventArgs.TotalSeconds = _totalseconds

        ' When the temporary and final formats match, this single stream-copy pass writes straight
        ' to the final file.
        exArgs = String.Format("-i ""concat:{0}"" {1} -acodec copy -ac {2} -ar {3} {4} -vn -y  ""{5}""", _files, _audio_bitrate, AudioChannel, Me.AudioSamplingRate, m_eventArgs.AdditionalArgs, _outputFilename)
        m_process = CreateProcess()
        Dim _outputFile As String = Path.Combine(tempDir, CommUtilities.Utils.GetFilenameFromTime(True, "") & "-merge." & m_eventArgs.OutputTempFormat)
        If m_eventArgs.OutputTempFormat.ToLower <> m_eventArgs.OutputFormat.ToLower Then
            ' First pass: the pieces are concatenated by stream copy into one temporary file that
            ' is still in the temporary format.
            exArgs = String.Format("-i ""concat:{0}"" -acodec copy -y ""{1}""", _files, _outputFile)
            With m_process
                .StartInfo.Arguments = exArgs
                .Start()

                .BeginOutputReadLine()
                .BeginErrorReadLine()
                .WaitForExit()
                ' Ends this pass's reads so that the second pass can start its own.
                .CancelOutputRead()
                .CancelErrorRead()

                Dim status As Integer = .ExitCode

                If status = 0 Then
                End If
            End With

            Dim _mp3ToOutputFormat As String = ""
            Select Case m_eventArgs.OutputFormat.ToLower
                Case "aac"
                    _mp3ToOutputFormat = " -f mp4 "
            End Select
            ' Second pass: the temporary file is re-encoded to the requested format and written to
            ' the final name.
            exArgs = String.Format("-i ""{0}"" {1} -ac {2} -ar {3} {4} -vn {5} -y  ""{6}""", _outputFile, _audio_bitrate, AudioChannel, Me.AudioSamplingRate, m_eventArgs.AdditionalArgs, _mp3ToOutputFormat, _outputFilename)
        End If
        ' The same process object is started again for the final pass, whichever branch built the
        ' arguments.
        With m_process
            .StartInfo.Arguments = exArgs
            .Start()

            .BeginOutputReadLine()
            .BeginErrorReadLine()
            .WaitForExit()

            Dim status As Integer = .ExitCode

            If status = 0 Then
                ' Tags are taken from the first original input, not from the temporary pieces.
                writeID3Tag(m_files(0), _outputFilename)
                m_eventArgs.OutputFile = _outputFilename
                UpdateState(enumConvertState.STATE_COMPLETED)
            Else
                UpdateState(enumConvertState.STATE_ERROR)
            End If
        End With

        m_process.Dispose()

        Try
            '清空临时文件
            If Directory.Exists(tempDir) Then
                ' Deletes the temporary folder together with its pieces; any error here is
                ' ignored.
                Directory.Delete(tempDir, True)
            End If
        Catch ex As Exception

        End Try
        
    End Sub

    ''' <summary>
    ''' Runs only when CopyID3Tags is set. A blank title is filled from the input's file name, and a
    ''' blank album or album artist becomes "Unknown". Errors are logged and do not change the
    ''' completed state.
    ''' </summary>
    Private Sub writeID3Tag(ByVal input_file As String, ByVal output_file As String)
        Try
            If m_eventArgs.CopyID3Tags Then
                Dim _tag As ID3Tag = Utils.ID3.Tag.GetTag(input_file, True)
                If _tag Is Nothing Then
                    _tag = New ID3Tag
                End If

                If String.IsNullOrWhiteSpace(_tag.Title) Then
                    _tag.Title = IO.Path.GetFileNameWithoutExtension(input_file)
                End If

                If String.IsNullOrWhiteSpace(_tag.Album) Then
                    _tag.Album = "Unknown"
                End If
                If String.IsNullOrWhiteSpace(_tag.AlbumArtist) Then
                    _tag.AlbumArtist = "Unknown"
                End If
                Utils.ID3.Tag.SaveTag(output_file, _tag)
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the process's output reader threads, so both events may be raised from threads other
    ''' than the worker thread.
    ''' </summary>
    Private Sub OutputDataHandler(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
        Try
            If Not String.IsNullOrEmpty(outLine.Data) Then
                ' Lines are trimmed and lower-cased first, so "Duration:" matches the "duration"
                ' test.
                Dim s As String = outLine.Data.Trim.ToLower

                If s.StartsWith("duration") Then
                    ' During a merge the summed duration set by start_merge_files is kept.
                    ' Progress is still recalculated.
                    If Not m_eventArgs.IsMerging Then
                        Dim _duration As String = CommUtilities.Utils.RegexGet(s, "\d+:+[\d\:]+", True)
                        If Not String.IsNullOrEmpty(_duration) Then
                            Dim _seconds As Integer = CommUtilities.Utils.FormatTimeFromString2Second(_duration)
                            If IsNumeric(_seconds) Then
                                m_eventArgs.TotalSeconds = _seconds
                            End If

                        End If
                    End If
                    UpdateProgress()

                End If

                If s.StartsWith("size") Then
                    ' Takes the h:mm:ss value after "time=" and converts it to seconds. If there
                    ' is none, it falls back to a plain number of seconds such as "time=93".
                    Dim cs As String = CommUtilities.Utils.RegexGet(CommUtilities.Utils.RegexGet(s, "time=\d+:+[\d\:]+", True), "\d+:+[\d\:]+", True)

                    If String.IsNullOrEmpty(cs) Then
                        cs = CommUtilities.Utils.RegexGet(CommUtilities.Utils.RegexGet(s, "time=\d+", True), "\d+", True)
                    Else
                        cs = CStr(CommUtilities.Utils.FormatTimeFromString2Second(cs))
                    End If

                    If Not String.IsNullOrEmpty(cs) Then
                        If IsNumeric(cs) Then
                            m_eventArgs.CurrentSeconds = CInt(cs)
                        End If

                        UpdateProgress()
                    End If
                End If

                If s.StartsWith("video:0kb") Then
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

    End Sub

End Class
