''' <summary>
''' Exception that only passes the caller's message to the base Exception.
''' </summary>
Public Class solvodexExceptionNoSlack
    Inherits Exception

#Region "NEW"
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
#End Region

End Class
