''' <summary>
''' An expected condition rather than a fault: solvodexLogger writes it as Info with just its
''' message and does not call the ExceptionHandler.
''' </summary>
Public Class Exception_Info
    Inherits Exception

    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' A message meant for the user; logged like Exception_Info.
''' </summary>
Public Class InfoException
    Inherits Exception

    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' A cancel request that was refused.
''' </summary>
Public Class CancelationException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' A condition that is written to the log and never shown to the user.
''' </summary>
Public Class Exception_LogOnly
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
