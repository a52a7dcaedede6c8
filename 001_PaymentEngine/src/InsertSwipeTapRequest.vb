Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
''' <summary>
''' Starts an EMV card read on a reader implementing IDevice_EMV. The request, amount, negative flag
''' and debit flag go to the device unchanged.
''' </summary>
Friend Class InsertSwipeTapRequest
    Inherits BaseRequest
    Private transactionRequest As xTransaction.Request
    Private amount As Decimal
    Private isNegativeAmount As Boolean
    Private isDebit As Boolean

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal request As xTransaction.Request, ByVal amount As Decimal, ByVal isNegativeAmount As Boolean, ByVal isDebit As Boolean, paymentEngineForm As frmPaymentEngine)
        MyBase.New(settings, True)
        Me.transactionRequest = request
        Me.amount = amount
        Me.isNegativeAmount = isNegativeAmount
        Me.isDebit = isDebit
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_EMV = TryCast(Me.MyDevice, IDevice_EMV)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            ' The worker goes to the device call. A cancel is reported only after the call
            ' returns, and then RunWorkerCompleted cannot read Result.
            ' A failure of the read comes back as an error result with its reason, as a terminal's
            ' transaction does.
            Try
                e.Result = Nz(mDevice.Insert(DirectCast(sender, System.ComponentModel.BackgroundWorker), Me.transactionRequest, Me.amount, Me.isNegativeAmount, Me.isDebit), "")
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
                e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
            End Try
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' An unsupported device leaves the result Nothing, never "".
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
