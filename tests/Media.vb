''' <summary>
''' Makes the tests' inputs through the encoder, in a folder of the test's own that is removed after.
''' </summary>
Public MustInherit Class MediaTest
    Implements IDisposable

    Protected ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zac-tests", Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' A sine tone of that many seconds, with a title tag when one is given.
    ''' </summary>
    Protected Function Tone(ByVal Name As String, ByVal Seconds As Integer, Optional ByVal Title As String = Nothing) As String
        Dim file As String = Path.Combine(Dir, Name)
        Dim args As String = String.Format("-v error -f lavfi -i sine=duration={0} {1} -y ""{2}""", Seconds, If(Title Is Nothing, "", "-metadata title=""" & Title & """"), file)
        Using p As Process = Process.Start(New ProcessStartInfo(Config.ffmpegName, args) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Return file
    End Function

    Protected Function Output(ByVal Name As String) As String
        Return Path.Combine(Dir, "out", Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class
