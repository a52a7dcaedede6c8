Namespace PaymentEngine
Partial Public Module modPaymentEngine
    Partial Public Class PaymentEngineSettings

        ''' <summary>
        ''' A copy of these settings for a device at another network address, such as a terminal
        ''' being looked for by its serial number. Everything else, Internal included, is shared.
        ''' </summary>
        Friend Function ForIpAddress(ipAddress As String) As PaymentEngineSettings
            Dim copy = DirectCast(MemberwiseClone(), PaymentEngineSettings)
            copy.Device_IP_Address = ipAddress
            Return copy
        End Function

    End Class
End Module
End Namespace
