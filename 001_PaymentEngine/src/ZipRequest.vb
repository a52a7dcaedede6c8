' Prompts the device for a ZIP code on the background worker and returns the entry, with Nothing
' becoming "". The constructor always passes False to BaseRequest, where EmailRequest and
' PhoneRequest let the caller choose.
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class ZipRequest
    Inherits BaseRequest
    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings)
        MyBase.New(settings, False)
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_ZipPrompt = TryCast(Me.MyDevice, IDevice_ZipPrompt)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            e.Result = Nz(mDevice.PromptForZip(DirectCast(sender, System.ComponentModel.BackgroundWorker)), "")
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' Failures, an unsupported device among them, are only logged. e.Result remains
            ' Nothing and RunWorkerCompleted receives no Error.
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
