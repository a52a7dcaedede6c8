Imports ralroRex.xGateway
Imports ralroRex.Forms.xGateway

Public Class ReceiptTests
    ''' <summary>
    ''' Tags 9A (261214, YYMMDD) and 9F21 (153010, HHMMSS) give the printed time 12/14/26 03:30:10
    ''' PM; the CVM result Signature asks for a signature line.
    ''' </summary>
    Private Const ApprovedEmvSale As String = "xResult=A&xStatus=Approved&xRefNum=42&xAuthCode=AB12&xCommand=cc:sale&xAmount=12.50" &
        "&xMaskedCardNumber=4xxxxxxxxxxx1111&xCardType=Visa&xMID=123456789&xTID=0001&xBatch=7&xCurrency=USD&xInvoice=INV1" &
        "&xMerchantName=Corner+Shop&xName=JANE+DOE&xCVMResult=Signature&xTag9A=261214&xTag9F21=153010&xTag8A=3030&xAID=A0000000031010"

    ''' <summary>
    ''' The reply becomes a Response, its fields are copied into a Receipt, the language is set, and
    ''' the receipt data is generated before the printable text is built.
    ''' </summary>
    Private Shared Function PrintedReceipt(reply As String, merchantCopy As Boolean, Optional language As Receipt.EnumLanguage = Receipt.EnumLanguage.en_US) As String
        Dim response = New Transaction.Response(New solvodexDictionary(reply))
        Dim r As New Receipt
        response.ToDictionary.ToCopy(True).ToClass(r)
        r.xLanguage = language
        xGatewayReceipt.GenerateReceiptData(response, r, False)
        Return xGatewayReceipt.ResponseToDictionaryPrint(response, merchantCopy, "Receipts", language).ToString
    End Function

    <Fact>
    Public Sub ApprovedChipSaleReceipt()
        Dim text = PrintedReceipt(ApprovedEmvSale, True)
        Assert.Contains("Corner Shop", text)
        Assert.Contains("CC SALE", text)
        ' The MID 123456789 prints as its last four digits behind five x's.
        Assert.Contains("MID:          xxxxx6789", text)
        Assert.Contains("Ref #:        42", text)
        Assert.Contains("Appr Code:    AB12", text)
        Assert.Contains("Date/Time:    12/14/26 03:30:10 PM", text)
        Assert.Contains("Amount USD$ 12.50", text)
        ' On the merchant copy, an approved Signature sale gets the signature line with the
        ' cardholder name beneath it.
        Assert.Contains("x_____________________________" & vbCrLf & "JANE DOE", text)
        Assert.Contains("Mode: Issuer", text)
        Assert.Contains("AID: A0000000031010", text)
        Assert.EndsWith("MERCHANT COPY", text)

        ' The customer's copy has no signature block.
        text = PrintedReceipt(ApprovedEmvSale, False)
        Assert.DoesNotContain("x____", text)
        Assert.EndsWith("CUSTOMER COPY", text)
    End Sub

    <Fact>
    Public Sub DeclinedReceiptShowsTheErrorAndNoSignature()
        ' A decline prints its status and error on two lines and leaves out the signature, even
        ' though the CVM result asks for one.
        Dim text = PrintedReceipt("xResult=D&xStatus=Declined&xError=Insufficient+Funds&xCommand=cc:sale&xAmount=5&xCVMResult=Signature&xRefNum=43", True)
        Assert.Contains("Declined" & vbCrLf & "Insufficient Funds", text)
        Assert.DoesNotContain("x____", text)
    End Sub

    <Fact>
    Public Sub RefundsPrintInParenthesesAndFeesAddUp()
        ' A refund prints in parentheses; a sale of 100 with a fee of 3 prints Total Payments
        ' 103.00.
        Assert.Contains("Amount  (10.00)", PrintedReceipt("xStatus=Approved&xCommand=cc:refund&xAmount=10", False))
        Dim text = PrintedReceipt("xStatus=Approved&xCommand=cc:sale&xAmount=100&xServiceFee=3", False)
        Assert.Contains("Service Fee  3.00", text)
        Assert.Contains("Total Payments  103.00", text)
    End Sub

    <Fact>
    Public Sub FrenchReceiptTranslatesTheLabels()
        ' With fr_CA the labels and the copy footer are printed in French.
        Dim text = PrintedReceipt("xStatus=Approved&xCommand=cc:sale&xAmount=7&xBatch=9", False, Receipt.EnumLanguage.fr_CA)
        Assert.Contains("Montant  7.00", text)
        Assert.Contains("COPIE CLIENT", text)
    End Sub

    <Fact>
    Public Sub EwicBalanceIsListedWithItsExpiry()
        ' The eWIC balance goes in URL-encoded as one value; RemainingBalance 250 prints as 2.5,
        ' and 20261231 prints as 12/31/2026.
        Dim balance = "[{""CategoryCode"":""02"",""SubCategoryCode"":""000"",""Description"":""Milk"",""RemainingBalance"":250,""UnitOfMeasure"":""GAL""}]"
        Dim text = PrintedReceipt("xStatus=Approved&xCommand=ebtw:sale&xAmount=4&xBenefitExpEBTW=20261231&xRemainingBalanceEBTW=" & Web.HttpUtility.UrlEncode(balance), False)
        Assert.Contains("2.5    GAL       Milk", text)
        Assert.Contains("Benefits Expire: Midnight on 12/31/2026", text)
    End Sub
End Class
