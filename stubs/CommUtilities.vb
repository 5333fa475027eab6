' Stand-in for the maker's utility library Zenvitor.CommUtilities, which can't be had: only the
' members the program calls, written from their callers.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.Zenvitor.CommUtilities
    Public Class Config
        ''' <summary>
        ''' The user's folder for this program's logs.
        ''' </summary>
        Public Shared ReadOnly Property UserAppLogDir As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenvitor", "Logs")
            End Get
        End Property
    End Class

    Public Class Log
        Private ReadOnly m_file As String
        Private ReadOnly m_version As String

        Public Sub New(ByVal file As String, ByVal version As String)
            m_file = file
            m_version = version
        End Sub

        ''' <summary>
        ''' Makes sure the log can be written: its folder exists.
        ''' </summary>
        Public Sub Check()
            Directory.CreateDirectory(Path.GetDirectoryName(m_file))
        End Sub

        ''' <summary>
        ''' Appends the time, the version and the exception to the log.
        ''' </summary>
        Public Sub e(ByVal ex As Exception)
            SyncLock Me
                File.AppendAllText(m_file, String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}{3}", DateTime.Now, m_version, ex, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

    Public Class Utils
        ''' <summary>
        ''' 215 gives "00:03:35"; with OmitZeroHours, "03:35".
        ''' </summary>
        Public Shared Function FormatTimeFromSecond2String(ByVal Seconds As Integer, ByVal OmitZeroHours As Boolean) As String
            Dim t As TimeSpan = TimeSpan.FromSeconds(Seconds)
            If OmitZeroHours AndAlso Seconds < 3600 Then Return String.Format("{0:00}:{1:00}", t.Minutes, t.Seconds)
            Return String.Format("{0:00}:{1:00}:{2:00}", Math.Floor(t.TotalHours), t.Minutes, t.Seconds)
        End Function

        ''' <summary>
        ''' A size in B, KB, MB or GB with that many decimals.
        ''' </summary>
        Public Shared Function FormatSizeFromByte(ByVal Bytes As Double, ByVal Decimals As Integer) As String
            Dim units As String() = {"B", "KB", "MB", "GB"}
            Dim i As Integer = 0
            While Bytes >= 1024 AndAlso i < units.Length - 1
                Bytes /= 1024
                i += 1
            End While
            Return Math.Round(Bytes, Decimals).ToString("F" & Decimals) & " " & units(i)
        End Function

        ''' <summary>
        ''' The first match of the pattern, or an empty string.
        ''' </summary>
        Public Shared Function RegexGet(ByVal Input As String, ByVal Pattern As String, ByVal IgnoreCase As Boolean) As String
            Return Regex.Match(Input, Pattern, If(IgnoreCase, RegexOptions.IgnoreCase, RegexOptions.None)).Value
        End Function

        ''' <summary>
        ''' Each pattern is applied to the match of the one before.
        ''' </summary>
        Public Shared Function RegexGet(ByVal Input As String, ByVal Patterns As String(), ByVal IgnoreCase As Boolean) As String
            For Each pattern As String In Patterns
                Input = RegexGet(Input, pattern, IgnoreCase)
            Next
            Return Input
        End Function

        ''' <summary>
        ''' "00:01:30" (also "h:mm:ss" or "mm:ss") gives 90.
        ''' </summary>
        Public Shared Function FormatTimeFromString2Second(ByVal Time As String) As Integer
            Dim seconds As Integer = 0
            For Each part As String In Time.Split(":"c)
                seconds = seconds * 60 + CInt(part)
            Next
            Return seconds
        End Function

        ''' <summary>
        ''' A name from the current time, to the millisecond with WithMilliseconds, then Suffix.
        ''' </summary>
        Public Shared Function GetFilenameFromTime(ByVal WithMilliseconds As Boolean, ByVal Suffix As String) As String
            Return DateTime.Now.ToString(If(WithMilliseconds, "yyyyMMddHHmmssfff", "yyyyMMddHHmmss")) & Suffix
        End Function

        ''' <summary>
        ''' The path itself when nothing is there, else the same name with the first number added
        ''' that no file has: "a.mp3" gives "a(1).mp3".
        ''' </summary>
        Public Shared Function GetNoDuplicateName(ByVal FilePath As String) As String
            Dim name As String = FilePath
            Dim n As Integer = 0
            While File.Exists(name) OrElse Directory.Exists(name)
                n += 1
                name = Path.Combine(Path.GetDirectoryName(FilePath), String.Format("{0}({1}){2}", Path.GetFileNameWithoutExtension(FilePath), n, Path.GetExtension(FilePath)))
            End While
            Return name
        End Function
    End Class
End Namespace
