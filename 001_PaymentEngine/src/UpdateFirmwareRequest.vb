Imports System.ComponentModel
Imports IDTechSDK
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger


Namespace PaymentEngine
''' <summary>
''' Runs a firmware update on the terminal in the background; a failure comes back as an error result.
''' </summary>
Friend Class UpdateFirmwareRequest
    Inherits BaseRequest

    Public Sub New(settings As PaymentEngineSettings)
        MyBase.New(settings, False)


    End Sub

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim DoUpdate As IDevice_UpdateFirmware
            DoUpdate = TryCast(MyDevice, IDevice_UpdateFirmware)

            If DoUpdate Is Nothing Then Throw New Exception_Info("Device not supported")

            DoUpdate.UpdateFirmware()

            ' Checked only after UpdateFirmware returns, so a cancel request never interrupts the
            ' update itself.
            If CType(sender, BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' Any failure, including an unsupported device, is logged and handed on as an error
            ' result, so the caller can tell it from a completed update.
            xLogger.LogException_LogOnly(ex, NameOf(WorkerBee_DoWork))
            e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
        Finally
            xLogger.Log("Exit")
        End Try
    End Sub
End Class
End Namespace
