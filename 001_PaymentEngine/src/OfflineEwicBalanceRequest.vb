' Reads an offline eWIC balance for the given transaction request through a device that implements
' IDevice_SupportsOfflineEwic, on the background worker. The request is held read-only from
' construction and passed unchanged to GetEwicBalance, and a Nothing answer becomes "".
Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class OfflineEwicBalanceRequest
    Inherits BaseRequest
    Private ReadOnly transactionRequest As xTransaction.Request

    Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal request As xTransaction.Request)
        ' True is passed here, where EmailRequest forwards its own validateIdentifier flag.
        MyBase.New(setSettings, True)
        Me.transactionRequest = request

    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_SupportsOfflineEwic = TryCast(Me.MyDevice, IDevice_SupportsOfflineEwic)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            e.Result = Nz(mDevice.GetEwicBalance(DirectCast(sender, System.ComponentModel.BackgroundWorker), transactionRequest), "")
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' Any failure, an unsupported device included, is swallowed here. RunWorkerCompleted
            ' then gets neither an Error nor a result.
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub


End Class
End Namespace
