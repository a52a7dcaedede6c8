' Runs an EMV PIN cardholder-verification step on the background worker through a device
' implementing IDeviceEmvPinCvm. It passes the amount, the negative-amount flag, a
' solvodexDictionary of data and a command string. All of these are fixed read-only at
' construction, and False is always passed to BaseRequest.
Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
    Friend Class PinCvmRequest
        Inherits BaseRequest
        Private ReadOnly amount As Decimal
        Private ReadOnly data As ralroRex.solvodexDictionary
        Private ReadOnly isNegativeAmount As Boolean
        Private ReadOnly command As String

        Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, amount As Decimal, isNegativeAmount As Boolean, data As ralroRex.solvodexDictionary, paymentEngineForm As frmPaymentEngine, command As String)

            MyBase.New(setSettings, False)
            Me.amount = amount
            Me.data = data
            Me.isNegativeAmount = isNegativeAmount
            Me.command = command
        End Sub

        Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
            Try

                Logger.Log("Enter", "WorkerBee_DoWork")

                Dim mDevice As IDeviceEmvPinCvm = TryCast(Me.MyDevice, IDeviceEmvPinCvm)

                If mDevice Is Nothing Then
                    Throw New Exception_Info("Device not supported")
                End If

                ' A Nothing answer becomes "", and cancellation is noted only after PinCvm
                ' returns.
                e.Result = Nz(mDevice.PinCvm(DirectCast(sender, System.ComponentModel.BackgroundWorker), amount, Me.isNegativeAmount, data, Me.command), "")
                If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                End If
            Catch ex As Exception
                ' Any failure here, an unsupported device included, gives the result "-1" rather
                ' than leaving it Nothing. e.Cancel is not set on this path even if a cancel is
                ' pending.
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
                e.Result = "-1"
            Finally
                Logger.Log("Exit", "WorkerBee_DoWork")
            End Try
        End Sub
    End Class
End Namespace
