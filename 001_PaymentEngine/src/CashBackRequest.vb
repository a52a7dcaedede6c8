' Prompts the device for a cash-back choice on the inherited background worker, passing the stored
' transaction amount, and returns the reply as the work result.
Imports System.ComponentModel
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger

Namespace PaymentEngine
Friend Class CashBackRequest
    Inherits BaseRequest

    Public amount As Decimal
    Public Sub New(setSettings As PaymentEngineSettings, amount As Decimal)
        MyBase.New(setSettings, False)
        Me.amount = amount
    End Sub

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim PromptCB As IDevice_Cashback

            PromptCB = TryCast(MyDevice, IDevice_Cashback)

            If PromptCB Is Nothing Then Throw New Exception_Info("Device not supported")

            ' The reply goes through Nz with "" as the fallback before it becomes the result.
            e.Result = ralroRex.solvodexCore.Nz(PromptCB.PromptForCashback(amount, ""), "")

            ' Cancellation is checked only after the prompt returns; once Cancel is set, reading
            ' Result in the completed handler throws.
            If CType(sender, BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            xLogger.LogException_LogOnly(ex, NameOf(WorkerBee_DoWork))
        Finally
            xLogger.Log("Exit")
        End Try

    End Sub


End Class
End Namespace
