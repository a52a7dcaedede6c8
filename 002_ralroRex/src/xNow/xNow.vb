Namespace xNow
    ''' <summary>
    ''' Callers read the current date and time only through solvodexCore members, never through
    ''' DateTime directly.
    ''' </summary>
    Public Module xNow
        <DebuggerStepThrough()>
        Public Function Now() As DateTime
            Return solvodexCore.NowLambda()
        End Function
        <DebuggerStepThrough()>
        Public Function Today() As DateTime
            Return solvodexCore.TodayLambda()
        End Function
    End Module
End Namespace
