Namespace PaymentEngine
Module Verifone1000
    ''' <summary>
    ''' Verifone 1000 - Deprecated
    ''' </summary>
    Partial Friend Class Device_Verifone1000
        Implements IDevice,
                           IDevice_Serial, IDevice_Pin, IDevice_Cancel, IDeviceConfig_IsDeprecated
        ''' <summary>
        ''' Settings is implemented privately, so callers reach it only through IDevice.
        ''' </summary>
        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings
    End Class
End Module
End Namespace
