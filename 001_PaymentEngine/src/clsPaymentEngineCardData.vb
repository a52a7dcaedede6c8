Option Compare Text

Namespace PaymentEngine
''' <summary>
''' Card data kept for offline posting (encrypted with the merchant's key), the card-type prompt
''' and the fee arithmetic.
''' </summary>
Partial Friend Class clsPaymentEngine

    Private Function RSA_IsEncryptedV2CardData(data As String) As Boolean
        Return modEncryption.RSA_IsEncryptedV2CardData(data)
    End Function

    ''' <summary>
    ''' A transaction kept to be posted later must not keep the card in the clear: clear card data
    ''' is encrypted with the merchant's key while processing offline.
    ''' </summary>
    Private Function RequiresRSAv2Encryption(data As xTransaction.Request) As Boolean
        Dim card = If(data.xMagstripe <> "", data.xMagstripe, data.xCardNum)
        Return IsProcessingOffline AndAlso modEncryption.RequiresRSAv2Encryption(card)
    End Function

    ''' <summary>
    ''' The request's card fields (number, expiry, CVV, track data), URL-encoded and encrypted with
    ''' the merchant's public key.
    ''' </summary>
    Private Function RSAv2_EncryptTransactionData(publicKey As String, data As xTransaction.Request) As String
        Dim cardData As New solvodexDictionary
        cardData.AddIfNotEmpty("xCardNum", data.xCardNum)
        cardData.AddIfNotEmpty("xExp", data.xExp)
        cardData.AddIfNotEmpty("xCVV", data.xCVV)
        cardData.AddIfNotEmpty("xMagstripe", data.xMagstripe)
        Return modEncryption.RSAv2_EncryptTransactionData(publicKey, cardData.ToString)
    End Function

    ''' <summary>
    ''' The card as it may be shown: track data with the number masked, or the number with its first
    ''' six and last four digits.
    ''' </summary>
    Private Function GetMaskedCardData(data As xTransaction.Request) As String
        If data.xMagstripe <> "" Then Return xMask.MaskTrackData(data.xMagstripe, True)
        Return xMask.MaskCreditCard(data.xCardNum)
    End Function

    ''' <summary>
    ''' Asks the cardholder on the device whether the card is to be used as credit or debit; True
    ''' for debit. A device that can't ask, or an answer that is neither, gives isDebitOtherwise;
    ''' a prompt that failed ("Error", as for the EBT type) or was cancelled throws.
    ''' </summary>
    Private Function IsDebit_Prompt(device As IDevice, settings As PaymentEngineSettings, isDebitOtherwise As Boolean) As Boolean
        Dim prompt = TryCast(device, IDevice_Prompt)
        If prompt Is Nothing Then Return isDebitOtherwise
        Select Case Nz(prompt.Prompt("CREDIT_DEBIT", {"CREDIT", "DEBIT"}, "SELECT CARD TYPE", ""), "").ToUpper
            Case "DEBIT" : Return True
            Case "CREDIT" : Return False
            Case "CANCEL" : Throw New Exception_Info("User canceled Credit/Debit selection")
            Case "ERROR" : Throw New Exception_Info("Error getting Credit/Debit selection")
            Case Else : Return isDebitOtherwise
        End Select
    End Function

    ''' <summary>
    ''' percentage of amount: 100.00 at 3.5 gives 3.5.
    ''' </summary>
    Private Function Calculate_FeePercentage(amount As Decimal, percentage As Decimal) As Decimal
        Return amount * percentage / 100D
    End Function

End Class
End Namespace
