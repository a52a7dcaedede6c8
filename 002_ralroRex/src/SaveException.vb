''' <summary>
''' Exception carrying either a fixed default message or the caller's message.
''' </summary>
Public Class SaveException
    Inherits Exception

    Public Sub New()
        MyBase.New("Error Saving")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
