' Runs an offline eWIC sale on the background worker. The device receives the worker, the
' transaction request and a TempStore of balances, and its answer becomes the result, with Nothing
' turned into "". The TempStore is taken from the caller at construction and handed on unchanged.
Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class OfflineEwicSaleRequest
    Inherits BaseRequest
    Private ReadOnly transactionRequest As xTransaction.Request
    Private ReadOnly balanceStore As TempStore

    Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal request As xTransaction.Request, ByVal balanceStore As TempStore)
        MyBase.New(setSettings, True)
        Me.transactionRequest = request
        Me.balanceStore = balanceStore
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_SupportsOfflineEwic = TryCast(Me.MyDevice, IDevice_SupportsOfflineEwic)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            ' Cancellation is checked only after InsertOfflineEwic returns. A sale that completes
            ' while a cancel is pending still sets e.Cancel, and RunWorkerCompleted then cannot
            ' read the result.
            e.Result = Nz(mDevice.InsertOfflineEwic(DirectCast(sender, System.ComponentModel.BackgroundWorker), Me.transactionRequest, Me.balanceStore), "")
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' An unsupported device or a failed sale is only logged, leaving e.Result Nothing
            ' instead of "".
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
