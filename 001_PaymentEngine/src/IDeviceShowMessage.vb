' Display and signature interfaces: show up to four lines, a request's items, or a long message,
' with or without a two-button confirmation. Others capture a signature in a chosen format and
' read back signature data as text.
Imports System.ComponentModel

Namespace PaymentEngine
Friend Interface IDevice_ShowMessage
    ''' <summary>
    ''' Only Line1 is required, and the other three lines default to empty.
    ''' </summary>
    Sub ShowMessage(Line1 As String, Optional ByVal Line2 As String = "", Optional ByVal Line3 As String = "", Optional ByVal Line4 As String = "")
End Interface

Friend Interface IDevice_ShowItems
    Sub ShowItems(Request As xTransaction.Request)
End Interface

Friend Interface IDevice_ShowLongMessage
    Sub ShowLongMessage(Message As String)
End Interface

Friend Interface IDevice_ShowLongMessageWithConfirmation
    Function ShowLongMessageWithConfirmation(ByVal Message As String, ByVal Button1Text As String, ByVal Button2Text As String) As String
End Interface

Friend Interface IDevice_Signature
    Function Signature(WorkerBee As BackgroundWorker, Message As String, MySignatureFormat As SignatureRequest.SignatureFormat) As String
End Interface

Friend Interface IDevice_SignatureData
    Function GetSignatureDeta() As String
End Interface
End Namespace
