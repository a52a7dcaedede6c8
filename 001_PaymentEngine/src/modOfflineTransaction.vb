' OnlineResponse pairs an Id with an OnlineStatus, whose values are fixed at 0 to 3, and an error
' message.
Namespace PaymentEngine
Public Module modOfflineTransaction
    Public Class OnlineResponse
        Public Id As Integer
        Public Status As OnlineStatus
        Public ErrorMessage As String
    End Class

    Public Enum OnlineStatus
        Unprocessed = 0
        [Error] = 1
        Approved = 2
        FailedToConnect = 3
    End Enum
End Module
End Namespace
