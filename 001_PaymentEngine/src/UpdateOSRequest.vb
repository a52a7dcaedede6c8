' Runs UpdateOS on the background worker with no arguments. Unlike the other device calls here,
' the worker is not handed to the device, and a pending cancel is looked at only after the update
' returns.
Imports ralroRex

Namespace PaymentEngine
''' <summary>
''' Updates the reader's OS. A failure comes back as an error result; a completed update leaves e.Result Nothing.
''' </summary>
Friend Class UpdateOsRequest
    Inherits BaseRequest

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings)
        MyBase.New(settings, False)
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_UpdateOS = TryCast(Me.MyDevice, IDevice_UpdateOS)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            ' UpdateOS returns no value, so e.Result is assigned only in the Catch.
            mDevice.UpdateOS()
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
            ' An unsupported device also lands here and is reported through ExceptionResponse,
            ' like any failure of the update.
            e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
