' Takes the shared Ingenico core and adds signature capture: each signature request goes with its
' format straight to the core's Signature_Core. The class is marked by IDeviceConfig_IsDeprecated.
Namespace PaymentEngine
    Friend Class Device_IngenicoRBA_iSC
        Inherits Device_IngenicoRBA_Core
        Implements IDevice_Signature, IDeviceConfig_IsDeprecated

        Public Sub New()
            MyBase.New()

        End Sub

        Public Function Signature(WorkerBee As System.ComponentModel.BackgroundWorker, Message As String, SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
            Return Signature_Core(WorkerBee, Message, SignatureFormat)
        End Function

    End Class
End Namespace
