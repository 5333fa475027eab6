''' <summary>
''' Drives Converter end to end on short tones that MediaTest makes with the encoder, covering batch
''' naming, bitrate per quality, merging, the one-file constructor, tag copying, events, input the
''' encoder rejects, stopping and logging. Every test starts the work through Run, which passes True
''' to StartConvert, so the states, files and log can be checked as soon as it returns. Outputs go
''' under the test's own "out" folder, built by Output, and the whole folder is removed on Dispose.
''' </summary>
Public Class ConverterTests
    Inherits MediaTest

    ''' <summary>
    ''' Records every state event in the order it is raised; the optional argument switches tag
    ''' copying on.
    ''' </summary>
    Private Shared Function Run(ByVal c As Converter, Optional ByVal CopyID3Tags As Boolean = False) As List(Of enumConvertState)
        Dim states As New List(Of enumConvertState)
        AddHandler c.onConvertStateChanged, Sub(s, e) states.Add(e.State)
        c.StartConvert(True, CopyID3Tags)
        Return states
    End Function

    ''' <summary>
    ''' Reads whichever tag TagLib picks for the file, so titles written by either the encoder or
    ''' the converter show up.
    ''' </summary>
    Private Shared Function Tags(ByVal File As String) As TagLib.Tag
        Using f As TagLib.File = TagLib.File.Create(File)
            Return f.Tag
        End Using
    End Function

    <Fact>
    Public Sub Batch_WritesOneOutputPerInputWithoutOverwriting()
        Dim files As String() = {Tone("a.wav", 2), Tone("b.wav", 2)}
        Dim c As New Converter(files, Output(""), "MP3", enumOutputQuality.Standard, False)
        Run(c)
        ' The second run finds a.mp3 and b.mp3 already there and writes a(1).mp3 and b(1).mp3
        ' instead of overwriting them.
        Run(c)
        ' Sorted by character code, "a(1).mp3" comes before "a.mp3", because "(" sorts before ".".
        Assert.Equal({"a(1).mp3", "a.mp3", "b(1).mp3", "b.mp3"}, Directory.GetFiles(Output("")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("MPEG Audio", MediaInfo.GetInfo(Output("a.mp3")).Format)
    End Sub

    <Fact>
    Public Sub Batch_BitrateFollowsQualityButNotForWav()
        Dim files As String() = {Tone("a.wav", 2)}
        ' High must give 320 kbps and Low 96 kbps for MP3, while WAV ignores the quality setting.
        Run(New Converter(files, Output("high"), "MP3", enumOutputQuality.High, False))
        Run(New Converter(files, Output("low"), "MP3", enumOutputQuality.Low, False))
        Run(New Converter(files, Output("wav"), "WAV", enumOutputQuality.Low, False))
        Assert.Equal(320, TagLib.File.Create(Output("high/a.mp3")).Properties.AudioBitrate)
        Assert.Equal(96, TagLib.File.Create(Output("low/a.mp3")).Properties.AudioBitrate)
        ' 16-bit stereo PCM at 44100 Hz: no bitrate was asked of the encoder.
        Assert.Equal(1411, TagLib.File.Create(Output("wav/a.wav")).Properties.AudioBitrate)
    End Sub

    <Fact>
    Public Sub Merge_JoinsMp3PartsIntoOneFileAndRemovesTheTempFolder()
        Dim states As List(Of enumConvertState) = Run(New Converter({Tone("a.wav", 2), Tone("b.wav", 3)}, Output(""), "MP3", enumOutputQuality.Standard, True))
        ' The merged file takes the first input's name plus "-merge", and it must be the only
        ' entry left, so the temporary parts folder is gone.
        Assert.Equal({"a-merge.mp3"}, Directory.GetFileSystemEntries(Output("")).Select(Function(f) Path.GetFileName(f)))
        ' The durations add up: 2 s + 3 s = 5 s.
        Assert.Equal(5, MediaInfo.GetInfo(Output("a-merge.mp3")).Duration)
        Assert.Equal(enumConvertState.STATE_COMPLETED, states.Last())
    End Sub

    <Fact>
    Public Sub Merge_ToWavPassesThroughMp3First()
        ' A title of many lines fills the encoder's log past what its pipe holds.
        Dim c As New Converter({Tone("a.wav", 2, String.Join(vbLf, Enumerable.Range(1, 2000))), Tone("b.wav", 3)}, Output(""), "WAV", enumOutputQuality.Standard, True)
        ' Running on its own thread with a 60-second Join turns a conversion stuck on a full pipe
        ' into a failed test rather than a hang.
        Dim join As New Threading.Thread(Sub() Run(c))
        join.Start()
        Assert.True(join.Join(60000))
        Assert.Equal({"a-merge.wav"}, Directory.GetFileSystemEntries(Output("")).Select(Function(f) Path.GetFileName(f)))
        Dim info As MediaInfo = MediaInfo.GetInfo(Output("a-merge.wav"))
        ' Although the parts are joined as MP3, the final file must be real WAV.
        Assert.Equal("Wave", info.Format)
        Assert.Equal(5, info.Duration)
    End Sub

    <Fact>
    Public Sub OneFile_WritesTheNamedOutput()
        ' The one-file constructor takes a full output path and no merge flag, and it reports
        ' exactly CONVERTING, then COMPLETED.
        Dim states As List(Of enumConvertState) = Run(New Converter(Tone("a.wav", 2), Output("named.mp3"), "MP3", enumOutputQuality.Standard))
        Assert.Equal("MPEG Audio", MediaInfo.GetInfo(Output("named.mp3")).Format)
        Assert.Equal({enumConvertState.STATE_CONVERTING, enumConvertState.STATE_COMPLETED}, states.ToArray())
    End Sub

    <Fact>
    Public Sub OneFile_WritesAacInTheMp4ContainerAsTheBatchDoes()
        Run(New Converter(Tone("a.wav", 2), Output("one.aac"), "AAC", enumOutputQuality.Standard))
        Run(New Converter({Tone("b.wav", 2)}, Output(""), "AAC", enumOutputQuality.Standard, False))
        ' Both constructors must put AAC in an MPEG-4 container.
        Assert.Equal("MPEG-4", MediaInfo.GetInfo(Output("one.aac")).Format)
        Assert.Equal("MPEG-4", MediaInfo.GetInfo(Output("b.aac")).Format)
    End Sub

    <Fact>
    Public Sub CopyID3Tags_CopiesTheInputsTagsAndFillsEmptyOnes()
        Dim files As String() = {Tone("a.wav", 2, "Tone A"), Tone("b.wav", 2)}
        Run(New Converter(files, Output(""), "MP3", enumOutputQuality.Standard, False), True)
        Run(New Converter(files, Output("merged"), "MP3", enumOutputQuality.Standard, True), True)
        ' a's own title is copied, and its empty album is filled with "Unknown".
        Assert.Equal("Tone A", Tags(Output("a.mp3")).Title)
        Assert.Equal("Unknown", Tags(Output("a.mp3")).Album)
        ' b has no title, so its file name without the extension becomes the title, and its
        ' missing album artist becomes "Unknown".
        Assert.Equal("b", Tags(Output("b.mp3")).Title)
        Assert.Equal("Unknown", Tags(Output("b.mp3")).FirstAlbumArtist)
        ' The merged file carries the first input's tags.
        Assert.Equal("Tone A", Tags(Output("merged/a-merge.mp3")).Title)
    End Sub

    <Fact>
    Public Sub Events_ReportStatesAndProgressFromTheEncoderOutput()
        Dim c As New Converter({Tone("a.wav", 3)}, Output(""), "MP3", enumOutputQuality.Standard, False)
        Dim progress As New List(Of String)
        AddHandler c.onConvertProgressChanged, Sub(s, e) progress.Add(String.Format("{0}/{1} {2}", e.CurrentSeconds, e.TotalSeconds, e.Progress))
        Dim states As List(Of enumConvertState) = Run(c)
        ' One file through the batch constructor reports CONVERTING twice before COMPLETED, unlike
        ' the one-file constructor.
        Assert.Equal({enumConvertState.STATE_CONVERTING, enumConvertState.STATE_CONVERTING, enumConvertState.STATE_COMPLETED}, states.ToArray())
        ' Each entry reads "current/total progress", so the 3-second tone must end at "3/3 100"
        ' and report at least once at 0 seconds.
        Assert.Contains("3/3 100", progress)
        Assert.Contains(progress, Function(p) p.StartsWith("0/3"))
    End Sub

    <Fact>
    Public Sub InputTheEncoderRejects_ReportsError()
        Dim text As String = Path.Combine(Dir, "notes.mp3")
        File.WriteAllText(text, "no media here")
        Dim states As List(Of enumConvertState) = Run(New Converter({text}, Output(""), "MP3", enumOutputQuality.Standard, False))
        ' A text file named .mp3 must end in ERROR and leave no output behind.
        Assert.Equal(enumConvertState.STATE_ERROR, states.Last())
        Assert.Empty(Directory.GetFiles(Output("")))
    End Sub

    <Fact>
    Public Sub StopConvert_EndsAWaitingBatchAfterTheCurrentFile()
        Dim c As New Converter({Tone("a.wav", 2), Tone("b.wav", 2)}, Output(""), "MP3", enumOutputQuality.Standard, False)
        ' Stopping as soon as a.wav completes means b.wav is never started, so the last state is
        ' STOPPED and only a.mp3 exists.
        AddHandler c.onConvertStateChanged, Sub(s, e) If e.State = enumConvertState.STATE_COMPLETED Then s.StopConvert()
        Dim states As List(Of enumConvertState) = Run(c)
        Assert.Equal(enumConvertState.STATE_STOPPED, states.Last())
        Assert.Equal({Output("a.mp3")}, Directory.GetFiles(Output("")))
    End Sub

    <Fact>
    Public Sub CaughtErrors_GoToTheLogFile()
        ' No tag library handles AC3: the failure to write the tags is caught and logged.
        Dim before As Long = If(File.Exists(Config.LogFile), New FileInfo(Config.LogFile).Length, 0)
        ' Copying tags into AC3 output fails, but the output file must still be written.
        Run(New Converter({Tone("a.wav", 2)}, Output(""), "AC3", enumOutputQuality.Standard, False), True)
        Assert.True(File.Exists(Output("a.ac3")))
        ' Reading from the earlier length checks only what this run appended, so older log entries
        ' can't satisfy the test.
        Assert.Contains("TagLib.UnsupportedFormatException", File.ReadAllText(Config.LogFile).Substring(CInt(before)))
    End Sub
End Class
