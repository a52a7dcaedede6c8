' Adapts the XPI core device to the EMV, PIN CVM, description and account-type interfaces, with
' each member here forwarding its arguments unchanged to a matching helper and returning that
' helper's result. The class holds no state of its own, so call order and card state are governed
' entirely by the helpers it calls.
Namespace PaymentEngine
Friend Class Device_XPI_EMV
    Inherits Device_XPI_Core
    Implements IDevice_EMV, IDeviceEmvPinCvm, IDeviceEmvQuickChip, IDevice_Description, IDeviceConfig_IsDefault, IDevice_AccountType
    ''' <summary>
    ''' Only the Mx flag comes from the caller; the second base-constructor argument is fixed at
    ''' True for every instance.
    ''' </summary>
    Public Sub New(isMx As Boolean)
        MyBase.New(isMx, True)
    End Sub

    Public Function Insert(WorkerBee As System.ComponentModel.BackgroundWorker, Request As xTransaction.Request, Amount As Decimal, IsNegativeAmount As Boolean, IsDebit As Boolean) As ralroRex.solvodexDictionary Implements IDevice_EMV.Insert
        Return Insert_EMV(WorkerBee, Request, Amount, IsNegativeAmount, IsDebit)
    End Function

    Public Function PinCvm(workerBee As System.ComponentModel.BackgroundWorker, amount As Decimal, isNegativeAmount As Boolean, data As ralroRex.solvodexDictionary, command As String) As ralroRex.solvodexDictionary Implements IDeviceEmvPinCvm.PinCvm
        Return CVM_EMV(workerBee, amount, isNegativeAmount, data, command)
    End Function

    Public Function HostResponse(Request As xTransaction.Request, ByRef Response As ralroRex.xGateway.Transaction.Response, HostDecision As ralroRex.xEMV.EnumHostDecision) As ralroRex.xEMV.EnumCryptogram Implements IDevice_EMV.HostResponse
        ' Unlike the other forwards, this one also hands over the device instance itself, and
        ' Response stays ByRef so the caller receives the response the helper is given.
        Return HostResponse_EMV(Me, Request, Response, HostDecision)
    End Function

    Public Sub HostResponse_IssuerScript(ScriptTagName As String, ScriptTagData As String) Implements IDevice_EMV.HostResponse_IssuerScript
        ProcessIssuerScript(ScriptTagName, ScriptTagData)
    End Sub

    Public Sub HostResponse_ChangeAuthAmount(AuthAmount As Decimal) Implements IDevice_EMV.HostResponse_ChangeAuthAmount
        HostResponse_ChangeAuthAmount_EMV(AuthAmount)
    End Sub

    Public Function HostResponse_2GAC(Tag8A As String, Tag91 As String, HostDecision As ralroRex.xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC Implements IDevice_EMV.HostResponse_2GAC
        Return HostResponse_2GAC_EMV(Tag8A, Tag91, HostDecision)
    End Function

    Public Sub RemoveCard(Optional Line1 As String = "", Optional Line2 As String = "", Optional ShowMessageIfCardRemoved As Boolean = False) Implements IDevice_EMV.RemoveCard
        RemoveCard_EMV(Line1, Line2, ShowMessageIfCardRemoved)
    End Sub

    Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
        ' A fixed label, the same whether or not the device was built with the Mx flag.
        Return "EMV"
    End Function

    Public Function PromptAccountType(amount As Decimal) As String Implements IDevice_AccountType.PromptAccountType
        ' The amount is passed through so the prompt can be shown against the sale.
        Return AccountType(amount)
    End Function
End Class
End Namespace
