Namespace PaymentEngine.IDTech
    ''' <inheritdoc />
    Friend Class VP3300
        Inherits Core
        Implements IDeviceEmvQuickChip

    End Class
End Namespace
