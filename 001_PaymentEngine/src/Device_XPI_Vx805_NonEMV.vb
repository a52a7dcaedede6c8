' Non-EMV Vx805 terminal: Device_XPI_Core built with both flags False, reporting its configuration
' as "Non-EMV".
Namespace PaymentEngine
Friend Class Device_XPI_Vx805_NonEMV
	Inherits Device_XPI_Core
	Implements IDevice_Description

	Sub New()
		MyBase.New(False, False)
	End Sub
	Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
		Return "Non-EMV"
	End Function
End Class
End Namespace
