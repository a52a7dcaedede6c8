''' <summary>
''' Exception whose parameterless constructor uses the public constant message; the other takes the
''' caller's text.
''' </summary>
Public Class solvodexExceptionTypeNotSupported
    Inherits Exception

    Public Const msgErrTypeNotSupported As String = "Type not supported."

#Region "NEW"
    Public Sub New()
        MyBase.New(msgErrTypeNotSupported)
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
#End Region

End Class
