Imports ralroRex.xGateway

''' <summary>Gateway transactions and recovery through ralroRex, against the gateway stand-in.</summary>
Public Class GatewayTests
    Implements IClassFixture(Of GatewayStandInFixture)

    ''' <summary>
    ''' Each call builds a fresh request, so no field set for one transaction carries into the next.
    ''' </summary>
    Private Shared Function NewRequest() As Transaction.Request
        Return New Transaction.Request(New RequestSettings("key", "5.0.0", "Tests", "1.0"))
    End Function

    Private Shared Function SavedCardToken() As String
        Dim save = NewRequest()
        save.xCommandType = EnumCommandType.CC_Save
        save.xCardNum = "4111111111111111"
        save.xExp = "1230"
        Return save.Process().xToken
    End Function

    <Fact>
    Public Sub QuickCallsSellRefundAndVoidByToken()
        Dim token = SavedCardToken()
        ' The sale's xRefNum is what the refund and void below refer to.
        Dim sale = NewRequest().QuickSale(20D, token)
        Assert.True(sale.Approved, sale.FormattedResponse)
        Assert.True(sale.xRefNum > 0)

        Dim refund = NewRequest().QuickRefund(sale.xRefNum, 5D)
        Assert.True(refund.Approved, refund.FormattedResponse)
        ' xAuthAmount comes back as text with two decimals, so 5D is checked as "5.00".
        Assert.Equal("5.00", refund.xAuthAmount)
        ' A void takes back the whole sale; a refund would take only the 15.00 left.
        Dim void = NewRequest().QuickVoid(sale.xRefNum)
        Assert.True(void.Approved, void.FormattedResponse)
        Assert.Equal("20.00", void.xAuthAmount)
    End Sub

    <Fact>
    Public Sub RecoveryFindsTheApprovedTransactionByInvoice()
        ' Date.Now.Ticks keeps this run's invoice apart from invoices left by earlier runs.
        Dim invoice = "INV" & Date.Now.Ticks
        Dim NewSale = Function()
                          Dim sell = NewRequest()
                          sell.xCommandType = EnumCommandType.CC_Sale
                          sell.xAmount = 7.5D
                          sell.xCardNum = "4111111111111111"
                          sell.xExp = "1230"
                          sell.xInvoice = invoice
                          Return sell
                      End Function
        ' An older sale and a newer voided one under the same invoice are passed over.
        Assert.True(NewSale().Process().Approved)
        ' More than a second between sales puts each sale's time in a different second.
        Threading.Thread.Sleep(1100)
        Dim request = NewSale()
        Dim sale = request.Process()
        Assert.True(sale.Approved, sale.FormattedResponse)
        Threading.Thread.Sleep(1100)
        ' The third sale is voided right away, so the newest transaction under the invoice is not
        ' approved.
        Assert.True(NewRequest().QuickVoid(NewSale().Process().xRefNum).Approved)

        ' Recovery must return the middle sale's reference number, not the older sale's and not
        ' the voided one's.
        Dim recovered = modGateway.RequestFailedToConnectRecovery(request, Date.Now, eHost.X1, Nothing)
        Assert.True(recovered.Approved, recovered.FormattedResponse)
        Assert.Equal(sale.xRefNum, recovered.xRefNum)
    End Sub
End Class
