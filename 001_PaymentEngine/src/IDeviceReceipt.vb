' Receipt interfaces: print a gateway response as the merchant or the customer copy, reprint from
' a request, and fetch a screenshot as text.
Imports ralroRex

Namespace PaymentEngine
Friend Interface IDevice_PrintReceipt
    Function PrintReceipt(response As xGateway.Transaction.Response, isMerchantCopy As Boolean) As String 'returns Fail or Pass
End Interface

Friend Interface IDevice_ReprintReceipt
    Function ReprintReceipt(request As xTransaction.Request) As String 'returns Fail or Pass
End Interface

Friend Interface IDevice_Screenshot
    Function GetScreenshot() As String
End Interface
End Namespace
