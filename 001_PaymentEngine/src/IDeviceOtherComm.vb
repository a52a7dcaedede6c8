Imports ralroRex

Namespace PaymentEngine
Friend Interface IDevice_OtherComm
    Sub InstantiateOtherComm()
End Interface
Friend Interface IDevice_Serial
    Sub InstantiateSerial() 'Open the ports. Typically also suppress the status popups that tell you about connecting
End Interface

''' <summary>
''' Transaction returns a solvodexDictionary. SendCommand returns text, which in Device_PVM is the
''' reply's ResultText.
''' </summary>
Friend Interface IDevice_OOS
    Function Transaction(ByVal WorkerBee As System.ComponentModel.BackgroundWorker, ByVal Request As xTransaction.Request, ByVal IsDebit As Boolean) As solvodexDictionary
    Function SendCommand(ByVal Command As String) As String
End Interface
End Namespace
