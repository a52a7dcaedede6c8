' Carries four flags that tell the listener which device options to show: initialize, PVM menu
' options, OS update and XPI update. The constructor copies each flag unchanged, and the class has
' no other logic.
Namespace PaymentEngine
Friend Class StartedPaymentEngineInitializeEventArgs
    Inherits EventArgs
    Friend ShowDeviceInitializeOption As Boolean
    Friend ShowDevicePvmMenuOptions As Boolean
    Friend ShowDeviceUpdateOsOption As Boolean
    Friend ShowDeviceUpdateXpiOption As Boolean
    Friend Sub New(ByVal showDeviceInitializeOption As Boolean, ByVal showDevicePvmMenuOptions As Boolean, ByVal showDeviceUpdateOsOption As Boolean, ByVal showDeviceUpdateXpiOption As Boolean)
        Me.ShowDeviceInitializeOption = showDeviceInitializeOption
        Me.ShowDevicePvmMenuOptions = showDevicePvmMenuOptions
        Me.ShowDeviceUpdateOsOption = showDeviceUpdateOsOption
        Me.ShowDeviceUpdateXpiOption = showDeviceUpdateXpiOption
    End Sub
End Class
End Namespace
