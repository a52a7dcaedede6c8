' The VP6800 reader takes the PIN during its own card read. Pin runs such a read through
' PinFromCardRead and returns its xDUKPT. PinCvm builds xDUKPT on the card data it is given,
' instead of asking the reader again.
Imports System.ComponentModel
Imports IDTechSDK
Imports ralroRex

Namespace PaymentEngine.IDTech
    Partial Friend Class VP6800
        Inherits Core
        Implements IDeviceEmvPinCvm
        Implements IDevice_Pin
        Implements IDeviceEmvQuickChip

        Public Function PinCvm(workerBee As BackgroundWorker,
                               amount As Decimal,
                               isNegativeAmount As Boolean,
                               data As solvodexDictionary,
                               command As String) As solvodexDictionary Implements IDeviceEmvPinCvm.PinCvm

            Try
                Logger.Log("Enter", MethodName_Caller)
                ' The value is the PIN block, then the KSN, the same join OnTransactionData makes.
                ' Add throws if xDUKPT is already present. Only xTag99 is removed afterwards, so
                ' the KSN stays under xTagDFEE51.
                data.Add("xDUKPT", data.TryGetValue("xTag99") & data.TryGetValue("xTagDFEE51"))
                data.RemoveIfExists("xTag99")
                Return data

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>The PIN comes in the reader's own card read (PinFromCardRead).</summary>
        Public Function Pin(workerBee As BackgroundWorker,
                            amount As Decimal,
                            cardNumber As String,
                            isCardNumberEncrypted As Boolean,
                            command As String) As String Implements IDevice_Pin.Pin
            Return PinFromCardRead(workerBee, amount)
        End Function

    End Class

End Namespace
