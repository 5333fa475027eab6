''' <summary>
''' Describes one conversion job, carrying its input, output format, quality, destination and extra
''' arguments together with its state, durations and progress; the defaults describe a waiting job
''' that produces standard-quality mp3.
''' </summary>
Public Class ConverterEventArgs
    Public Property State As enumConvertState = enumConvertState.STATE_WAITTING
    Public Property FileName As String = String.Empty
    Public Property TotalSeconds As Integer = 0
    Public Property CurrentSeconds As Integer = 0
    Public Property Progress As Double = 0
    Public Property Quality As enumOutputQuality = enumOutputQuality.Standard
    Public Property OutputFormat As String = "mp3"
    ''' <summary>
    ''' Friend, so only this assembly can set the intermediate format, which starts equal to
    ''' OutputFormat.
    ''' </summary>
    Friend Property OutputTempFormat As String = "mp3"
    Public Property OutputDir As String = String.Empty
    Public Property OutputFile As String = String.Empty
    Public Property AdditionalArgs As String = String.Empty
    Public Property CopyID3Tags As Boolean = False
    Friend Property MergeFiles As Boolean = False
    Public Property IsMerging As Boolean = False
End Class
