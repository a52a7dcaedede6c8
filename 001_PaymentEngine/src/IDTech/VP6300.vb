Imports IDTechSDK

Namespace PaymentEngine.IDTech
    ''' <inheritdoc />
    Friend Class VP6300
        Inherits Core
        Implements IDeviceEmvQuickChip
    End Class
End Namespace
