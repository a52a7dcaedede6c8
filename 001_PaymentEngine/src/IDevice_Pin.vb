' Device_Verifone1000 implements this by sending the card and the amount over serial and parsing
' the reply.
Imports System.ComponentModel
Imports ralroRex.xEMV
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Interface IDevice_Pin
    Function Pin(workerBee As BackgroundWorker, amount As Decimal, cardNumber As String, isCardNumberEncrypted As Boolean, command As String) As String
End Interface
End Namespace
