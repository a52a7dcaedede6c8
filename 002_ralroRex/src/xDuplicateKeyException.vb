''' <summary>
''' Exception passing the caller's message, optionally with an inner exception, to the base
''' Exception.
''' </summary>
Public Class xDuplicateKeyException
    Inherits Exception

#Region "NEW"
    Public Sub New(ByVal message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
#End Region

End Class
