' Runs a full transaction on the background worker through a device implementing IDevice_OOS,
' passing the request and the debit flag. A Nothing answer becomes "". Any exception, an
' unsupported device included, becomes the text of ExceptionResponse, so e.Result is set whether
' the call succeeds or throws.
Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
    Friend Class TransactionRequest
        Inherits BaseRequest
        Private ReadOnly transactionRequest As xTransaction.Request
        Private ReadOnly isDebit As Boolean

        Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings,
                       ByVal transactionRequest As xTransaction.Request,
                       ByVal isDebit As Boolean)

            ' No validateIdentifier choice is offered here; True is always passed to BaseRequest.
            MyBase.New(setSettings, True)
            Me.transactionRequest = transactionRequest
            Me.isDebit = isDebit
        End Sub

        Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
            Try

                Logger.Log("Enter", "WorkerBee_DoWork")

                Dim mDevice As IDevice_OOS = TryCast(Me.MyDevice, IDevice_OOS)

                If mDevice Is Nothing Then
                    Throw New Exception_Info("Device not supported")
                End If

                e.Result = Nz(mDevice.Transaction(DirectCast(sender, System.ComponentModel.BackgroundWorker),
                                                  transactionRequest,
                                                  Me.isDebit), "")
                ' If a cancel was requested while Transaction ran, its result is still assigned.
                ' It becomes unreadable to RunWorkerCompleted once e.Cancel is set.
                If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                End If
            Catch ex As Exception
                ' The failure is logged and handed on as an error result, so callers can tell it
                ' from an empty one.
                Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
                e.Result = xGateway.modGateway.ExceptionResponse(ex).ToString
            Finally
                Logger.Log("Exit", "WorkerBee_DoWork")
            End Try
        End Sub
    End Class
End Namespace
