Option Compare Text

Namespace PaymentEngine
''' <summary>
''' The chip card flow of the XPI family (C-commands and the card removal prompt) and the offline
''' eWIC card (the reader's WSPI messages).
''' </summary>
Partial Class Device_XPI_Core

#Region "EMV"
    ''' <summary>
    ''' Starts the card transaction (C30) for the amount: a sale, a refund for a negative amount,
    ''' a cashback sale when the request carries cashback; contactless too on contactless models.
    ''' A chip card's tags come back with the tags still missing asked for (C36), the standard
    ''' defaults filled and the serial number checked. A chip that calls for fallback is removed
    ''' and swiped.
    ''' </summary>
    Protected Friend Function Insert_EMV(WorkerBee As BackgroundWorker, Request As xTransaction.Request, Amount As Decimal, IsNegativeAmount As Boolean, IsDebit As Boolean) As solvodexDictionary
        Try
            Logger.Log("Enter")
            WorkerBee.Verify
            Dim transactionType = If(IsNegativeAmount, "20", If(Request.xCashbackAmount > 0, "09", "00"))
            Dim contactlessType = If(XPI_D.IsContactless(GetDeviceType(Settings.Internal)), transactionType, "FF")
            Dim reply As New EMVResponse_Standard(GetReply(C30(Amount, contactlessType, transactionType).HexToBytes, Settings.Device_Timeout))
            If reply.ErrorMessage.In("Fallback", "USE_MAG_CARD") Then Return SwipeFallback(WorkerBee, Request)
            ' A swipe at the card prompt comes back with its tracks in C2 instead of an "00" chip read.
            If reply.ErrorCode <> "00" AndAlso reply.xTagC2 = "" Then Throw reply.Exception()

            Dim missingTags = GetRequiredTagsString(reply.RawResponse.TLVs)
            If missingTags <> "" Then reply.Merge(New solvodexDictionary(New EMVResponse_Standard(GetReply(C36(missingTags).HexToBytes)), solvodexDictionary.EnumListTypes.Fields))
            reply.SetStandardTags(Settings)

            Dim ReturnValue = New solvodexDictionary(reply, solvodexDictionary.EnumListTypes.Fields).ToCopy(True)
            ReturnValue("xMagstripe") = reply.Magstripe
            If reply.xTag9FA005 <> "" Then ReturnValue("xDUKPT") = reply.DUKPT
            Return ReturnValue
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' When the card chose online PIN (9F34) and no PIN came with its data, the customer enters
    ''' it for the card number now; the PIN block goes into the data as xDUKPT. A cancelled or
    ''' timed-out PIN entry throws, as the card cannot go on without it.
    ''' </summary>
    Protected Friend Function CVM_EMV(workerBee As BackgroundWorker, amount As Decimal, isNegativeAmount As Boolean, data As solvodexDictionary, command As String) As solvodexDictionary
        Dim cvm = data.TryGetValue("xTag9F34")
        If data.TryGetValue("xDUKPT") = "" AndAlso cvm.Length >= 2 AndAlso (cvm.HexToBytes()(0) And &H3F) = 2 Then
            data("xDUKPT") = Pin(workerBee, amount, GetCreditCardNumber(data.TryGetValue("xMagstripe")), False, command)
            If data("xDUKPT") = "" Then Throw New Exception_Info("Pin Cancelled")
        End If
        Return data
    End Function

    ''' <summary>
    ''' Sends the host's decision, 8A and 91 (C34) and returns the card's second cryptogram tags.
    ''' </summary>
    Protected Friend Function HostResponse_2GAC_EMV(Tag8A As String, Tag91 As String, HostDecision As xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC
        Dim reply As New EMVResponse_Standard(GetReply(C34(Tag8A, Tag91, HostDecision).HexToBytes, Settings.Device_Timeout))
        If reply.ErrorCode <> "00" Then Throw reply.Exception()
        ' The reply's fields hold its tags, those nested in E2 too.
        Return New solvodexDictionary(reply, solvodexDictionary.EnumListTypes.Fields).ToClass(New modPaymentEngine.HostResponse_2GAC, Nothing, solvodexDictionary.EnumListTypes.Fields)
    End Function

    ''' <summary>
    ''' The host response: the decision (its number, one byte), then 8A and 91, each in a C1 field.
    ''' </summary>
    Private Function C34(Tag8A As String, Tag91 As String, HostDecision As xEMV.EnumHostDecision) As String
        Dim ReturnValue As String = ""
        ReturnValue &= C1(CInt(HostDecision).ToString("X2"))
        ReturnValue &= C1(Tag8A)
        ReturnValue &= C1(Tag91)
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue.HexLength16 & ReturnValue
    End Function

    Protected Friend Sub ProcessIssuerScript(ScriptTagName As String, ScriptTagData As String)
        Run(C25(ScriptTagName, ScriptTagData))
    End Sub

    Protected Friend Sub HostResponse_ChangeAuthAmount_EMV(AuthAmount As Decimal)
        Run(C21(AuthAmount))
    End Sub

    ''' <summary>
    ''' When a card is in the reader (I05), shows Line1 and Line2 until it is taken out (I02).
    ''' With no card there, the lines are shown only when ShowMessageIfCardRemoved is set.
    ''' </summary>
    Protected Friend Sub RemoveCard_EMV(Line1 As String, Line2 As String, ShowMessageIfCardRemoved As Boolean)
        If New Response(GetReply(I05().HexToBytes)).ResponseCode = "1" Then
            GetReply(I02(Line1, Line2).HexToBytes, Settings.Device_Timeout)
        ElseIf ShowMessageIfCardRemoved AndAlso Line1 & Line2 <> "" Then
            ShowMessage(Line1, Line2)
        End If
    End Sub
