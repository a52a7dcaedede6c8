' Asks the device for an account type for a given amount on the inherited WorkerBee background
' worker and returns the device's reply as the work result. The constructor stores the amount that
' the prompt later receives.
Imports System.ComponentModel
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger

Namespace PaymentEngine
Friend Class AccountTypeRequest
    Inherits BaseRequest

    Public amount As Decimal
    Public Sub New(settings As PaymentEngineSettings, transactionAmount As Decimal)
        MyBase.New(settings, False)

        amount = transactionAmount
    End Sub

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim PromptForAcctType As IDevice_AccountType
            PromptForAcctType = TryCast(MyDevice, IDevice_AccountType)
            ' A device without this interface raises an error that the catch below only logs, so
            ' the work ends with no Result set.
            If PromptForAcctType Is Nothing Then Throw New Exception_Info("Device not supported")
            e.Result = PromptForAcctType.PromptAccountType(amount)
        Catch ex As Exception
            xLogger.LogException(ex)
        Finally
            xLogger.Log("Exit")
        End Try
    End Sub

End Class
End Namespace
