' Prompts the device for a phone number on the background worker and returns what was entered,
' with Nothing turned into "". The constructor forwards its validateIdentifier flag to BaseRequest
' unchanged.
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class PhoneRequest
    Inherits BaseRequest

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal validateIdentifier As Boolean)
        MyBase.New(settings, validateIdentifier)
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_PhonePrompt = TryCast(Me.MyDevice, IDevice_PhonePrompt)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            e.Result = Nz(mDevice.PromptForPhone(DirectCast(sender, System.ComponentModel.BackgroundWorker)), "")
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' An unsupported device or a failed prompt is only logged. e.Result stays Nothing,
            ' which differs from the "" given for an empty answer.
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub
End Class
End Namespace
