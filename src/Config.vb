' Holds the converter's shared settings and inherits the rest from CommUtilities.Config: an
' open-dialog filter of supported media extensions, the log file path built under UserAppLogDir,
' and the file name of the bundled encoder library.
Imports Zenvitor.CommUtilities
Imports System.IO

Public Class Config
    Inherits CommUtilities.Config

    Public Const Version As String = "20150626"

    Public Shared ReadOnly Property AllMediaFilter(Optional FormatDescription As String = "") As String
        Get
            ' An empty or Nothing description falls back to the default label, so the first filter
            ' pair always has visible text.
            If String.IsNullOrEmpty(FormatDescription) Then FormatDescription = "All Support Formats"
            ' Pipes separate label and pattern pairs, giving a media-only choice followed by an
            ' all-files choice.
            Return FormatDescription & "|*.mp4;*.m4b;*.m4v;*.mp4v;*.3gp;*.3g2;*.mov;*.qt;*.ogm;*.ogg;*.flv;*.f4v;*.avi;*.mp3;*.wma;*.wav;*.aac;*.m4a;*.m4p;*.flac;*.ape;*.weba;*.mpeg;*.mpg;*.dat;*.wmv;*.asf;*.vob;*.psp;*.vcd;*.mkv;*.swf;*.rmvb;*.dpg;*.ts;*.webm;*.ogv;*.dv;|All Files(*.*)|*.*;"
        End Get
    End Property

    Public Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(UserAppLogDir, "Zenvitor.AudioConverter.log")
        End Get
    End Property

    Friend Shared ReadOnly Property ffmpegName As String
        Get
            Return "ZenvitorConverter.dll"
        End Get
    End Property
End Class
