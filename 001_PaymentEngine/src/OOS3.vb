' Three device classes share the device behaviour of OOS3.Device_OOS3_Core. One adds nothing, one
' adds signature capture through IDevice_Signature, and a third inherits the signature class and
' also implements IDeviceConfig_IsDeprecated.
Imports System.ComponentModel

Namespace PaymentEngine
    Friend Class Device_OOS3_NoSignature
        Inherits OOS3.Device_OOS3_Core

    End Class
    Friend Class Device_OOS3_Signature
        Inherits OOS3.Device_OOS3_Core
        Implements IDevice_Signature

        Public Overloads Function Signature(ByVal WorkerBee As BackgroundWorker, ByVal Message As String, ByVal SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
            Return Signature_Core(WorkerBee, Message)
        End Function
    End Class
    Friend Class DeviceOOS3Legacy
        Inherits Device_OOS3_Signature
        Implements IDeviceConfig_IsDeprecated

    End Class
End Namespace
