Namespace PaymentEngine
''' <summary>
''' PAX A-series terminals on the newer message set: the same terminal-run transaction, link and
''' cancel as the OOS3 driver, with the driver's own terminal commands (the serial number and batch
''' variables) sent as version 1.47.
''' </summary>
Friend Class DevicePaxV13
    Inherits OOS3.Device_OOS3_Core

    Protected Overrides ReadOnly Property PaxVersion As PAX.xPAX.ApiVersion
        Get
            Return PAX.xPAX.ApiVersion.v1_47
        End Get
    End Property

End Class
End Namespace
