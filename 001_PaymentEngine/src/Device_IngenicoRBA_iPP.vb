' Uses the shared Ingenico core unchanged and is marked by IDeviceConfig_IsDeprecated.
Namespace PaymentEngine
    Friend Class Device_IngenicoRBA_iPP
        Inherits Device_IngenicoRBA_Core
        Implements IDeviceConfig_IsDeprecated

        Public Sub New()
            MyBase.New()

        End Sub

    End Class
End Namespace
