Option Compare Text

Imports System.Security
Imports PaymentEngine.Ewic
Imports ralroRex
Imports ralroRex.Forms.xGateway
Imports ralroRex.xEMV
Imports ralroRex.xGateway
Imports ralroRex.xWeb
Imports PaymentEngine.xTransaction
Imports PaymentEngine.xTransaction.Response
Imports ralroRex.xIdtech
Imports ralroRex.xIdtech.xBCR

Namespace PaymentEngine
Partial Class clsPaymentEngine

    ''' <summary>
    ''' Runs one card read from decode to completion. The form closes or stays open depending on the
    ''' approval and the engine settings.
    ''' </summary>
    Friend Sub Process(SecureCardData As SecureString)
        Try
            Logger.Log("Enter", NameOf(Process))

            OnStartedProcessing(EventArgs.Empty)

            'Verify the transaction isn't canceled
            If PeStatus.SubStatusCompareExchange(Function(status) status <> PeSubStatus.Canceling, PeSubStatus.Processing) = False Then
                ' The exchange to Processing succeeds only if the sub-status is not Canceling. A
                ' cancel that arrived earlier stops here before the previous response is cleared.
                SetStatus_Error("Transaction Canceled", True, True, Form_txtCardNumber, Nothing, False, Nothing)
                Exit Sub
            End If

            'Clear the Response from the last transaction
            MyEngine.Response = New ralroRex.xGateway.Transaction.Response

            'Deserialize the Response back into a Request.  The was serialized to prevent memory snooping only.
            Dim Data As New xTransaction.Request

            ' Card type is detected from the data as received, before the test values below
            ' replace SecureCardData.
            Dim CardIsEmv As Boolean = IsEmv(SecureCardData.ToUnsecureString.Trim)
            Dim CardIsIdtechKb As Boolean = IsIdtechKb(SecureCardData.ToUnsecureString.Trim.ToUpper)
            IsMagstripe(SecureCardData.ToUnsecureString.Trim.ToUpper)

            Dim IsDebitTrans As Boolean

            Dim TestCardNumber As String
            Select Case SecureCardData.ToUnsecureString
                Case "NJLTC"
                    TestCardNumber = "6108510000000311"
                    SecureCardData = TestCardNumber.ToSecureString
                    MyPin = "D3508E9F5D4E77E205012002BFA00008"
                Case "NJSTC"
                    TestCardNumber = "6108510000008934"
                    SecureCardData = TestCardNumber.ToSecureString
                    MyPin = "4D95E7953BBE582A3D3D3D0012800029"
                Case Else
                    'NoOp
            End Select

            'Populate the Data object with the SecureResult and save the IDTech KSN
            If CardIsIdtechKb Then

                ' IDTech keyboard data has its own parser. Everything else is expected to be a
                ' serialized dictionary string.
                Data = GenerateRequestForIDTechKB(SecureCardData.ToUnsecureString)

            Else
                Dim SecureClass As solvodexDictionary = SecureCardData.ToUnsecureString.Trim.ToDictionary()

                SecureClass.ToClass(Data)

                'Populate FakeCard on Requests. This fixed the FakeCard = 516 error.
                Data.FakeCardNumber = Data.TryGetValue("fakecardnumber")
            End If

            'Fix Offline EWIC Transaction Command
            If IsProcessingOffline Then
                ' This changes MyRequest only. Data and the secure request built from it are not
                ' touched here.
                MyRequest.xCommandType = EnumCommandType.eWic_OfflineSale
            End If

            'Return an error message for locked teller
            If Data.xStatus <> "" Then

                'Populate the transaction response with the deserialized dictionary object
                Call New solvodexDictionary(MaskSensitiveData(SecureCardData.ToUnsecureString, False)).ToClass(MyEngine.Response, Nothing, MyEngine.Response.ListType)

            Else

                Dim SecureRequest As New xTransaction.Request

                Dim HostDecision As EnumHostDecision

                'Build the Secure Request object by calling the PE_Process functions.
                Try

                    ' A False return exits with no error set here. The Finally still raises
                    ' OnEndedProcessing.
                    If Not CollectAndValidateData(SecureCardData, CardIsEmv, CardIsIdtechKb, Data) Then
                        Exit Sub
                    End If

                    If Not BuildSecureRequest(SecureRequest, Data, MyRequest, CardIsEmv, CardIsIdtechKb) Then
                        Exit Sub
                    End If

                    ' Any non-empty xDUKPT marks the transaction as debit. That flag later decides
                    ' SignatureRequired and the VerifiedByPin CVM.
                    IsDebitTrans = SecureRequest.TryGetValue("xDUKPT") <> ""

                    'We no longer need the Pin
                    MyPin = ""

                Catch ex As Exception

                    'Return the secure card to the device 
                    If TypeOf ex Is CashbackException Then
                        'AMEX Cashback Warning
                        MyDevice?.RemoveCard("Cashback Limit Exceeded", "", False)
                    End If

                    ' Any failure while collecting or building ends processing. Only a
                    ' CashbackException also asks the device to return the card.
                    SetStatus_Error(ex.Message, True, True, Form_txtCardNumber, Nothing, False, Nothing)

                    Exit Sub
                End Try

                If QuickChipRequired(CardIsEmv, CardIsIdtechKb, Data) Then
                    ProcessQuickChip(CardIsEmv, Data, SecureRequest)
                End If

                'If DebugDoNoSubmitAvsOnEmv is on then clear Street and Zip for EMV transactions only
                If CardIsEmv AndAlso MyEngine.Settings.Internal.DebugDoNoSubmitAvsOnEmv Then
                    Logger.Log($"{NameOf(MyEngine.Settings.Internal.DebugDoNoSubmitAvsOnEmv)}: {MyEngine.Settings.Internal.DebugDoNoSubmitAvsOnEmv}", NameOf(Process))
                    Logger.Log($"Clearing Street and Zip", NameOf(Process))
                    SecureRequest.xStreet = ""
                    SecureRequest.xBillStreet = ""
                    SecureRequest.xZip = ""
                    SecureRequest.xBillZip = ""
                End If


                'Send the request
                HostDecision = SendTransactionToGateway(Data, SecureRequest)


                If AutoReversalRequired(CardIsEmv, Data) Then
                    ProcessAutoReversal(CardIsEmv, HostDecision, Data, SecureRequest)
                End If

                If MyEngine.Response.xIsGift Then
                    'This changes the command type to handle multiple giftcard scenarios
                    If SecureRequest.xCommand.ToLower = "cc:sale" Then
                        ' The rewrite happens before MyRequest.xCommand is copied on approval, so
                        ' the signature step sees the gift command.
                        SecureRequest.xCommand = "gift:redeem"
                    ElseIf SecureRequest.xCommand.ToLower = "cc:credit" Then
                        SecureRequest.xCommand = "gift:issue"
                    End If
                End If


                If MyEngine.Response.Approved Then

                    'Set the CommandType for the MyRequest object so the Signature function has access to the correct command.
                    MyRequest.xCommand = SecureRequest.xCommand

                    'Clear the last stored eWiC status
                    MyEngine.BalanceStore = Nothing

                    'If the response is approved check for debit and if not capture eWIC information.
                    If SecureRequest.xCommand.In("ebtw:balance") Then
                        'We need to save the EwicData after the response has been updated because some Balance Server Errors reset this info.
                        SaveEwicData(SecureRequest)
                    End If
                ElseIf SecureRequest.xCommand.NotIn("ebtw:sale") Then
                    'We need to clear the curent eWIC Card data if the transaction was not approved and not ebtw:sale
                    MyEngine.BalanceStore = Nothing
                Else
                    ' A declined ebtw:sale keeps BalanceStore. With offline eWIC on a device that
                    ' supports it, OfflineEwicRestoreRequest is run.
                    If MyEngine.Settings.Internal.Merchant_Ewic_Type = "offline" AndAlso IsIDevice_SupportsOfflineEwic(MyDevice) Then
                        Logger.Log("Restoring eWic balance", NameOf(Process))
                        Dim Restore As New OfflineEwicRestoreRequest(MyEngine.Settings, MyRequest)
                        Restore.Restore()
                    End If
                End If

                ' After this, the remaining steps read only Data, MyRequest and MyEngine.Response.
                SecureRequest = Nothing

            End If


            Logger.Log($"Refnum: {MyEngine.Response.xRefNum}", NameOf(Process))

            'This info is in the Data object until we change it to a dictionary from the result object
            MyEngine.Response.SetTransactionMode(Data, MyEngine.Response)
            ' These run on both branches, including the locked-teller path where no gateway call
            ' was made.
            MyEngine.Response.SetCVM(Data, CardIsEmv, MyEngine.ShowAmountAsNegative)
            MyEngine.Response.SetMaskedCardNumber(Data)
            MyEngine.Response.SetCommand(MyRequest.xCommand)

            MyEngine.Response.SetAuthAmount(Nz(MyRequest.xAmount, ""))
            MyEngine.Response.SetConvenienceFee(MyConvenienceFee)
            MyEngine.Response.SetTip(MyRequest.xTip)

            'This save info to the SQL database and stores the signature on disk, so it needs to happen before the EMV Signature removal below
            SaveTransaction(Data)

            GetGatewaySettingsAfterTransaction()

            'Debit Only Flow
            If IsIDevice_OOS(MyDevice) Then

                Dim FakeReceipt As New Receipt
                ' For OOS devices the receipt fields come from the raw card data string, not from
                ' Data.
                Call New solvodexDictionary(SecureCardData.ToUnsecureString()).ToClass(FakeReceipt)
                ' As on a chip receipt, a nonzero authorised amount (a partial approval) is printed.
                If MyEngine.Response.xAuthAmount.NzDec <> 0 Then FakeReceipt.xAmount = MyEngine.Response.xAuthAmount.NzDec().ToString

                'Set the currency just to get it to behave
                If FakeReceipt.xCurrency = "" Then FakeReceipt.xCurrency = MyEngine.Settings.Internal.Merchant_Currency_Region
                FakeReceipt.xLanguage = MyEngine.Settings.Internal.Merchant_Language_Culture
                xGatewayReceipt.GenerateReceiptData(MyEngine.Response, FakeReceipt, False)

                'Populate it with Remaining Balance Info
                xGatewayReceipt.AddRemainingBalanceEbtw(MyEngine.Response, MyRequest.UpdateEbtwFieldsFromApl(MyEngine.Response))

                ' IsDebit can set the debit flag here but never clears it.
                If IsDebit() Then
                    IsDebitTrans = True
                End If

            End If


            'End Debit/EWIC Only Block

            'Set the Result Fields for the screen
            If MyEngine.Response.Approved = False Then

                ' When the form stays open after a decline, the dialog offers "&Retry".
                SetStatus_Error(MyEngine.Response.xStatus & IIfNotNull(" (RefNum: ", MyEngine.Response.xRefNum, ")") & vbCrLf & MyEngine.Response.xError, Not (MyEngine.ExitFormIfNotApproved), False, Nothing, Data, CardIsEmv, "&Retry")

                MyRequest.xAccountType = "" 'if we don't reset this when a transaction is rejected, we will be unable to perform an offline transaction

            Else
                OnTransactionApproved(EventArgs.Empty)

                Dim ApprovedMsg As String = BuildApprovedMessage()

                'EMV Zero Task 302 - EMV Plug in Plan
                'Clear the card data now for all EMV transactions
                CardData = ""

                If MyRequest.xCommandType.In(EnumCommandType.Ebtw_Sale) AndAlso IsOfflineEwic() Then
                    ' The card data string is parsed again into a fresh request because Data may
                    ' not carry the offline eWIC fields.
                    SaveOfflineEwicData(SecureCardData.ToUnsecureString.ToDictionary().ToClass(Of xTransaction.Request)())
                End If


                'Signature for SCA (Cardholder Auth)
                If SignatureRequired(IsDebitTrans) Then

                    If MyEngine.EnableDeviceSignature Then

                        ' When device signature is off, xSignatureRequired is left as the response
                        ' set it.
                        GetSignatureInternal(ApprovedMsg)

                    End If
                Else
                    MyEngine.Response.xSignatureRequired = False

                    If Not CardIsEmv Then
                        'Set CVM = VerifiedByPin for Debit .12 
                        If IsDebitTrans = True Then MyEngine.Response.CVM = EnumCVM.VerifiedByPin
                    End If
                End If

                SetStatus(ApprovedMsg, PeMainStatus.Complete, PeSubStatus.None, False, Data, CardIsEmv, Nothing)
            End If

            If MyEngine.Response.Approved AndAlso MyEngine.EnableWelcomeScreen AndAlso IsIDevice_Welcome(MyDevice) Then MyDevice.ShowWelcomeScreen(False)

            Try
                'Notify the TransactionComplete handler
                If MyEngine.TransactionCompleteHandler IsNot Nothing Then
                    ' Handler exceptions are only logged so the form-closing step below still
                    ' runs.
                    MyEngine.TransactionCompleteHandler.Invoke(MyRequest, MyEngine.Response)
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, NameOf(Process))
            End Try

            'From this point forward anytime the form is NOT approved or transaction is approved it is time to close the form
            'There is no need to check ExitFormIfNotApproved since exit setup above sets the error if OFF
            If MyEngine.Response.Approved = False Then
                'Only Close the form if NOT Retry
                If MyEngine.ExitFormIfNotApproved AndAlso Not IsRetryTransactionResponse() Then Close($"Transaction Not Approved")
            Else
                If MyEngine.ExitFormIfApproved Then Close($"Transaction Approved")
            End If

            ' !!!!!! Never put code here, must all be put into the "Try/Catch" above so Reject Cancel from the device can check AbortFlagState!

        Catch ex As Exception
            ' An exception after approval is logged and swallowed so an approved sale is not
            ' reported as failed. Before approval it is rethrown.
            Logger.LogException_LogOnly(ex, NameOf(Process))
            'Cover exception in testing
            If MyEngine.Response.Approved() = False Then
                'Throw since in release this would not of been an issue
                Throw
            End If
        Finally
            ' This always runs, including the early Exit Sub paths. A payment that ended without a
            ' final status (an exception) is no longer Processing, so it can be cancelled.
            IsSendingToGateway = False
            PeStatus.SubStatusCompareExchange(Function(status) status = PeSubStatus.Processing, PeSubStatus.None)
            OnEndedProcessing(EventArgs.Empty)
            Logger.Log("Exit", NameOf(Process))
        End Try

    End Sub

    Private Sub SaveOfflineEwicData(SecureRequest As xTransaction.Request)
        SaveEwicData(SecureRequest)
        ' SaveEwicData must run first. It replaces BalanceStore with a TempStore, which the
        ' offline store is then built from.
        MyEngine.BalanceStore = New Ewic.modOfflineEwic.OfflineEwicTempStore(MyEngine.BalanceStore) With {
            .EwicItems = MyEngine.Response.xRemainingBalanceEBTW,
            .xLastBenefitDate = SecureRequest.TryGetValue("xLastBenefitDate"),
            .xFirstBenefitDate = SecureRequest.TryGetValue("xFirstBenefitDate"),
            .xBenefitsIssuingIdentity = SecureRequest.TryGetValue("xBenefitsIssuingIdentity")}
    End Sub

    Private Sub SaveEwicData(SecureRequest As xTransaction.Request)
        MyEngine.BalanceStore = New TempStore With {
             .xCardNum = SecureRequest.TryGetValue("xCardNum"),
             .xDUKPT = SecureRequest.TryGetValue("xDUKPT"),
             .xExp = SecureRequest.TryGetValue("xExp"),
             .xMagstripe = SecureRequest.TryGetValue("xMagstripe")
         }
    End Sub

    Private Function QuickChipRequired(CardIsEmv As Boolean, CardIsIdtechKb As Boolean, ByRef Data As xTransaction.Request) As Boolean
        Try
            ' Quick chip applies only to EMV cards not read through the IDTech keyboard path, and
            ' only when Data.xTag9F39 is anything other than "07".
            Return CardIsEmv AndAlso Not CardIsIdtechKb AndAlso Data IsNot Nothing AndAlso Data.xTag9F39 <> "07"
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(QuickChipRequired))
        End Try
    End Function

    Private Sub ProcessQuickChip(CardIsEmv As Boolean, ByRef Data As xTransaction.Request, ByRef SecureRequest As xTransaction.Request)
        Try
            If QuickChipEnabled Then
                'Send no EMV Pending response to device to clear the card from the reader
                Dim response As New ralroRex.xGateway.Transaction.Response
                ' An empty response with NoEmvPending is sent before the gateway call so the
                ' reader finishes with the card and it can be removed early.
                MyDevice.HostResponse(SecureRequest, response, EnumHostDecision.NoEmvPending)
                If IsIDevice_ShowMessage(MyDevice) AndAlso MyDevice.MySettings.Device_Name.NotIn("IDTech_VP6300.12", "IDTech_VP6800.12") Then MyDevice.ShowMessage("Processing...", "Remove Card", "", "")

                SetStatus_InProgress(F("Processing Quick Chip...{CR}{CR}[Remove Card]{CR}{CR}"), Nothing)

            End If
            'Stop this and make the issue visible
            If SecureRequest.xCommand.ToLower = "cc:encrypt" AndAlso Not QuickChipEnabled Then
                Throw New Exception("QuickChip Required")
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ProcessQuickChip))
        End Try
    End Sub

    Private Function AutoReversalRequired(CardIsEmv As Boolean, data As xTransaction.Request) As Boolean
        ' Same card and entry-mode test as QuickChipRequired, but only when quick chip is off.
        ' With quick chip on, the card has already been released, so no second card decision is
        ' sent after the gateway reply.
        Return CardIsEmv AndAlso IsIDevice_EMV(MyDevice) AndAlso data IsNot Nothing AndAlso data.xTag9F39 <> "07" AndAlso Not QuickChipEnabled
    End Function

    Private Sub ProcessAutoReversal(CardIsEmv As Boolean, HostDecision As EnumHostDecision, Data As xTransaction.Request, SecureRequest As xTransaction.Request)

        Try

            SetStatus_InProgress("Finalizing Transaction" & vbCrLf & vbCrLf & vbCrLf & vbCrLf, Nothing)

            ' The Select below sends this decision to the card. A gateway reply that was not
            ' approved is forced to Declined so the card is never told the host approved it.
            If HostDecision = EnumHostDecision.HostAuthorized And Not MyEngine.Response.Approved Then
                HostDecision = EnumHostDecision.HostDeclined
            End If


            'Send response if EMV
            Select Case MyDevice.HostResponse(SecureRequest, MyEngine.Response, HostDecision)
                Case EnumCryptogram.AAC
                    If MyEngine.Response.Approved() Then

                        SetStatus_InProgress("Reversing due to Card Decline" & vbCrLf & vbCrLf & vbCrLf & vbCrLf, Nothing)

                        ' The void goes to the same command family as the original, e.g. "cc:sale"
                        ' becomes "cc:void". An xCommand without ':' makes Substring throw, and
                        ' the Catch below rethrows it.
                        Dim ReverseRequest As New xTransaction.Request With {
                          .xKey = SecureRequest.xKey,
                          .xVersion = SecureRequest.xVersion,
                          .xSoftwareName = SecureRequest.xSoftwareName,
                          .xSoftwareVersion = SecureRequest.xSoftwareVersion,
                          .xComputerName = SecureRequest.xComputerName,
                          .xUserName = SecureRequest.xUserName,
                          .xCommand = SecureRequest.xCommand.Substring(0, SecureRequest.xCommand.IndexOf(":")) & ":void",
                          .xRefNum = NzLng(MyEngine.Response.xRefNum, 0),
                          .xAllowDuplicate = True,
                          .xTag9F26 = SecureRequest.xTag9F26,
                          .xTag9F10 = SecureRequest.xTag9F10,
                          .xTag95 = SecureRequest.xTag95,
                          .xContactlessCapable = SecureRequest.xContactlessCapable,
                          .xDescription = "ChipDecline"
                        }
                        Dim ReverseResponse As New xTransaction.Response

                        ' Up to three void attempts, each with a 45000 ms timeout, so the worst
                        ' case waits about 135 seconds. After the loop, ReverseResponse holds the
                        ' last attempt.
                        For Index = 1 To 3
                            ReverseResponse = New xTransaction.Response(ReverseRequest.Process(GatewayURL.ToString, 45000))
                            If ReverseResponse.Approved Then Exit For

                            Logger.LogException(New Exception(F("Reversal after card decline failed.  ({0} {1})", Nz(ReverseResponse.xRefNumCurrent, ReverseResponse.xRefNum), GatewayURL)), NameOf(ProcessAutoReversal))
                        Next
                        If ReverseResponse.Approved = True Then
                            ' A voided sale is turned into a decline here, so Approved is false
                            ' for everything that follows in Process.
                            MyEngine.Response.SetExceptionResponse(New Exception("Terminal Decline (RA 2GAC)"))
                        Else
                            ' If all three voids fail, the response stays approved even though the
                            ' card declined.
                            Logger.Log(F("Terminal Decline, Transaction Remains Approved (Void/Reversal Failed: {0}))", ReverseResponse.xError), NameOf(ProcessAutoReversal))
                        End If
                    End If
                Case EnumCryptogram.TC
                    'If approved then the card will be removed below
                Case EnumCryptogram.ARQC
                    'Host decisions gets no action, just a continue
                    'EMV Sale, always sent ApprovedAndCapturedOrNoDecision
                    'Everything else will send AuthorizeARQC instead as a possible decision from the MVT
            End Select

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ProcessAutoReversal))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the decision that ProcessAutoReversal later sends to the card. Connection failures
    ''' run the recovery flow before returning.
    ''' </summary>
    Private Function SendTransactionToGateway(Data As ralroRex.xGateway.Transaction.Request, SecureRequest As xTransaction.Request) As EnumHostDecision
        Dim StartTime As DateTime = NowLambda()

        Logger.Log("Transaction Start", NameOf(SendTransactionToGateway))
        Dim HostDecision As EnumHostDecision
        Try

            'Grab the timeout from the dev flags and if it's set use that else use the default value.
            Dim Timeout As Integer = 45000
            ' The debug timeout is used only from 20000 ms upward. For example, 15000 is ignored
            ' and 45000 stays.
            If MyEngine.Settings.Internal.Debug_Timeout >= 20000 Then Timeout = MyEngine.Settings.Internal.Debug_Timeout
            SecureRequest.xPE = "OOS"   'Remove PE Identifier flag so we can use this on newer versions of eHost that block web connections.

            'Performing a CC:Encrypt in a flow like the signature functions when
            'SelfTest, Offline Settings, Clear Stored Cards, and Incorrect Signatures is selected in SCA Scenario then prevents SCA passthrough
            ' A payment taken offline is answered the same way, with its card encrypted for the
            ' caller to keep and post later (OfflineProcessor.ProcessOnline).
            If SecureRequest.xCommand.ToLower = "cc:encrypt" OrElse IsProcessingOffline Then
                'Get the Enrypted Data for Card Storage and skip the transaction
                MyEngine.Response = GetCCEncryptResponse(Data)
            Else
                'Post the CardData and the other parameters
                Dim PostData As New solvodexDictionary
                PostData = solvodexExtensions.ToDictionary(SecureRequest, solvodexDictionary.EnumListTypes.Properties)

                'Send the Transaction.  This uses the new XWeb.Post function that consolidates all http web posts.  
                '  This was needed to make sure we could increase security in a central location. Now we did that in one location.
                MyEngine.Response = New ralroRex.xGateway.Transaction.Response(Post(PostData, UrlGateway(Host_eHost(MyEngine.Settings.GatewayURL)), Timeout, Nothing, True, MyEngine.Settings.GetBackupIP(), False))
            End If

        Catch ex As Net.WebException
            Logger.LogException_LogOnly(ex, NameOf(SendTransactionToGateway))

            ' This matches the exact exception text. Only that message produces the "Use Secondary
            ' Connection" error. Name resolution failures become Declined and skip the recovery
            ' flow below. Every other web error goes to recovery.
            If ex.Message = "Unable to connect to the remote server" Then
                'An error indicating a connection could not be established

                MyEngine.Response = New ralroRex.xGateway.Transaction.Response(New Exception("Use Secondary Connection" & " (" & ex.Message & ")", ex))
                HostDecision = EnumHostDecision.FailedToConnect
            ElseIf ex.Status = Net.WebExceptionStatus.NameResolutionFailure Then
                MyEngine.Response = New ralroRex.xGateway.Transaction.Response(ex)
                HostDecision = EnumHostDecision.HostDeclined
            Else
                MyEngine.Response = New ralroRex.xGateway.Transaction.Response(ex)
                HostDecision = EnumHostDecision.FailedToConnect
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(SendTransactionToGateway))
            MyEngine.Response = New ralroRex.xGateway.Transaction.Response(ex)
            HostDecision = EnumHostDecision.FailedToConnect
        End Try
        Logger.Log($"Transaction End", NameOf(SendTransactionToGateway))

        Logger.Log($"Response: {MyEngine.Response.FormattedResponse}", NameOf(SendTransactionToGateway))
        ' A reply with no refnum, result or status counts as not connected, even when no exception
        ' was thrown, so it also enters recovery.
        If MyEngine.Response.xRefNum = "" AndAlso MyEngine.Response.xResult = "" AndAlso MyEngine.Response.xStatus = "" Then
            Logger.Log($"Empty Response: {MyEngine.Response.ToUrlEncoded}", NameOf(SendTransactionToGateway))
            HostDecision = EnumHostDecision.FailedToConnect
        End If


        'DEBUG ONLY: Test to Recovery
        If SecureRequest.xAmount = 51.5D AndAlso SecureRequest.xCardNum = "374245002741006" AndAlso SecureRequest.xName = "AXP QC 022" Then
            HostDecision = EnumHostDecision.FailedToConnect
        End If

        '----- NEW Recovery Procedure - Used for Recovery period of PE without DLL

        If HostDecision = EnumHostDecision.FailedToConnect Then
            Try

                'Try SAF Flow
                Dim RecoveryRequest As New ralroRex.xGateway.Transaction.Request
                ' Copies the secure request's fields into a gateway Request for the
                ' store-and-forward recovery.
                SecureRequest.ToClass(RecoveryRequest, True)

                ' StartTime is taken before the first post and is passed on with the request.
                MyEngine.Response = modGateway.RequestFailedToConnectRecovery(RecoveryRequest,
                    StartTime,
                    GatewayURL,
                    Sub(a0) SetStatus_InProgress(a0, Nothing))

                If MyEngine.Response.Approved Then
                    HostDecision = EnumHostDecision.HostAuthorized
                Else
                    HostDecision = EnumHostDecision.HostDeclined
                End If
            Catch ex As Exception
                ' If recovery throws, HostDecision stays FailedToConnect and
                ' Response keeps the earlier connection error.
                Logger.LogException_LogOnly(ex, NameOf(SendTransactionToGateway))
            End Try

        End If

        Return HostDecision

    End Function


    Private Function GetCCEncryptResponse(Data As ralroRex.xGateway.Transaction.Request) As ralroRex.xGateway.Transaction.Response
        Try
            Logger.Log($"Enter", NameOf(GetCCEncryptResponse))

            Dim Result As New ralroRex.xGateway.Transaction.Response
            Result.xStatus_Set("Success")
            ' cc:encrypt is answered locally from Data without posting to the gateway, under the
            ' caller's own command: an offline payment's command is the one posted later.
            Result.xCommand = MyEngine.Request.TryGetValue("xCommand")
            Result.xEncryptedPayload = Data.TryGetValue("xCardNumEncrypted")
            Result.xMaskedCardNumber = Data.TryGetValue("xMaskedCardNumber")
            Result.xTransactionMode = Data.TryGetValue("xTransactionMode")
            Result.xCardType = Data.xCardType

            'Only display the actual cardnumber if EMV Zero is ON
            If MyEngine.Settings.Internal.Debug_EMVZero Then
                ' Even with EMV Zero on, xCardNum gets the encrypted value from xCardNumEncrypted.
                Result.xCardNum = Data.TryGetValue("xCardNumEncrypted")
            End If

            Return Result

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetCCEncryptResponse))
            Throw
        Finally
            Logger.Log($"Exit", NameOf(GetCCEncryptResponse))
        End Try
    End Function

    Private Sub GetGatewaySettingsAfterTransaction()
        Try
            'Parse out the latest PE settings and save them if they are different.
            If MyEngine.Response.TryGetValue("xPEInitialize") <> "" AndAlso MyEngine.Response.TryGetValue("xPEInitialize") <> MyEngine.Settings.Internal.PE_Initialize Then
                Logger.Log($"PE_Initialize", NameOf(GetGatewaySettingsAfterTransaction))
                MyEngine.Settings.Internal.PE_Initialize = "Required"
                MyEngine.Settings.Internal.Save()
            End If
            If MyEngine.Response.TryGetValue("xPEValidate") <> "" AndAlso MyEngine.Response.TryGetValue("xPEValidate") <> MyEngine.Settings.Internal.PE_Validate Then
                Logger.Log($"PE_Validate", NameOf(GetGatewaySettingsAfterTransaction))
                MyEngine.Settings.Internal.PE_Validate = "Required"
                MyEngine.Settings.Internal.Save()
            End If

            PE_Logs(MyEngine.Response, MyEngine.Settings)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetGatewaySettingsAfterTransaction))
        End Try

    End Sub
    ''' <summary>
    ''' Builds the status text shown on approval. Fields the response does not carry are left out.
    ''' </summary>
    Private Function BuildApprovedMessage() As String
        Dim ApprovedMsg As String = ""

        If MyEngine.ExitFormIfApproved Then
            ' When the form closes on approval, only the status is shown. Otherwise each detail
            ' line is added only when its value is present.
            ApprovedMsg = MyEngine.Response.xStatus & vbCrLf & vbCrLf & vbCrLf & vbCrLf
        Else
            ApprovedMsg = MyEngine.Response.xStatus & F("{CR}{CR}Ref #: {0}{1}{2}{3}{4}{5}{6}",
                                                        MyEngine.Response.xRefNum,
                                                        IIfNotNull(F("{CR}Auth Code: "), MyEngine.Response.xAuthCode, ""),
                                                        IIfNotNull(F("{CR}"), MyEngine.Response.xCardType, ""),
                                                        IIfNotNull(F(" "), MyEngine.Response.xMaskedCardNumber, ""),
                                                        IIfNotNull(F("{CR}"), MyEngine.Response.xAvsResult, ""),
                                                        IIfNotNull(F("{CR}CVV: "), MyEngine.Response.xCvvResult, ""),
                                                        IIfNotNull(F("{CR}Balance: $"), MyEngine.Response.xRemainingBalance, ""))
        End If

        Return ApprovedMsg

    End Function

End Class
End Namespace
