' Defines an exception that carries only a caller-supplied message, passed unchanged to Exception.
Namespace PaymentEngine
Public Class CashbackException
	Inherits Exception

	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub


End Class 'CashbackException
End Namespace
