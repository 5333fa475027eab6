Public Enum enumConvertState
    STATE_WAITTING
    STATE_CONVERTING
    STATE_MERGEING
    STATE_COMPLETED
    STATE_ERROR
    STATE_STOPPED
End Enum

''' <summary>
''' In the order of Converter.OutputQuality.
''' </summary>
Public Enum enumOutputQuality
    High
    Standard
    Low
End Enum
