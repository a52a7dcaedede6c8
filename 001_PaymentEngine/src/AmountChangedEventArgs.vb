' Carries the amount, fee and display options for an amount-change notification; the constructor
' copies each argument into the field of the same meaning.
Namespace PaymentEngine
Class AmountChangedEventArgs
    Public Amount, Fee As Decimal
    Public AmountMessage As String
    Public IsBalanceInquiry As Boolean
    Public ShowAmountAsNegative As Boolean
    Public Sub New(ByVal amount As Decimal, ByVal Fee As Decimal, ByVal amountMsg As String, ByVal isBalInquiry As Boolean, ByVal showAmountAsNegative As Boolean)
        Me.Amount = amount
        Me.Fee = Fee
        Me.AmountMessage = amountMsg
        Me.IsBalanceInquiry = isBalInquiry
        Me.ShowAmountAsNegative = showAmountAsNegative
    End Sub
End Class
End Namespace
