Namespace PaymentEngine
Partial Public Module modPaymentEngine
    Partial Public Class PaymentEngineSettings

        ''' <summary>
        ''' A copy of these settings for probing a device at another network address, such as a
        ''' terminal being looked for by its serial number: a probe waits at most ProbeTimeout ms
        ''' for the reply. Everything else, Internal included, is shared.
        ''' </summary>
        Friend Function ForIpAddress(ipAddress As String) As PaymentEngineSettings
            Dim copy = DirectCast(MemberwiseClone(), PaymentEngineSettings)
            copy.Device_IP_Address = ipAddress
            copy.Device_Timeout = ProbeTimeout
            Return copy
        End Function

        Private Const ProbeTimeout As Integer = 4000

    End Class
End Module
End Namespace
