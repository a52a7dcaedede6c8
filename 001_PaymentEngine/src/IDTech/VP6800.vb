Imports System.ComponentModel
Imports IDTechSDK
Imports ralroRex

Namespace PaymentEngine.IDTech
    Partial Friend Class VP6800
        Inherits Core
        Implements IDeviceEmvPinCvm
        Implements IDevice_Pin
        Implements IDeviceEmvQuickChip

        ''' <summary>
        ''' Changes and returns the same dictionary. xDUKPT is set to xTag99 followed by xTagDFEE51.
        ''' xTag99 is removed and xTagDFEE51 stays.
        ''' </summary>
        Public Function PinCvm(workerBee As BackgroundWorker,
                               amount As Decimal,
                               isNegativeAmount As Boolean,
                               data As solvodexDictionary,
                               command As String) As solvodexDictionary Implements IDeviceEmvPinCvm.PinCvm

            Try
                Logger.Log("Enter", MethodName_Caller)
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

        ''' <summary>
        ''' The reader takes the PIN in its own card read: this runs one for amount and returns the
        ''' PIN block and KSN it gives (xTag99 followed by xTagDFEE51, as PinCvm makes xDUKPT).
        ''' </summary>
        Public Function Pin(workerBee As BackgroundWorker,
                            amount As Decimal,
                            cardNumber As String,
                            isCardNumberEncrypted As Boolean,
                            command As String) As String Implements IDevice_Pin.Pin
            Dim data = Insert(workerBee, Nothing, amount, False, True)
            Return data.TryGetValue("xTag99") & data.TryGetValue("xTagDFEE51")
        End Function

    End Class

End Namespace
