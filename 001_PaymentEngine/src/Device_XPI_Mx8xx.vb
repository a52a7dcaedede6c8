' Mx8xx terminal: all behavior from Device_XPI_Mx, marked deprecated.
Namespace PaymentEngine
Friend Class Device_XPI_Mx8xx
	Inherits Device_XPI_Mx
	Implements IDeviceConfig_IsDeprecated
End Class
End Namespace
