Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
''' <summary>
''' Keyed card entry on a reader implementing IDeviceKeyed, always passing True to the base.
''' </summary>
Friend Class KeyedEntryRequest
    Inherits BaseRequest
    Private ReadOnly transactionRequest As xTransaction.Request

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal transactionRequest As xTransaction.Request)
        MyBase.New(settings, True)
        Me.transactionRequest = transactionRequest
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDeviceKeyed = TryCast(Me.MyDevice, IDeviceKeyed)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            ' This call is not wrapped in Nz and gets no worker. The result is whatever KeyedEntry
            ' returns, and a cancel is noticed only after entry ends. A failure of the entry comes
            ' back as an error result with its reason, as a failed card read does.
            Try
                e.Result = mDevice.KeyedEntry(Me.transactionRequest)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
                e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
            End Try
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
