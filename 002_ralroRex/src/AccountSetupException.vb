''' <summary>
''' Exception whose parameterless constructor supplies a fixed default message; the other passes the
''' caller's message.
''' </summary>
Public Class AccountSetupException
    Inherits Exception

#Region "NEW"
    Public Sub New()
        MyBase.New("Account Setup Error")
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
#End Region

End Class
