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

''' <summary>
''' The two steps a method logs around its work: Logger.Log(LoggingLevel.Enter).
''' </summary>
Public Enum LoggingLevel
    Enter
    [Exit]
End Enum
