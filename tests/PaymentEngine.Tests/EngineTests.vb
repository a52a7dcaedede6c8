Imports System.Windows.Forms
Imports PaymentEngine
Imports ralroRex.xGateway

''' <summary>The engine's jobs through xTransaction.Request, against the gateway stand-in.</summary>
Public Class EngineTests
    Implements IClassFixture(Of GatewayStandInFixture)

    Friend Shared Function NewRequest(command As String, amount As Decimal) As PaymentEngine.xTransaction.Request
        Return New PaymentEngine.xTransaction.Request With {
            .xKey = "key", .xVersion = "5.0.0", .xSoftwareName = "Tests", .xSoftwareVersion = "1.0",
            .xCommand = command, .xAmount = amount}
    End Function

    ''' <summary>Waits, keeping the window responsive, until the engine takes keyed entry.</summary>
    Friend Shared Sub WaitForEntry(form As frmPaymentEngine)
        Dim until = Date.Now.AddSeconds(20)
        While (form.PaymentEngineInitializeBackgroundWorker.IsBusy OrElse Not form.cmdSubmit.Enabled) AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Types a card into the window and presses Process Payment.</summary>
    Friend Shared Sub KeyCard(form As frmPaymentEngine, cardNumber As String)
        WaitForEntry(form)
        form.txtCardNumber.Text = cardNumber
        form.txtExpiration.Text = "1230"
        form.txtCVV.Text = "123"
        form.txtName.Text = "Pat Doe"
        form.txtStreet.Text = "1 Main St"
        form.txtZip.Text = "10001"
        form.cmdSubmit.PerformClick()
    End Sub

    <Fact>
    Public Sub SilentRequestWithoutKeyIsAnsweredWithTheError()
        Dim request = NewRequest("cc:sale", 4.25D)
        request.xKey = ""
        request.Settings.EnableSilentMode = True
        Dim response = request.ProcessOutOfScope()
        Assert.False(response.Approved)
        Assert.Equal("Required Variable: xKey", response.xError)
    End Sub

    <Fact>
    Public Sub KeyedSaleInTheWindowIsApprovedAndClosesIt()
        Dim request = NewRequest("cc:sale", 12D)
        request.EnableKeyedEntry = True
        request.ExitFormIfApproved = True
        Dim response = WithOpenForm(Of frmPaymentEngine, ralroRex.xGateway.Transaction.Response)(
            Function() request.ProcessOutOfScope(), Sub(form) KeyCard(form, "4111111111111111"))
        Assert.True(response.Approved, response.FormattedResponse)
        Assert.True(response.xRefNum > 0)
    End Sub
End Class
