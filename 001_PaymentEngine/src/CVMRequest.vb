Namespace PaymentEngine

    Friend Class CVMRequest : Inherits BaseRequest
        Private MyAmount As Decimal
        Private MyData As ralroRex.solvodexDictionary
        Private MyIsNegativeAmount As Boolean
        Private MyCommand As String

        Public Sub New(setSettings As modPaymentEngine.PaymentEngineSettings, Amount As Decimal, IsNegativeAmount As Boolean, Data As ralroRex.solvodexDictionary, PaymentEngineForm As frmPaymentEngine, Command As String)
            MyBase.New(setSettings, False)
            MyAmount = Amount
            MyData = Data
            MyIsNegativeAmount = IsNegativeAmount
            MyCommand = Command
        End Sub

        ''' <summary>
        ''' Runs on the background worker thread. Exceptions are logged and not rethrown, so the
        ''' completed handler sees no Error and must treat "-1" as failure. That includes a device
        ''' that is not IDeviceEmvPinCvm. A Nothing result from the device becomes "".
        ''' </summary>
        Private Sub WorkerBee_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
            Try
                ralroRex.Logger.Log("Enter")
                e.Result = ralroRex.Nz(DirectCast(MyDevice, IDeviceEmvPinCvm).PinCvm(DirectCast(sender, System.ComponentModel.BackgroundWorker), MyAmount, MyIsNegativeAmount, MyData, MyCommand), "")
            Catch ex As Exception
                ralroRex.Logger.LogException_LogOnly(ex)
                e.Result = "-1"
            Finally
                ralroRex.Logger.Log("Exit")
            End Try
        End Sub

    End Class

End Namespace
