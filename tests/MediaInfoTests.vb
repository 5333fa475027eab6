''' <summary>
''' Checks what MediaInfo.GetInfo reads from tones the encoder writes, and how
''' Converter.GetMediaInfos filters a list of paths.
''' </summary>
Public Class MediaInfoTests
    Inherits MediaTest

    <Fact>
    Public Sub GetInfo_ReadsFormatDurationSizeAndStreams()
        Dim info As MediaInfo = MediaInfo.GetInfo(Tone("a.wav", 3))
        Assert.Equal("Wave", info.Format)
        Assert.Equal(3, info.Duration)
        Assert.Equal("00:00:03", info.DurationString)
        Assert.Equal(New FileInfo(info.FileName).Length, info.Size)
        ' A few seconds of PCM is over 1024 bytes but under 1024 KB, so the size formatting stops
        ' at KB.
        Assert.EndsWith(" KB", info.SizeString)
        Assert.Contains("Audio", info.Infomation)
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(MediaInfo.GetInfo(Path.Combine(Dir, "missing.wav")))
    End Sub

    <Fact>
    Public Sub GetInfo_FallsBackToTheEncodersDuration()
        ' MediaInfo gives no duration for a Creative Voice file; the encoder's "Duration:" line does.
        Dim info As MediaInfo = MediaInfo.GetInfo(Tone("a.voc", 3))
        Assert.Equal(3, info.Duration)
        Assert.Equal("00:00:03", info.DurationString)
    End Sub

    <Fact>
    Public Sub GetMediaInfos_KeepsOnlyFilesWithADuration()
        Dim text As String = Path.Combine(Dir, "notes.mp3")
        File.WriteAllText(text, "no media here")
        Dim infos As MediaInfo() = Converter.GetMediaInfos({Tone("a.wav", 2), text, Path.Combine(Dir, "missing.wav")})
        ' Only a.wav has a duration; the text file and the missing path are dropped, and input
        ' order is kept.
        Assert.Equal({"a.wav"}, Array.ConvertAll(infos, Function(i) Path.GetFileName(i.FileName)))
        ' Nothing in gives Nothing out, which MainForm.AddFiles relies on.
        Assert.Null(Converter.GetMediaInfos(Nothing))
    End Sub
End Class
