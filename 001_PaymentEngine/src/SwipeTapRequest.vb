Imports ralroRex

Namespace PaymentEngine
    ''' <summary>
    ''' Background job that asks a reader implementing IDevice_Swipe for a swipe or tap of amount.
    ''' It passes True for the base argument that other requests take as validateIdentifier.
    ''' </summary>
    Friend Class SwipeTapRequest
        Inherits BaseRequest
        Private amount As Decimal

        Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, amount As Decimal)
            MyBase.New(setSettings, True)

            Me.amount = amount
        End Sub

        Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
            Try

                Logger.Log("Enter", "WorkerBee_DoWork")

                Dim mDevice As IDevice_Swipe = TryCast(Me.MyDevice, IDevice_Swipe)

                If mDevice Is Nothing Then
                    Throw New Exception_Info("Device not supported")
                End If

                ' The worker is handed to the device call so the call can reach
                ' CancellationPending. Nz turns a Nothing answer into "".
                ' A failure of the read comes back as an error result with its reason, as a terminal's
                ' transaction does.
                Try
                    e.Result = Nz(mDevice.Swipe(DirectCast(sender, System.ComponentModel.BackgroundWorker), amount), "")
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
                    e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
                End Try
                If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                End If
            Catch ex As Exception
                ' An unsupported device is only logged. e.Result stays Nothing and RunWorkerCompleted
                ' sees no Error.
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
            Finally
                Logger.Log("Exit", "WorkerBee_DoWork")
            End Try
        End Sub
    End Class
End Namespace
