' Asks the device for a free entry on the inherited background worker and returns what was entered
' as the work result. No input is stored, so the request carries only its settings.
Imports System.ComponentModel
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger

Namespace PaymentEngine
Friend Class PromptEntryRequest
    Inherits BaseRequest

    Public Sub New(settings As PaymentEngineSettings)
        MyBase.New(settings, False)

    End Sub

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim PromptForAmountEntry As IDevice_PromptEntry

            PromptForAmountEntry = TryCast(MyDevice, IDevice_PromptEntry)
            If PromptForAmountEntry Is Nothing Then Throw New Exception_Info("Device not supported")

            ' The entry goes through Nz with "" as the fallback. When the device lacks the
            ' interface, the throw above is only logged and Result stays unset.
            e.Result = ralroRex.solvodexCore.Nz(PromptForAmountEntry.PromptEntry(), "")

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
