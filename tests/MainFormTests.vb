Imports System.Windows.Forms

Public Class MainFormTests
    Inherits MediaTest

    <Fact>
    Public Sub Start_ConvertsTheAddedFilesAndShowsIt()
        Using form As New MainForm
            form.Show()
            form.btnStart.PerformClick()
            ' Start with no rows makes no converter, so the status stays empty.
            Assert.Equal("", form.lblStatus.Text)

            form.AddFiles({Tone("a.wav", 2), Tone("b.wav", 2)})
            ' Nothing adds no rows, so the count stays at 2.
            form.AddFiles(Nothing)
            Assert.Equal(2, form.lvFiles.Items.Count)
            form.txtOutputDir.Text = Output("")
            form.btnStart.PerformClick()

            Dim until As DateTime = DateTime.Now.AddSeconds(60)
            ' DoEvents runs the status and progress updates that the converter's threads queued
            ' with BeginInvoke; after 60 seconds the loop gives up and the assertion below fails.
            While Not form.lblStatus.Text.StartsWith("STATE_COMPLETED b.wav") AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Assert.Equal("STATE_COMPLETED b.wav -> " & Output("b.mp3"), form.lblStatus.Text)
            Assert.True(File.Exists(Output("a.mp3")))
            Assert.Equal(100, form.pbProgress.Value)
        End Using
    End Sub
End Class
