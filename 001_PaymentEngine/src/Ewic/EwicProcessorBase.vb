' Declares an abstract base whose subclasses supply a transaction request, plus a delegate type
' for printing balances.
Namespace PaymentEngine.Ewic
Public MustInherit Class EwicProcessorBase
  Public Delegate Sub PrintBalanceHandler(balanceResponse As xTransaction.Response)

  Public MustOverride ReadOnly Property BaseRequest As xTransaction.Request

End Class
End Namespace
