Imports ralroRex.xGateway

''' <summary>Gateway transactions and recovery through ralroRex, against the gateway stand-in.</summary>
Public Class GatewayTests
    Implements IClassFixture(Of GatewayStandInFixture)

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
        Dim sale = NewRequest().QuickSale(20D, token)
        Assert.True(sale.Approved, sale.FormattedResponse)
        Assert.True(sale.xRefNum > 0)

        Assert.True(NewRequest().QuickRefund(sale.xRefNum, 5D).Approved)
        Dim void = NewRequest().QuickVoid(sale.xRefNum)
        Assert.True(void.Approved, void.FormattedResponse)
    End Sub

    <Fact>
    Public Sub RecoveryFindsTheApprovedTransactionByInvoice()
        Dim request = NewRequest()
        request.xCommandType = EnumCommandType.CC_Sale
        request.xAmount = 7.5D
        request.xCardNum = "4111111111111111"
        request.xExp = "1230"
        request.xInvoice = "INV" & Date.Now.Ticks
        Dim sale = request.Process()
        Assert.True(sale.Approved, sale.FormattedResponse)

        Dim recovered = modGateway.RequestFailedToConnectRecovery(request, Date.Now, eHost.X1, Nothing)
        Assert.True(recovered.Approved, recovered.FormattedResponse)
        Assert.Equal(sale.xRefNum, recovered.xRefNum)
    End Sub
End Class
