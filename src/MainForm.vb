Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' The main window: lists the added files and converts them with the chosen options.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' WithEvents makes each assignment in btnStart_Click unhook the handlers from the previous
    ''' converter and hook them to the new one, so only the latest converter's events reach the
    ''' form.
    ''' </summary>
    Private WithEvents m_converter As Converter = Nothing

    Friend WithEvents lvFiles As New ListView With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False, .Dock = DockStyle.Fill}
    Friend txtInfo As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Height = 150, .Dock = DockStyle.Bottom}
    Friend cboFormat As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
    Friend cboQuality As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    ''' <summary>
    ''' This is the output folder passed to the batch constructor on Start, and it defaults to the
    ''' user's Music folder.
    ''' </summary>
    Friend txtOutputDir As New TextBox With {.Width = 250, .Text = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)}
    Friend chkMerge As New CheckBox With {.Text = "Merge into one file", .AutoSize = True}
    Friend chkCopyTags As New CheckBox With {.Text = "Copy ID3 tags", .AutoSize = True}
    Friend WithEvents btnAdd As New Button With {.Text = "Add Files", .AutoSize = True}
    Friend WithEvents btnStart As New Button With {.Text = "Start", .AutoSize = True}
    Friend WithEvents btnStop As New Button With {.Text = "Stop", .AutoSize = True}
    Friend pbProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
    Friend lblStatus As New Label With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Zenvitor Audio Converter " & Config.Version
        Size = New Drawing.Size(820, 520)
        lvFiles.Columns.Add("File", 300)
        lvFiles.Columns.Add("Format", 100)
        lvFiles.Columns.Add("Duration", 100)
        lvFiles.Columns.Add("Size", 100)
        cboFormat.Items.AddRange(Converter.OutputFormats)
        cboFormat.SelectedIndex = 0
        cboQuality.Items.AddRange(Converter.OutputQuality)
        ' The index is the enum's value, so Standard (1) selects the second quality item, and
        ' btnStart_Click casts the index straight back to the enum.
        cboQuality.SelectedIndex = enumOutputQuality.Standard
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange({btnAdd, cboFormat, cboQuality, txtOutputDir, chkMerge, chkCopyTags, btnStart, btnStop})
        ' Docked controls are laid out from the last added to the first, so bar takes the top edge
        ' and lblStatus the very bottom, with pbProgress and txtInfo stacked above it; lvFiles,
        ' added first, fills whatever space is left.
        Controls.AddRange({lvFiles, txtInfo, pbProgress, lblStatus, bar})
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        ' Whatever Converter.GetLocalFiles returns goes through AddFiles, which copes with
        ' Nothing.
        AddFiles(Converter.GetLocalFiles())
    End Sub

    ''' <summary>
    ''' Lists the files that have a readable duration. Nothing, as from a cancelled dialog, adds none.
    ''' </summary>
    Friend Sub AddFiles(ByVal Files As String())
        Dim infos As MediaInfo() = Converter.GetMediaInfos(Files)
        If infos Is Nothing Then Return
        For Each info As MediaInfo In infos
            ' The row's Tag keeps the whole MediaInfo, so selecting a row and starting a
            ' conversion read the path and report from it without probing the file again; adding a
            ' file twice gives two rows, and both are converted.
            lvFiles.Items.Add(New ListViewItem({Path.GetFileName(info.FileName), info.Format, info.DurationString, info.SizeString}) With {.Tag = info})
        Next
    End Sub

    Private Sub lvFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvFiles.SelectedIndexChanged
        ' Only the first selected row is shown, since MultiSelect is off; clearing the selection
        ' leaves the last report in place.
        If lvFiles.SelectedItems.Count > 0 Then txtInfo.Text = CType(lvFiles.SelectedItems(0).Tag, MediaInfo).Infomation
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        ' With no rows, no converter is made, so Stop does nothing and the status label stays
        ' empty.
        If lvFiles.Items.Count = 0 Then Return
        ' Files are converted in list order; with merging, the first row's name becomes the merged
        ' file's name.
        Dim files As String() = lvFiles.Items.Cast(Of ListViewItem).Select(Function(i) CType(i.Tag, MediaInfo).FileName).ToArray()
        m_converter = New Converter(files, txtOutputDir.Text, cboFormat.Text, CType(cboQuality.SelectedIndex, enumOutputQuality), chkMerge.Checked)
        ' False makes the call return without waiting, and the form then learns of each state and
        ' the progress only through the two events below; the tests pass True and read their
        ' results as soon as it returns.
        m_converter.StartConvert(False, chkCopyTags.Checked)
    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        ' Pressing Stop before any Start does nothing.
        If m_converter IsNot Nothing Then m_converter.StopConvert()
    End Sub

    ' The converter raises its events from other threads: the values are taken at once and shown on
    ' the window's thread.
    Private Sub m_converter_onConvertStateChanged(ByVal sender As Converter, ByVal e As ConverterEventArgs) Handles m_converter.onConvertStateChanged
        Dim status As String = e.State.ToString() & " " & Path.GetFileName(e.FileName)
        ' For example, the finished second file shows "STATE_COMPLETED b.wav -> " followed by the
        ' output path, which is exactly what MainFormTests waits for.
        If e.State = enumConvertState.STATE_COMPLETED Then status &= " -> " & e.OutputFile
        BeginInvoke(New MethodInvoker(Sub() lblStatus.Text = status))
    End Sub

    Private Sub m_converter_onConvertProgressChanged(ByVal sender As Converter, ByVal e As ConverterEventArgs) Handles m_converter.onConvertProgressChanged
        ' The ProgressBar keeps its default Maximum of 100, and setting Value above it throws, so
        ' the value is clamped before it crosses threads.
        Dim progress As Integer = CInt(Math.Min(100, e.Progress))
        BeginInvoke(New MethodInvoker(Sub() pbProgress.Value = progress))
    End Sub
End Class
