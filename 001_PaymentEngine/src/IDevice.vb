' IDevice is the base that device classes implement, exposing the settings they work from.
' Device_PVM and Device_Verifone1000 use those settings to pick their PinPad link and the device
' timeout. EnumRequestTypes names the kinds of request a device can be asked for. IDevice_EMV
' covers a chip-card flow: Insert reads the card, the HostResponse members pass the host's answer
' back to the card, and RemoveCard ends the flow.
Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
Public Interface IDevice
    Property Settings As PaymentEngineSettings
End Interface

Friend Enum EnumRequestTypes
    Swipe
    Pin
    Signature
    Transaction
    Email
    Phone
    Zip
    Confirmation
    UpdateOS
    UpdateFirmware
    PromptEntry
    CashBack
    PromptTip
    ResolveSerialNumberToIp
End Enum

Friend Interface IDevice_EMV
    Function Insert(ByVal WorkerBee As BackgroundWorker,
                    Request As xTransaction.Request,
                    ByVal Amount As Decimal,
                    ByVal IsNegativeAmount As Boolean,
                    ByVal IsDebit As Boolean) As solvodexDictionary
    ''' <summary>
    ''' Response is ByRef, so an implementation may replace the caller's response object.
    ''' </summary>
    Function HostResponse(Request As xTransaction.Request, ByRef Response As xGateway.Transaction.Response, HostDecision As xEMV.EnumHostDecision) As xEMV.EnumCryptogram
    Sub HostResponse_IssuerScript(ScriptTagName As String, ScriptTagData As String)
    Sub HostResponse_ChangeAuthAmount(AuthAmount As Decimal)
    Function HostResponse_2GAC(Tag8A As String, ByVal Tag91 As String, HostDecision As xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC
    Sub RemoveCard(Optional ByVal Line1 As String = "", Optional ByVal Line2 As String = "", Optional ByVal ShowMessageIfCardRemoved As Boolean = False)

End Interface
End Namespace
