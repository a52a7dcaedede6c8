' Collects a PIN packet from a device implementing IDevice_Pin on the background worker. The card
' number sent to the device comes from GetCardNumberForPin. The packet is either returned alone or
' written into the request's xDUKPT and returned as the text of a copy of the request's
' dictionary. RemoveCardNumberForPin is a separate shared helper that drops the fakecardnumber
' entry from a request's AdditionalParameters.
Imports ralroRex
Imports ralroRex.xEnum
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class PinRequest
    Inherits BaseRequest
    ''' <summary>
    ''' The key that RemoveCardNumberForPin removes from AdditionalParameters.
    ''' </summary>
    Private Const FakeCardnumberKey As String = "fakecardnumber"
    Private ReadOnly amount As Decimal
    Private ReadOnly cardData As String = ""
    Private ReadOnly command As String
    Private ReadOnly data As xTransaction.Request
    Private ReadOnly isCardNumberEncrypted As Boolean

    Public Sub New(ByVal settings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal amount As Decimal, ByVal cardData As String, ByVal data As xTransaction.Request, ByVal validateIdentifier As Boolean, command As String, ByVal isCardNumberEncrypted As Boolean)
        MyBase.New(settings, validateIdentifier)
        Me.amount = amount
        Me.data = data
        Me.cardData = cardData
        Me.command = command
        Me.isCardNumberEncrypted = isCardNumberEncrypted
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_Pin = TryCast(Me.MyDevice, IDevice_Pin)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            Dim cardNumber As String = GetCardNumberForPin()

            Dim pinPacket As String = Nz(mDevice.Pin(DirectCast(sender, System.ComponentModel.BackgroundWorker), amount, cardNumber, Me.isCardNumberEncrypted, command), "")

            ' With no request, the raw packet is the result. With one, the packet is written into
            ' the request object itself before conversion, so the caller's request is changed too.
            If data Is Nothing Then
                e.Result = pinPacket
            Else
                data.xDUKPT = pinPacket
                e.Result = data.ToDictionary().ToCopy(True).ToString
            End If
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub

    Private Function GetCardNumberForPin() As String
        Dim returnValue As String

        ' The fake number is used only when the card number is flagged encrypted and one is
        ' present. For example, an encrypted card with an empty FakeCardNumber falls through to
        ' parsing cardData. AndAlso means data is not read when the flag is False.
        If Me.isCardNumberEncrypted AndAlso data.FakeCardNumber.IsNullOrEmpty = False Then
            returnValue = data.FakeCardNumber
        Else
            ' IsMagstripe(cardData) is handed to the parser along with the same data, and only the
            ' parsed CardNumber is kept.
            returnValue = solvodexParse.solvodexParse.CreditCard(cardData, solvodexParse.solvodexParse.IsMagstripe(cardData), False, False, "", False).CardNumber
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Shared, so it can clear the key from any request without a PinRequest instance.
    ''' </summary>
    Public Shared Sub RemoveCardNumberForPin(ByVal data As xTransaction.Request)
        data.AdditionalParameters.RemoveIfExists(FakeCardnumberKey)
    End Sub
End Class
End Namespace
