' EMV Vx805 terminal: Device_XPI_EMV built with the constructor flag False.
Namespace PaymentEngine
Friend Class Device_XPI_Vx805
	Inherits Device_XPI_EMV

	Sub New()
		MyBase.New(False)
	End Sub

End Class
End Namespace
