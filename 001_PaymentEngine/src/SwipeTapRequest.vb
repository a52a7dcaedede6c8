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
                e.Result = Nz(mDevice.Swipe(DirectCast(sender, System.ComponentModel.BackgroundWorker), amount), "")
                If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                End If
            Catch ex As Exception
                ' Every failure thrown here, including an unsupported device, is only logged. e.Result
                ' stays Nothing and RunWorkerCompleted sees no Error. A driver that reports its
                ' failure returns it as an error result instead.
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
            Finally
                Logger.Log("Exit", "WorkerBee_DoWork")
            End Try
        End Sub
    End Class
End Namespace
