Imports IDTechSDK

Namespace PaymentEngine.IDTech
    ''' <inheritdoc />
    Friend Class VP3350
        Inherits Core
        Implements IDeviceEmvQuickChip
    End Class
End Namespace
