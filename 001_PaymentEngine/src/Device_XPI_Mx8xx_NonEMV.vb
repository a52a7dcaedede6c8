' Non-EMV Mx8xx terminal: Device_XPI_Mx_NonEMV unchanged, marked deprecated.
Namespace PaymentEngine
Friend Class Device_XPI_Mx8xx_NonEMV
	Inherits Device_XPI_Mx_NonEMV
	Implements IDeviceConfig_IsDeprecated

End Class
End Namespace
