' Holds a completion flag and the response text for a device call.
Namespace PaymentEngine
Public Class DeviceAsync
    Public Completed As Boolean
    Public Response As String
End Class
End Namespace
