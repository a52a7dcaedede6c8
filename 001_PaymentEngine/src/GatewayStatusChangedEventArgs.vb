' Carries a gateway status text and whether the gateway is offline.
Namespace PaymentEngine
Public Class GatewayStatusChangedEventArgs
    Inherits EventArgs
    Public Status As String
    Public Offline As Boolean
End Class
End Namespace
