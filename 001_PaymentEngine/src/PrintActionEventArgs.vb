' Wraps an untyped print payload for a print-action event.
Namespace PaymentEngine
Public Class PrintActionEventArgs
    Public Property PrintData As Object
    Sub New(ByVal data As Object)
        PrintData = data
    End Sub
End Class
End Namespace
