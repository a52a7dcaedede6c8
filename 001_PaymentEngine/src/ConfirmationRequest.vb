' Shows a YES/NO confirmation on the device with up to two message lines and returns the chosen
' reply as the work result of the inherited background worker. The lines come from the constructor
' and are read only when the work runs.
Imports System.ComponentModel
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger

Namespace PaymentEngine
Friend Class ConfirmationRequest
    Inherits BaseRequest


    Public Sub New(settings As PaymentEngineSettings, messageLine1 As String, Optional messageLine2 As String = "")
        MyBase.New(settings, False)

        Me.messageLine1 = messageLine1
        Me.messageLine2 = messageLine2

    End Sub

    ''' <summary>
    ''' These are public fields, so a caller can change either line after construction and before
    ''' the worker starts.
    ''' </summary>
    Public messageLine1 As String, messageLine2 As String

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim PromptTheUser As IDevice_Prompt
            PromptTheUser = TryCast(MyDevice, IDevice_Prompt)

            If PromptTheUser Is Nothing Then Throw New Exception_Info("Device not supported")

            ' The title and choices are fixed here; only the message lines vary per request.
            e.Result = ralroRex.solvodexCore.Nz(PromptTheUser.Prompt("Confirmation", {"YES", "NO"}, messageLine1, messageLine2), "")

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
