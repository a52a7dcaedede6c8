' Decides how a card transaction is routed, builds the request sent to the gateway, and drives the
' status, receipt and re-entry cycle. The routing checks are a gateway BIN lookup for forced
' debit, the EBT type, and whether to ask credit or debit. BuildSecureRequest merges the original
' request with the captured card data and refuses chip cards it cannot process. SetStatus raises
' status events, prints receipts and releases the card on a final status, then restarts entry
' through PEInitializeEntry, which builds a new device request for the device kind. These methods
' share MyPin, MyPrompt, CardData, MyDevice, MyRequest, IsSendingToGateway and PeStatus, and
' Option Compare Text makes every string = and <> here case-insensitive.
Option Compare Text
Imports ralroRex
Imports ralroRex.CreditCards
Imports ralroRex.Forms.xGateway.xGatewayReceipt
Imports ralroRex.xGateway

Namespace PaymentEngine
Partial Friend Class clsPaymentEngine

    ''' <summary>
    ''' Returns True only when the setting is on, the magstripe is valid, a CC_Lookup call to the
    ''' gateway is approved and its xBinType reads "debit". Any declined or failed lookup falls back
    ''' to False, so a lookup problem never forces debit.
    ''' </summary>
    Private Function ShouldForceDebitOnBinType(ccInfo As CreditCardInfo) As Boolean
        If MyEngine.Settings.Internal.ForceDebitOnBinType = False Then Return False
        If ccInfo.ValidMagstripe = False Then Return False
        Dim xGatewayRequest = New Transaction.Request(New RequestSettings(MyEngine.Request("xKey"), "5.0.0")) With {
            .xCommandType = EnumCommandType.CC_Lookup,
            .xMagstripe = ccInfo.MagStripe
        }
        ' A synchronous gateway round trip, so the caller waits here before the transaction
        ' continues.
        Dim xGatewayResponse = xGatewayRequest.Process("", 45000)
        If xGatewayResponse.Approved = False Then Return False
        ' Nz turns a missing xBinType into "", so the comparison is False rather than failing.
        ' Under Option Compare Text, "Debit" and "DEBIT" also match.
        Return Nz(xGatewayResponse.TryGetValue("xBinType"), "") = "debit"
    End Function

    Private Function ShouldPromptForEBTType() As Boolean
        ' The engine must ask for the EBT type and the device must be a kind that can show the
        ' prompt.
        Return MyEngine.ShouldPromptForEBTType AndAlso IsIDevice_Prompt(MyDevice)
    End Function

    ''' <summary>
    ''' Detection applies only when the first six BIN digits are on the EBT list, a device exists
    ''' and no PIN has been captured yet. The engine then decides, given whether the magstripe is
    ''' blank.
    ''' </summary>
    Private Function ShouldDetectEBT(CC As CreditCardInfo) As Boolean
        If ralroRex.IsEbtBin(CC.Bin(6)) = False Then Return False
        If MyDevice Is Nothing Then Return False
        If MyPin <> "" Then Return False
        Return MyEngine.ShouldDetectEBT(CC.MagStripe.IsNullOrWhiteSpace)
    End Function

    Private Function DetermineEBTType() As EnumPromptForEbtTypes
        ' Cash when xEBTFSAmount is zero or the form's EBT cash item is checked, otherwise Snap.
        ' For example, 12.50 with the item unchecked gives Snap, and 0 gives Cash either way.
        If MyEngine.xEBTFSAmount = 0 OrElse mnuEBTCash_Checked() Then
            Return EnumPromptForEbtTypes.Cash
        End If
        Return EnumPromptForEbtTypes.Snap
    End Function

    Private Function mnuEBTCash_Checked() As Boolean
        ' With no form, the null-conditional call yields Nothing and If falls back to False.
        Return If(Form?.mnuEBTCash_Checked(), False)
    End Function

    Private Function ShouldPromptForCreditDebit() As Boolean
        ' A transaction already treated as debit never needs the credit/debit question.
        If IsDebit() Then Return False
        Return MyEngine.ShouldPromptForCreditDebit()
    End Function

    Private Function PromptForEBTType() As EnumPromptForEbtTypes
        ' The device answers with text. "error" and "cancel" become exceptions, and any other
        ' answer must name an EnumPromptForEbtTypes item or it also throws.
        Dim strEBTType = MyDevice.PromptForEbtType().ToLower()
        If strEBTType = "error" Then Throw New ralroRex.Exception_Info("Error getting EBT Card Type")
        If strEBTType = "cancel" Then Throw New ralroRex.Exception_Info("User canceled EBT Card Type selection")

        Dim enumEBTType As EnumPromptForEbtTypes
        If strEBTType.TryToEnumItem(enumEBTType) = False Then Throw New ralroRex.Exception_Info("Error converting EBT Card Type")
        Return enumEBTType
    End Function

    ''' <summary>
    ''' Copies MyRequest and then MyData into MySecureRequest, stamps SDK and device identity, and
    ''' then adds the card fields for exactly one entry path: EMV, magstripe, token, encrypted swipe
    ''' or keyed. Returns False after setting an error status when a chip card cannot be processed,
    ''' and True otherwise.
    ''' </summary>
    Private Function BuildSecureRequest(ByRef MySecureRequest As xTransaction.Request,
                                        MyData As xTransaction.Request,
                                        MyRequest As xTransaction.Request,
                                        IsEmv As Boolean,
                                        IsIDTechKB As Boolean) As Boolean
        MyRequest _
            .ToDictionary().ToCopy(True).ToClass(Of xTransaction.Request)(MySecureRequest, MySecureRequest.AdditionalParameters, solvodexDictionary.EnumListTypes.Properties)

        MyData _
            .ToDictionary().ToCopy(True).ToClass(Of xTransaction.Request)(MySecureRequest, MySecureRequest.AdditionalParameters, solvodexDictionary.EnumListTypes.Properties)

        ' Only a non-blank user name from the original request replaces whatever the two copies
        ' left.
        If MyRequest.xUserName.IsNullOrWhiteSpace = False Then
            MySecureRequest.xUserName = MyRequest.xUserName
        End If

        ' These identity fields are fixed, so values that came through the copies are overwritten.
        MySecureRequest.xSDKVersion = "2.88.2606.10129 (OOS)"
        MySecureRequest.xSDKName = "Payment Engine"
        MySecureRequest.xOsVersion = System.Environment.OSVersion.VersionString
        MySecureRequest.xSdkArchitecture = solvodexCore.ProcessArchitecture

        'If we are sending the request direct the gateway, we want to respect the serial number of the device which was in the request originally
        If MyData.xSerialNumber = "" Then MySecureRequest.xSerialNumber = MyEngine.Settings.Internal.Device_SerialNumber
        MySecureRequest.xDeviceName = MyEngine.Settings.Device_Name

        If IsEmv Then
            ' The command test lowercases first, so "CC:Sale" matches too. Only sale and auth-only
            ' are refused. The error focuses the card number box and restarts entry unless the
            ' device is OOS.
            If MyData.xTag9F39 = "07" AndAlso MyData.xTag9F27 = "00" AndAlso MySecureRequest.xCommand.ToLower.In({"cc:sale", "cc:authonly"}) Then
                'SWIFT-2737 - Some cards masquerade as contactless cards. Their chip detects the contactless tap
                'and gives an immediate TC. The chip doesn't support EMV transactions. These cards will have a
                'termination type of 7 and a CID of 0. They can only be processed as a magstripe transaction.
                SetStatus_Error("Card Does Not Support Contactless, Insert Card", True, True, Form_txtCardNumber)
                Return False
            End If

            ' Nz replaces a missing 9F33 tag with "000000", and the capability checks below read
            ' that value.
            Dim MyTag9F33 = New clsPaymentEngine.xTag9F33(Nz(MyData.xTag9F33, "000000"))
            ' Refuses the card only when all four hold: the device is not an IDTech keyboard, the
            ' chip reports no signature required, the terminal capabilities allow neither no-CVM
            ' nor signature, and the magstripe lacks the EncryptedNEO2 marker. The card is then
            ' removed and an error status is set.
            If IsIDTechKB = False AndAlso xEMV.xTag9F34ToCVM(MyData.xTag9F34) = xEMV.EnumCVM.NoSignatureRequired AndAlso
                    MyTag9F33.CvmCap.AllowsNoCvm() = False AndAlso MyTag9F33.CvmCap.AllowsSignature() = False AndAlso
                    MyData.xMagstripe.Contains("|EncryptedNEO2") = False Then
                '2021-03-19: When the chip gives a TC with CVM code 0 and doesn't support
                'No CVM or signature, the only way to process the transaction is as a magstripe.
                '2021-02-18: I may have to enable this in the future for real devices, but for now this handles Ingenico scripted failures.
                Logger.Log(Nz("Merchant Credit Signature: " & MyEngine.Settings.Internal.Merchant_Credit_Signature, ""), "BuildSecureRequest")
                Logger.Log(Nz("Merchant Credit Pin: " & MyEngine.Settings.Internal.Merchant_Credit_Pin, ""), "BuildSecureRequest")
                Logger.Log(Nz("Merchant Credit NoCVM: " & MyEngine.Settings.Internal.Merchant_Credit_NoCVM, ""), "BuildSecureRequest")
                Logger.Log(Nz("Merchant Debit Signature: " & MyEngine.Settings.Internal.Merchant_Debit_Signature, ""), "BuildSecureRequest")
                Logger.Log(Nz("Merchant Debit Pin: " & MyEngine.Settings.Internal.Merchant_Debit_Pin, ""), "BuildSecureRequest")
                Logger.Log(Nz("Merchant Debit NoCVM: " & MyEngine.Settings.Internal.Merchant_Debit_NoCVM, ""), "BuildSecureRequest")
                ' The card is removed from the device before the error status is raised.
                modDevice.RemoveCard(MyDevice, "Card Not Supported (CVM)", "", False)
                SetStatus_Error("Card Not Supported (CVM)", True, True, Form_txtCardNumber)
                Return False
            End If

            ' On the EMV path the chip data reaches MySecureRequest through the copies, so the
            ' local card data is cleared.
            CardData = ""

        ElseIf MyData.xMagstripe <> "" Then
            ' A swipe copies its entry-mode fields and blanks xTag57 (EMV track 2 equivalent), so
            ' no chip track data goes along with the magstripe.
            MySecureRequest.xMagstripe = MyData.xMagstripe
            MySecureRequest.xEMVCapable = MyData.xEMVCapable
            MySecureRequest.xPOSEntryMode = MyData.xPOSEntryMode
            MySecureRequest.xTag9F6E = MyData.xTag9F6E

            MySecureRequest.xTag57 = ""
            CardData = ""

        ElseIf MyData.xToken <> "" Then
            ' A stored token replaces card data, so CardData is cleared.
            MySecureRequest.xToken = MyData.xToken
            CardData = ""
        ElseIf MyData.xEncryptedSwipe() <> "" Then
            ' The encrypted swipe keeps the data's own serial number, which overrides the serial
            ' taken from settings above when the data had none.
            MySecureRequest.xCardNum = MyData.xCardNum
            MySecureRequest.xExp = MyData.xExp
            MySecureRequest.xEncryptedSwipe = MyData.xEncryptedSwipe()
            MySecureRequest.xSerialNumber = MyData.xSerialNumber
        Else
            ' Keyed entry: Nz maps a missing expiry to "0000", and "0000" is never sent. The CVV
            ' comes only from a form whose box has non-blank text.
            MySecureRequest.xCardNum = MyData.xCardNum
            If Nz(MyData.xExp, "0000") <> "0000" Then MySecureRequest.xExp = MyData.xExp
            If Form IsNot Nothing AndAlso Form.txtCVV.Text.Trim <> "" Then MySecureRequest.xCVV = Form.txtCVV.Text.Trim
        End If


        'If xTag9F02 doesn't match the amount, calculate it using the amount.
        If IsEmv AndAlso NzDec(MySecureRequest.xTag9F02, 0) / 100 <> MySecureRequest.xAmount Then
            Logger.Log($"Amount: {MySecureRequest.xAmount}, Tag9F02: {MySecureRequest.xTag9F02}", "BuildSecureRequest")
            ' xTag9F02 holds the amount in cents as 12 digits. An xAmount of 12.34 becomes "1234",
            ' padded to "000000001234", and that value passes the check above next time because
            ' 1234 / 100 = 12.34. An empty tag reads as 0, so it is rebuilt unless the amount is
            ' 0.
            MySecureRequest.xTag9F02 = (MySecureRequest.xAmount * 100).ToString("0").PadLeft(12, "0"c) 'Add two decimals
            Logger.Log($"Tag9F02 (Updated): {MySecureRequest.xTag9F02}", "BuildSecureRequest")
        End If
        ' A captured PIN block fills xDUKPT only when the copies left it empty.
        If MySecureRequest.xDUKPT = "" AndAlso MyPin <> "" Then MySecureRequest.xDUKPT = MyPin

        Return True
    End Function

    ''' <summary>
    ''' True when the chip reports that PIN verification failed and the terminal capabilities allow
    ''' neither no-CVM nor signature, so no fallback method remains. An empty, zero or false 9F33 is
    ''' read as "000000".
    ''' </summary>
    Private Function CvmFailed(xTag9F33 As String, xTag9F34 As String) As Boolean
        Dim MyTag9F33 = New clsPaymentEngine.xTag9F33(If(xTag9F33.IsEmptyZeroFalse, "000000", xTag9F33))
        Return xEMV.xTag9F34ToCVM(xTag9F34) = xEMV.EnumCVM.PinVerificationFailed AndAlso
            MyTag9F33.CvmCap.AllowsNoCvm = False AndAlso MyTag9F33.CvmCap.AllowsSignature = False
    End Function
    ''' <summary>
    ''' Appends Visual Basic text to a fixed file: one "If MyResponse.&lt;field&gt; &lt;&gt;
    ''' &lt;value&gt; Then Debugger.Break" line per response field, then the Catch/Finally/End
    ''' Try/End Sub lines that close a method. xEMVResponseData and xResult are quoted, for example
    ''' If MyResponse.xResult &lt;&gt; "A" Then Debugger.Break, while xIsDebit and
    ''' xSignatureRequired are written bare.
    ''' </summary>
    Private Sub RecordExpectedResult()
        Dim strFileName = "C:\Data\IngenicoScript - Temp\ScriptDetail.txt"

        Dim MyParams As New solvodexDictionary From {
            {"xEMVResponseData", F("""{0}""", MyEngine.Response.xEMVResponseData)},
            {"xIsDebit", Nz(MyEngine.Response.xIsDebit, "")},
            {"xSignatureRequired", Nz(MyEngine.Response.xSignatureRequired, "")},
            {"xResult", F("""{0}""", MyEngine.Response.xResult)}
        }

        Dim lstLines As New List(Of String)
        For Each MyParam In MyParams
            lstLines.Add(F("If MyResponse.{0} <> {1} Then Debugger.Break", MyParam.Key, MyParam.Value))
        Next
        lstLines.Add("Catch ex As Exception")
        lstLines.Add("Throw Logger.LogException_LogOnly(ex)")
        lstLines.Add("Finally")
        lstLines.Add("Logger.Log(""Exit"")")
        lstLines.Add("End Try")
        lstLines.Add("End Sub")
        IO.File.AppendAllLines(strFileName, lstLines)
    End Sub

