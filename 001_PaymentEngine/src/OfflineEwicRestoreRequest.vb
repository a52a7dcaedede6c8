' Restores an offline eWIC balance synchronously, with no background worker, and reports success
' as a Boolean.
Imports ralroRex

Namespace PaymentEngine
Friend Class OfflineEwicRestoreRequest
    Inherits BaseRequest
    Private transactionRequest As xTransaction.Request

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal request As xTransaction.Request)
        MyBase.New(settings, True)
        Me.transactionRequest = request
    End Sub

    ''' <summary>
    ''' Returns the device's own answer. An unsupported device or any exception from
    ''' RestoreEwicBalance is logged and becomes False, so False covers both a refused restore and a
    ''' failure.
    ''' </summary>
    Public Function Restore() As Boolean
        Try

            Logger.Log("Enter", "Restore")

            Dim mDevice As IDevice_SupportsOfflineEwic = TryCast(Me.MyDevice, IDevice_SupportsOfflineEwic)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            Return mDevice.RestoreEwicBalance(Me.transactionRequest)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Restore")
            Return False
        Finally
            Logger.Log("Exit", "Restore")
        End Try

    End Function
End Class
End Namespace
