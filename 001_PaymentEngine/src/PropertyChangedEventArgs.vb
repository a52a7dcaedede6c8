' Generic event data that holds only the new value of a changed property.
Namespace PaymentEngine
Public Class PropertyChangedEventArgs(Of T)
    Inherits EventArgs
    Public ReadOnly NewValue As T
    Public Sub New(ByVal val As T)
        NewValue = val
    End Sub
End Class
End Namespace
