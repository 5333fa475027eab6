' Lazily creates one shared Log from Config.LogFile and Config.Version, running Check once on
' first access.
Imports Zenvitor.CommUtilities

Public Class Logger
    Private Shared m_log As Log = Nothing
    Friend Shared ReadOnly Property Log() As Log
        Get
            If m_log Is Nothing Then
                m_log = New Log(Config.LogFile, Config.Version)
                m_log.Check()
            End If

            Return m_log
        End Get
    End Property

End Class
