''' <summary>
''' The process-wide logger. It writes to xLog\{date}.log in the temporary folder, where the
''' support email gathers the latest logs, until a program sets Logger to a solvodexLogger of its own.
''' </summary>
Public Module modLogger

    Public Logger As solvodexLogger = New solvodexLogger(IO.Path.Combine(IO.Path.GetTempPath(), "xLog", "${shortdate}.log"))

    ''' <summary>
    ''' The process-wide queue for background work; Nothing until a program creates one.
    ''' </summary>
    Public GlobalBC As xBlockingCollection

    Public Function GlobalBC_Count() As Integer
        Return If(GlobalBC Is Nothing, 0, GlobalBC.Count)
    End Function

    ''' <summary>
    ''' Both enums count from Trace 0 to Off 6, so the ordinal carries over.
    ''' </summary>
    Public Function ToNLogLevel(level As LogLevel) As NLog.LogLevel
        Return NLog.LogLevel.FromOrdinal(CInt(level))
    End Function

    ''' <summary>
    ''' Logger's calls, for callers that go through the module (modLogger.Log("Enter")). An empty
    ''' caller is the calling method.
    ''' </summary>
    Public Sub Log(message As String, Optional caller As String = "")
        Logger.Log(message, LogLevel.Info, If(caller = "", Logger.GetKnownMethodName(1), caller))
    End Sub

    Public Function LogException(ex As Exception, Optional caller As String = "") As Exception
        Return Logger.LogException("", ex, If(caller = "", Logger.GetKnownMethodName(1), caller))
    End Function

    Public Function LogException_LogOnly(ex As Exception, Optional caller As String = "") As Exception
        Return Logger.LogException_LogOnly(ex, If(caller = "", Logger.GetKnownMethodName(1), caller))
    End Function

    Public Sub LogException_MsgBox(ex As Exception, Optional caller As String = "")
        Logger.LogException_MsgBox(ex, If(caller = "", Logger.GetKnownMethodName(1), caller))
    End Sub

End Module
