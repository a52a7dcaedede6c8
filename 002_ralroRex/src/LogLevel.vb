Public Enum LogLevel
    ''' <summary>
    ''' Values rise with severity from Trace 0 to Off 6, so higher means more severe.
    ''' </summary>
    Trace = 0
    Debug
    Info
    Warn
    [Error]
    Fatal
    Off
End Enum