#End Region

#Region "Offline eWIC"
    ''' <summary>
    ''' Sends one WSPI message to the reader and returns its reply.
    ''' </summary>
    Private Function EwicExchange(message As String) As String
        Return GetReply(message.ToBytes_UTF8, Settings.Device_Timeout).ToChrW
    End Function

    ''' <summary>
    ''' Validates the eWIC card in the reader (_10) and reads its benefits from the issuer blocks
    ''' (_20, block after block): card number, benefit dates, issuer and the balance of each
    ''' category.
    ''' </summary>
    Protected Friend Function GetEwicBalance(Request As xTransaction.Request) As solvodexDictionary
        Dim card As New Ewic.modOfflineEwic.OfflineResponse_11(EwicExchange(Ewic.modOfflineEwic.OfflineRequest_10(Ewic.modEnums.EnumProcessingMode.Normal)))
        ThrowEwicErrors(card.ErrorCode, "_10", {})
        Dim benefits As New Ewic.modOfflineEwic.OfflineResponse_21
        While benefits.HasNext
            benefits.Add(New Ewic.modOfflineEwic.OfflineResponse_21Block(EwicExchange(Ewic.modOfflineEwic.OfflineRequest_20(Settings.Internal.Merchant_State))))
            ThrowEwicErrors(benefits.ErrorCode, "_20", {})
        End While

        Dim balances = benefits.Items.Select(Function(x) New EwicBalance With {.CategoryCode = x.CategoryCode, .SubCategoryCode = x.SubcategoryCode, .RemainingBalanceDecimal = x.Quantity})
        Dim ReturnValue As New solvodexDictionary
        ReturnValue("xCardNum") = card.Pan
        ReturnValue("xFirstBenefitDate") = benefits.FirstBenefitDate.ToString("yyyyMMdd")
        ReturnValue("xLastBenefitDate") = benefits.Exp.ToString("yyyyMMdd")
        ReturnValue("xBenefitsIssuingIdentity") = benefits.Issuer
        ReturnValue("xRemainingBalanceEBTW") = balances.ToList.ToJSON
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the eWIC card for the sale, which must be the card of the balance inquiry when one
    ''' is kept, and takes the requested items off the card's benefits (_30): each item's category
    ''' comes from the approved product list, and the items of one category go as one. An item
    ''' takes its benefit units (quantity times the product's benefit quantity in hundredths), or,
    ''' in category 19 (fruits and vegetables), its price, as EwicPos counts them. The balances
    ''' returned are what remains after the purchase. A decline afterwards puts the benefits back
    ''' (RestoreEwicBalance).
    ''' </summary>
    Protected Friend Function InsertOfflineEwic(Request As xTransaction.Request, BalanceStore As xGateway.TempStore) As solvodexDictionary
        Dim ReturnValue = GetEwicBalance(Request)
        If BalanceStore?.xCardNum <> "" AndAlso BalanceStore.xCardNum <> ReturnValue("xCardNum") Then Throw New Exception_Info("Card does not match the balance inquiry")

        Ewic.ValidateEwicRequest(Request, Settings)
        Dim products = Ewic.Apl.GetApl(Request).Products
        Dim items = xTransaction.modShowItems.GetLineItems(Request).Select(
            Function(item)
                Dim product = products.First(Function(p) p.UPC_PLU = item.UPC)
                Dim units = If(product.CategoryCode = "19", NzDec_Round(item.UnitPrice * item.Quantity, 2, 0D, MidpointRounding.ToEven), item.Quantity * NzDec(product.BenefitQuantity) / 100)
                Return New Ewic.WicItem(product.CategoryCode, product.SubCategoryCode, units)
            End Function).ToList
        Dim bought = Ewic.WicItem.GroupByCategory(items)
        Dim purchase As New Ewic.modOfflineEwic.OfflineResponse_31(EwicExchange(New Ewic.modOfflineEwic.OfflineRequest_30(Settings.Internal.Merchant_State, bought).Request))
        ThrowEwicErrors(purchase.ErrorCode, "_30", {})

        ' What remains on the card: each category and subcategory bought goes down by what was taken.
        Dim balances = ReturnValue("xRemainingBalanceEBTW").DeserializeJSON(Of List(Of EwicBalance))()
        For Each item In bought
            Dim balance = balances.FirstOrDefault(Function(b) b.CategoryCode = item.CategoryCode AndAlso b.SubCategoryCode = item.SubCategoryCode)
            If balance IsNot Nothing Then balance.RemainingBalanceDecimal -= item.Quantity
        Next
        ReturnValue("xRemainingBalanceEBTW") = balances.ToJSON
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Asks the reader to put back the card's balances from before the sale (_90), up to attempts
    ''' times. False when they could not be restored.
    ''' </summary>
    Protected Friend Function RestoreEwicBalance(attempts As Integer) As Boolean
        For attempt = 1 To attempts
            Dim reply As New Ewic.modOfflineEwic.OfflineResponse_91(EwicExchange(Ewic.modOfflineEwic.OfflineRequest_90()))
            ThrowEwicErrors(reply.ErrorCode, "_90", {Ewic.modEnums.EnumWSPIReturnCode.WSPI_RESTORE_FAILED})
            If reply.ErrorCode = Ewic.modEnums.EnumWSPIReturnCode.WSPI_OK AndAlso reply.ResultCode = Ewic.modEnums.EnumPinResultCode._00 Then Return True
            Logger.Log($"Restore attempt {attempt}: {GetPinResultMessage(reply.ResultCode)}")
        Next
        Return False
    End Function
#End Region

End Class
End Namespace
