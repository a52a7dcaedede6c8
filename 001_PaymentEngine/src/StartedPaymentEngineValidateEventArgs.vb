' Tells validation listeners whether the engine should use an external device.
Namespace PaymentEngine
Friend Class StartedPaymentEngineValidateEventArgs
    Inherits EventArgs
    Friend UseExternalDevice As Boolean

    Friend Sub New(ByVal useExternalDevice As Boolean)
        Me.UseExternalDevice = useExternalDevice
    End Sub
End Class
End Namespace