#Region " Status Procedures "
    ''' <summary>
    ''' The sub-status is Processing only while a gateway call is in progress, otherwise None. No
    ''' data and no re-entry are passed, so this never prints receipts.
    ''' </summary>
    Friend Sub SetStatus_InProgress(Message As String, Optional SubmitButtonText As String = Nothing)
        SetStatus(Message, PeMainStatus.InProgress, If(IsSendingToGateway, PeSubStatus.Processing, PeSubStatus.None), False, Nothing, False, SubmitButtonText)
    End Sub
    ''' <summary>
    ''' Records the error, focuses the given control and raises a Failed status. OOS devices never
    ''' restart entry from here, whatever the caller asked.
    ''' </summary>
    Private Sub SetStatus_Error(Message As String, InitializeEntry As Boolean, OverwriteError As Boolean, FocusTextBox As Control,
                                Optional Data As Transaction.Request = Nothing, Optional IsEMV As Boolean = False, Optional SubmitButtonText As String = Nothing)
        SetLocalError(Message, OverwriteError)
        If FocusTextBox IsNot Nothing Then Form.SetFocus(FocusTextBox)
        If IsIDevice_OOS(MyDevice) Then InitializeEntry = False
        SetStatus(Message, PeMainStatus.Failed, PeSubStatus.None, InitializeEntry, Data, IsEMV, SubmitButtonText)
    End Sub
    ''' <summary>
    ''' Raises the status event and listener, handles receipts and card removal on any
    ''' non-InProgress status, carries retry data, ends the gateway step, optionally restarts entry,
    ''' and records PeStatus last.
    ''' </summary>
    Friend Sub SetStatus(Message As String, Status As PeMainStatus, SubStatus As PeSubStatus, InitializeEntry As Boolean, Data As Transaction.Request, IsEMV As Boolean, Optional SubmitButtonText As String = Nothing)
        Try
            Logger.Log("Enter", "SetStatus")

            MyEngine.ResetMasterTimeout()
            Logger.Log($"Message: {Message}", "SetStatus")
            ' Keyed entry is flagged off when the engine disables it or the device is OOS. The
            ' device-entry flag needs a device that is OOS with insert/tap/swipe enabled.
            Dim e As New StatusChangedEventArgs(Message, Status, SubStatus, Not MyEngine.EnableKeyedEntry OrElse IsIDevice_OOS(MyDevice), InitializeEntry, MyDevice IsNot Nothing AndAlso MyEngine.EnableDeviceInsertTapSwipe AndAlso IsIDevice_OOS(MyDevice), MyEngine.Settings.Internal.Debug_EnableCancelButton, SubmitButtonText)

            OnStatusChanged(e)
            ' The optional external listener receives the same message and the event's color after
            ' the event has been raised.
            If MyEngine.Settings.Listener_TransactionStatus IsNot Nothing Then
                MyEngine.Settings.Listener_TransactionStatus.Invoke(e.Message, e.Color)
            End If

            ' Select Case True runs only the first match. An EMV device with data builds receipt
            ' data, removes the card and prints. An OOS device prints on Approved/Declined in
            ' refnum mode, otherwise when a RefNum exists. Any other device with data prints
            ' non-EMV receipt data. An EMV device without data prints nothing.
            If Status <> PeMainStatus.InProgress Then
                Select Case True
                    Case IsIDevice_EMV(MyDevice)
                        If Data IsNot Nothing Then
                            GenerateReceiptData_EMV(Data, IsEMV)
                            If IsOfflineEwic() = False OrElse MyRequest.xCommandType.NotIn(EnumCommandType.Ebtw_Balance) Then 'offlineewicbalance command does remove the card mid transaction
                                ' An Amex PIN try limit response gets a fixed removal message;
                                ' otherwise the response's own status and error are shown.
                                If IsAmexPinTryLimitExceededResponse() Then
                                    RemoveCard(MyDevice, "Pin try limit exceeded", "Declined", True)
                                Else
                                    RemoveCard(MyDevice, MyEngine.Response.xStatus, MyEngine.Response.xError, True)
                                End If
                            End If
                            PrintReceipts()
                        End If
                    Case IsIDevice_OOS(MyDevice)
                        If IsIDevice_OOS_Refnum(MyDevice) Then
                            If MyEngine.Response.xStatus.In("Approved", "Declined") Then
                                PrintReceipts()
                            End If
                        ElseIf MyEngine.Response.xRefNum <> "" Then
                            PrintReceipts()
                        End If
                    Case Data IsNot Nothing
                        GenerateReceiptData_EMV(Data, False)
                        PrintReceipts()
                End Select
            End If

            Dim ShouldRetryTransaction = IsRetryTransactionResponse()
            If ShouldRetryTransaction Then
                ' A retry carries the data's 9F71 tag into MyRequest before entry restarts. With
                ' no data, the tag becomes Nothing.
                MyRequest.xTag9F71 = Data?.xTag9F71
            End If

            ' A final status ends the gateway step before entry restarts, so the next card's prompts
            ' can be cancelled.
            If Status <> PeMainStatus.InProgress AndAlso IsSendingToGateway Then
                IsSendingToGateway = False
                PeStatus.SubStatus = SubStatus
            End If

            ' A retry response restarts entry even when the caller passed InitializeEntry False.
            If InitializeEntry OrElse ShouldRetryTransaction Then PEInitializeEntry()

            ' PeStatus is updated last, after receipts and reinitialization (the sub-status earlier
            ' when the gateway step ends). If an earlier step throws, the previous status stays in
            ' place.
            PeStatus.Status = Status
            PeStatus.SubStatus = SubStatus
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "SetStatus")
        Finally
            Logger.Log("Exit", "SetStatus")
        End Try
    End Sub
    Private Sub PrintReceipts()
        ' The merchant and customer receipts are gated independently, and the merchant copy prints
        ' first.
        If ShouldPrintMerchantReceipt() Then
            PrintMerchantReceipt(MyEngine.Response, MyEngine.Settings.Printer_Name, MyEngine.Settings.Internal.Merchant_Language_Culture)
        End If
        If ShouldPrintCustomerReceipt() Then
            PrintCustomerReceipt(MyEngine.Response, MyEngine.Settings.Printer_Name, MyEngine.Settings.Internal.Merchant_Language_Culture)
        End If
    End Sub

    Private Function ShouldPrintMerchantReceipt() As Boolean
        If ShouldPrintReceipt() = False Then Return False
        Return MyEngine.Settings.Receipt_Merchant_Disabled = False
    End Function

    Private Function ShouldPrintCustomerReceipt() As Boolean
        If ShouldPrintReceipt() = False Then Return False
        Return MyEngine.Settings.Receipt_Customer_Disabled = False
    End Function

    Private Function ShouldPrintReceipt() As Boolean
        ' Auth-only suppression compares case-insensitively under Option Compare Text. Devices
        ' that handle receipts themselves never print from here.
        If MyEngine.Settings.Receipt_AuthOnly_Disabled AndAlso MyRequest.xCommand = "cc:authonly" Then Return False
        If IsIDevice_InternalReceiptHandling(MyDevice) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Clears the prompt and PIN, then replaces MyDevice with a new request for the device kind and
    ''' starts it with a completion callback. Keyed entry wins over insert/tap/swipe. With no
    ''' device, nothing past the clearing happens. Failures become a Failed device status and are
    ''' rethrown only when no form is shown.
    ''' </summary>
    Private Sub PEInitializeEntry()
        Try
            Logger.Log("Enter", "PEInitializeEntry")

            MyPrompt = ""
            MyPin = ""

            ' Only magstripe card data is discarded. Other card data survives re-entry.
            If IsMagstripe(CardData) Then CardData = ""

            If MyDevice IsNot Nothing Then
                Logger.Log("Begin Device Request", "PEInitializeEntry")
                If MyEngine.EnableDeviceKeyedEntry Then
                    Try
                        Logger.Log("New KeyedEntryRequest", "PEInitializeEntry")
                        SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                        ' The new request object becomes MyDevice, so later device-kind checks in
                        ' SetStatus see this object.
                        MyDevice = New KeyedEntryRequest(MyEngine.Settings, MyRequest)
                        MyDevice.Request(AddressOf DeviceInputCompleted, False, "", True)
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "PEInitializeEntry")
                        SetDeviceStatus(ex.Message, PeMainStatus.Failed, PeSubStatus.None)
                        If Form Is Nothing Then Throw
                    End Try
                    Exit Sub
                End If
                If MyEngine.EnableDeviceInsertTapSwipe Then
                    Try
                        ' Branch order matters: OOS, offline eWIC sale, offline eWIC balance, EMV
                        ' (skipped for EBT commands when the EBT swipe debug setting is on), plain
                        ' swipe, then idle "Ready". OOS and eWIC requests report through
                        ' TransactionCompleted, the others through DeviceInputCompleted.
                        If IsIDevice_OOS(MyDevice) Then
                            SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                            Logger.Log("New TransactionRequest", "PEInitializeEntry")
                            Logger.Log("Initiating Transaction Tip Prompt(Engine :" & MyEngine.Settings.EnableTipPrompt & " Request:" & MyRequest.EnableTipPrompt & ")", "PEInitializeEntry")
                            MyDevice = New TransactionRequest(MyEngine.Settings, MyRequest, IsDebit())
                            MyDevice.Request(AddressOf TransactionCompleted, False, "", True)
                        ElseIf (IsIDevice_SupportsOfflineEwic(MyDevice) AndAlso IsOfflineEwic()) And MyRequest.xCommandType.In(EnumCommandType.Ebtw_Sale) Then
                            SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                            Logger.Log("New EwicSaleRequest", "PEInitializeEntry")
                            MyDevice = New OfflineEwicSaleRequest(MyEngine.Settings, MyRequest, MyEngine.BalanceStore)
                            MyDevice.Request(AddressOf TransactionCompleted, False, "", True)
                        ElseIf (IsIDevice_SupportsOfflineEwic(MyDevice) AndAlso IsOfflineEwic()) And MyRequest.xCommandType.In(EnumCommandType.Ebtw_Balance) Then
                            SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                            Logger.Log("New EwicBalanceRequest", "PEInitializeEntry")
                            MyDevice = New OfflineEwicBalanceRequest(MyEngine.Settings, MyRequest)
                            MyDevice.Request(AddressOf TransactionCompleted, False, "", True)
                        ElseIf IsIDevice_EMV(MyDevice) AndAlso Not (MyEngine.Settings.Internal.Debug_EnableEBTSwipe AndAlso MyRequest.xCommand.ToLower.StartsWith("ebt")) Then 'EBT Swipe Test
                            SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                            ' Debit on a contactless-cashback device asks for cashback only while
                            ' none is set, so a restart does not add it twice. An amount of 20
                            ' with cashback 10 becomes 30, and the device then shows 30 plus
                            ' xServiceFee.
                            If IsDebit() AndAlso MyDevice.MySettings.EnableCashback AndAlso MyRequest.xCashbackAmount <= 0 AndAlso IsIDevice_ContactlessCashback(MyDevice) Then
                                Dim xCashback = DevicePromptForCashback("")
                                If xCashback > 0 Then
                                    MyRequest.xCashbackAmount = xCashback
                                    MyRequest.xAmount += MyRequest.xCashbackAmount
                                End If
                            End If
                            Logger.Log("New InsertTapSwipeRequest", "PEInitializeEntry")
                            MyDevice = New InsertSwipeTapRequest(MyEngine.Settings, MyRequest,
                                                                MyRequest.xAmount + MyRequest.xServiceFee,
                                                                MyEngine.ShowAmountAsNegative, IsDebit, Form)
                            MyDevice.Request(AddressOf DeviceInputCompleted, False, "", True)
                        ElseIf IsIDevice_Swipe(MyDevice) Then
                            SetDeviceStatus("Connecting...", PeMainStatus.InProgress, PeSubStatus.Processing)
                            Logger.Log("New SwipeRequest", "PEInitializeEntry")
                            MyDevice = New SwipeTapRequest(MyEngine.Settings, MyRequest.xAmount)
                            MyDevice.Request(AddressOf DeviceInputCompleted, False, "", True)
                        Else
                            SetDeviceStatus("Ready", PeMainStatus.InProgress, PeSubStatus.Idle)
                        End If
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "PEInitializeEntry")
                        SetDeviceStatus(ex.Message, PeMainStatus.Failed, PeSubStatus.None)
                        If Form Is Nothing Then Throw
                    End Try
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "PEInitializeEntry")
            Throw
        Finally
            Logger.Log("Exit", "PEInitializeEntry")
        End Try
    End Sub

    ''' <summary>
    ''' A device PIN or the form's checked debit item always means debit. Otherwise, a "Debit"
    ''' prompt answer, an EBT command that is not offline eWIC, or non-zero cashback gives debit.
    ''' For example, with no form, "cc:sale" and cashback 5 give True.
    ''' </summary>
    Private Function IsDebit() As Boolean
        If MyEngine.EnableDevicePin Then Return True
        If Form Is Nothing OrElse Form.mnuDebit_Checked = False Then
            If MyPrompt = "Debit" Then Return True
            If MyRequest.TryGetValue("xCommand").ToUpper.StartsWith("EBT") AndAlso IsOfflineEwic() = False Then Return True
            ' Only a zero cashback (0, 0.00 or none) gives credit here. Every other path ends in
            ' debit.
            If MyRequest.xCashbackAmount = 0 Then Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Formats and raises a device status, resets the master timeout and, on failure, clears the
    ''' cancel flag and may close the form. Exceptions are logged and not rethrown, unlike
    ''' SetStatus.
    ''' </summary>
    Friend Sub SetDeviceStatus(Message As String, Status As PeMainStatus, Optional SubStatus As PeSubStatus = PeSubStatus.None)
        Try
            MyEngine.ResetMasterTimeout()
            ' Messages about aborting on a thread ID are dropped after the timeout reset, without
            ' raising any event.
            If Message.Contains("Aborting due to thread ID") Then Exit Sub
            Dim strStatusType As String = If(Status = PeMainStatus.InProgress, "", " Error")
            Message = Message.Trim
            ' A Failed "Timed out" becomes "Device Error: Timed out. Press 'Cancel' on device
            ' until cleared." A period is added only when the message lacks one. A leading "Error:
            ' " is cut before formatting.
            Dim strTimeout = If(Message.ToLower.Contains("timed out"), If(xRight(Message, 1) = ".", "", ".") & " Press 'Cancel' on device until cleared.", "")
            If Message.ToLower.StartsWith("error: ") Then Message = Message.xMid(8)
            Message = F("Device{0}: {1}{2}", strStatusType, Message, strTimeout)
            Logger.Log(Message, "SetDeviceStatus")
            Dim e As New DeviceStatusChangedEventArgs(Message, Status, SubStatus)
            OnDeviceStatusChanged(e)
            If MyEngine.Settings.Listener_DeviceStatus IsNot Nothing Then
                MyEngine.Settings.Listener_DeviceStatus.Invoke(Message, e.Color)
            End If
            If Status = PeMainStatus.Failed Then
                MyEngine.Settings.State_CancelTransaction = False

                ' When the engine exits on device errors, an error status is raised without
                ' restarting entry, and then the form closes with the same message.
                If MyEngine.ExitFormOnDeviceError Then
                    SetStatus_Error(Message, False, True, Form_txtCardNumber)
                    Close(Message)
                End If
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "SetDeviceStatus")
        End Try
    End Sub

#End Region
End Class
End Namespace
