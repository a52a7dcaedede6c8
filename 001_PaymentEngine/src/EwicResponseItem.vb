' Holds one response line that pairs a UPC string with a decimal amount.
Namespace PaymentEngine
Public Class EwicResponseItem
    Public Property UPC As String
    Public Property ResponseAmount As Decimal
End Class
End Namespace
