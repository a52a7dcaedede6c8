' One method that takes a card entered by key for a request and returns it as text.
Namespace PaymentEngine
Friend Interface IDeviceKeyed
    Function KeyedEntry(request As xTransaction.Request) As String
End Interface
End Namespace
