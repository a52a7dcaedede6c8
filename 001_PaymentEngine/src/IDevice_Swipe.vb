' Card swipe for an amount, with the card read returned as a string.
Imports System.ComponentModel
Imports ralroRex.xEMV
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Interface IDevice_Swipe
    Function Swipe(WorkerBee As BackgroundWorker, ByVal Amount As Decimal) As String
End Interface
End Namespace
