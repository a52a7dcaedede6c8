' Handles the steps around a payment engine transaction: getting a signature from the device,
' building EMV receipt data, reporting the outcome to the gateway, and closing or canceling a
' session. It also holds helpers that sort raw input text into EMV or magstripe data, probe
' gateway and internet status, read CVM capability bits from tag 9F33, and prompt for cashback
' within a limit. The methods share MyEngine.Request and MyEngine.Response, MyRequest, MyDevice,
' PeStatus and gatewayStatus. SaveTransaction and the receipt builder read MyEngine.Response, so
' they are useful only once a response has been filled in. Option Compare Text makes the = and <>
' string tests in this file case-insensitive, but not Contains or StartsWith.
Option Compare Text

Imports System.Linq
Imports System.Windows.Forms
Imports ralroRex
Imports ralroRex.CreditCards
Imports ralroRex.Encryption
Imports ralroRex.Forms
Imports ralroRex.Forms.XButtonBar
Imports ralroRex.xGateway
Imports ralroRex.xml
Imports ralroRex.xWeb
Imports ralroRex.solvodexParse
Imports ralroRex.solvodexParse.Cashback
Imports PaymentEngine.xTransaction
Imports ralroRex.xInstallment
Imports ralroRex.Forms.xGateway
Imports ralroRex.Forms.xGateway.xGatewayReceipt
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.Mail

Namespace PaymentEngine
    Partial Friend Class clsPaymentEngine

        ''' <summary>
        ''' Returns the captured signature, or an empty string when the device has no signature
        ''' capability, when the device returns "-2", or when anything throws (the exception is only
        ''' logged). ReceivedSignature is raised for every other device result, even one blanked for
        ''' being too short.
        ''' </summary>
        Private Function GetSignature(ApprovedMessage As String) As String
            Dim Method = "GetSignature"
            Try
                Logger.Log("Enter", Method)
                If Not IsIDevice_Signature(MyDevice) Then Return ""
                OnRequestingSignature(EventArgs.Empty)
                SetStatus_InProgress("Waiting for Signature..." & vbNewLine & vbNewLine & ApprovedMessage)
                ' The engine request is turned into an xTransaction.Request so the configured
                ' signature format can be passed to the device call with it.
                Dim ts = MyEngine.Request.ToClass(Of xTransaction.Request)()
                ts.SignatureFormat = xEnum.ConvertToString(MyEngine.SignatureFormat)
                Dim Signature = GetDeviceData(EnumRequestTypes.Signature, MyEngine.Settings.Merchant_Key, MyEngine.Settings, False, 0D, Nothing, "", ts, "")
                Logger.Log(solvodexCore.F("Sig: {0}={1}", {Signature.Length, Signature}), Method)
                ' A "-2" result returns before ReceivedSignature is raised, so listeners are not
                ' told about it.
                If Signature = "-2" Then Return ""
                ' Results of 0 to 2 characters are treated as no signature, but the event below is
                ' still raised with the empty value.
                If Signature.Length < 3 Then Signature = ""
                OnReceivedSignature(New ReceivedSignatureEventArgs(Signature, MyEngine.SignatureFormat))
                Return Signature
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, Method)
                Return ""
            Finally
                Logger.Log("Exit", Method)
            End Try
        End Function

        ''' <summary>
        ''' Builds the receipt by applying, in this order, MyRequest, the gateway request Data, the
        ''' engine response, and the EMV tags parsed from the response's hex EMV data. It then fills
        ''' gaps from merchant settings. Failures are only logged, so the caller gets no sign that
        ''' the receipt is incomplete.
        ''' </summary>
        Sub GenerateReceiptData_EMV(Data As ralroRex.xGateway.Transaction.Request, IsEMV As Boolean)
            Dim Method As String = "GenerateReceiptData_EMV"
            Try
                Logger.Log("Enter", Method)
                Dim r As New Receipt
                MyRequest.ToClass(CType(r, IymwDictionary), True)
                Data.ToDictionary.ToCopy(True).ToClass(r)
                MyEngine.Response.ToDictionary.ToCopy(True).ToClass(r)
                ralroRex.solvodexParse.EMV.ParseTags(MyEngine.Response.xEMVResponseData.HexToBytes, 0).ToClass(r)

                ' A nonzero authorized amount replaces the receipt amount. For example, a 10.00
                ' request authorized for 8.50 prints 8.50, while an auth amount of zero or a blank
                ' one keeps the earlier amount.
                If MyEngine.Response.xAuthAmount.NzDec <> 0 Then
                    r.xAmount = MyEngine.Response.xAuthAmount.NzDec().ToString
                End If

                ' The merchant header and footer fields fall back to the configured merchant
                ' values only when the earlier sources left them blank.
                If r.xMerchantName = "" Then r.xMerchantName = MyEngine.Settings.Internal.Merchant_DBA
                If r.xMerchantStreet = "" Then r.xMerchantStreet = MyEngine.Settings.Internal.Merchant_Address
                If r.xMerchantStreet2 = "" Then r.xMerchantStreet2 = MyEngine.Settings.Internal.Merchant_Address2
                If r.xMerchantCity = "" Then r.xMerchantCity = MyEngine.Settings.Internal.Merchant_City
                If r.xMerchantState = "" Then r.xMerchantState = MyEngine.Settings.Internal.Merchant_State
                If r.xMerchantZip = "" Then r.xMerchantZip = MyEngine.Settings.Internal.Merchant_Zip
                If r.xMerchantPhone = "" Then r.xMerchantPhone = MyEngine.Settings.Internal.Merchant_Phone

                If r.xFooter1 = "" Then r.xFooter1 = MyEngine.Settings.Internal.Merchant_ReceiptFooter1
                If r.CVM = Nothing Then r.CVM = MyEngine.Response.CVM
                If r.xCurrency = "" Then r.xCurrency = MyEngine.Settings.Internal.Merchant_Currency_Region
                ' Unlike the fields above, the language is always taken from settings, whatever
                ' the request or response carried.
                r.xLanguage = MyEngine.Settings.Internal.Merchant_Language_Culture

                xGatewayReceipt.GenerateReceiptData(MyEngine.Response, r, False)
                ' get ebtw remaining and additional amount from Apl
                ' when using ES
                Dim ebtwFields = MyRequest.UpdateEbtwFieldsFromApl(MyEngine.Response)
                xGatewayReceipt.AddRemainingBalanceEbtw(MyEngine.Response, ebtwFields)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, Method)
            Finally
                Logger.Log("Exit", Method)
            End Try
        End Sub

        ''' <summary>
        ''' Sends a record of the finished transaction to the gateway, after moving the response
        ''' values into xResponse* additional parameters and masking card data. Some cases skip the
        ''' report entirely. Errors are only logged, so a failed report never fails the transaction
        ''' itself.
        ''' </summary>
        Private Sub SaveTransaction(Data As ralroRex.xGateway.Transaction.Request)
            Dim Method = "SaveTransaction"
            Try
                Logger.Log("Enter", Method)
                Logger.Log(solvodexCore.F("Device Auth URL: {0}", Data.xDeviceAuthURL), Method)
                ' Out-of-scope devices skip reporting for certain auth hosts, and when the device
                ' left no status. Other devices skip it for encrypt-only commands, offline
                ' processing, and EMV attempts that were not approved, have a status and got no
                ' reference number.
                If IsIDevice_OOS(MyDevice) Then
                    If Data.xDeviceAuthURL.Contains("belvilix.com") Then Exit Sub
                    If Data.xDeviceAuthURL.Contains("apriva.com") AndAlso Not MyEngine.Settings.Internal.Device_OOS_EnableReportingForApriva Then Exit Sub
                    If Data.xStatus = "" Then Exit Sub
                Else
                    If MyEngine.Request.TryGetValue("xCommand") = "cc:encrypt" OrElse IsProcessingOffline Then Exit Sub
                    If IsIDevice_EMV(MyDevice) AndAlso
                        MyEngine.Response.xRefNum = "" AndAlso
                        Not MyEngine.Response.Approved AndAlso
                        MyEngine.Response.xStatus <> "" Then Exit Sub
                End If

                ' The record starts from MyRequest and is then overlaid with Data, so values from
                ' Data win where both are set.
                Dim ts As New xTransaction.Request
                MyRequest.ToClass(CType(ts, IymwDictionary), True)
                Data.ToDictionary.ToCopy(True).ToClass(ts)

                ' The card number, track data and the card tags are masked before anything is
                ' sent.
                ts.xCardNum = MaskSensitiveData(ts.xCardNum)
                ts.xMagstripe = MaskSensitiveData(ts.xMagstripe)
                ts.xTag57 = MaskSensitiveData(ts.xTag57)
                ts.xTag5A = MaskSensitiveData(ts.xTag5A)
                ts.xTag9FA005 = MaskSensitiveData(ts.xTag9FA005)


                ' Clearing the parameters first means only the response values added below go out
                ' as extra parameters.
                ts.AdditionalParameters.Clear()

                If IsIDevice_Validate(MyDevice) Then ts.xOOSIdentifier = MyDevice.Identifier

                ' The response batch travels as a parameter, and xBatch is blanked so it is not
                ' sent as the request's own batch.
                ts.AdditionalParameters.Add("xResponseBatch", MyEngine.Response.xBatch)
                ts.xBatch = ""

                ts.AdditionalParameters.Add("xIsSwiped", solvodexCore.Nz(MyEngine.Response.xIsSwiped, ""))

                ' Only settle commands keep the response reference number in xRefNum (0 when it is
                ' missing or not numeric). Every other command sends it as xResponseRefnum with
                ' xRefNum zeroed.
                If ts.xCommandType = ralroRex.xGateway.EnumCommandType.CC_Settle _
                        Or ts.xCommandType = ralroRex.xGateway.EnumCommandType.CC_Settle _
                    Or ts.xCommandType = ralroRex.xGateway.EnumCommandType.CC_Settle Then
                    ts.xRefNum = MyEngine.Response.xRefNum.NzLng(0)
                Else
                    ts.AdditionalParameters.Add("xResponseRefnum", MyEngine.Response.xRefNum)
                    ts.xRefNum = 0
                End If

                ' The response status and error are moved into parameters, and any copied xResult
                ' and xError entries are dropped so they are not sent as request values.
                ts.AdditionalParameters.Add("xResponseResult", MyEngine.Response.xStatus)
                ts.xStatus = ""
                ts.AdditionalParameters.RemoveIfExists("xResult")

                ts.AdditionalParameters.Add("xResponseError", MyEngine.Response.xError)
                ts.AdditionalParameters.RemoveIfExists("xError")

                ts.AdditionalParameters.Add("xResponseCvvCode", MyEngine.Response.xCvvResultCode)
                ts.AdditionalParameters.Add("xResponseAVSCode", MyEngine.Response.xAvsResultCode)
                ts.AdditionalParameters.Add("xResponseAuthAmount", MyEngine.Response.xAuthAmount)

                ' This overwrites the value masked above with the response's masked card number.
                ts.xCardNum = MyEngine.Response.xMaskedCardNumber

                If MyEngine.Response.xName <> "" Then ts.xName = MyEngine.Response.xName
                If MyEngine.Response.xAuthCode <> "" Then ts.xAuthCode = MyEngine.Response.xAuthCode
                ' Digits in the DUKPT value are replaced with "x" before it is reported.
                ts.xDUKPT = solvodexCore.Replace0to9(ts.xDUKPT, "x")

                If MyEngine.Response.xCardType <> "" Then ts.xCardType = MyEngine.Response.xCardType

                ts.AdditionalParameters.Add("xResponseAuthorizationNumber", Data.AdditionalParameters.TryGetValue("xAuthorizationNumber"))
                ts.AdditionalParameters.Add("xResponseTransactionNumber", Data.AdditionalParameters.TryGetValue("xTransactionNumber"))
                ts.AdditionalParameters.Add("xResponseSystemTraceNumber", Data.AdditionalParameters.TryGetValue("xSystemTraceNumber"))

                ts.AdditionalParameters.Add("xIsBacFollowupAllowed", Data.AdditionalParameters.TryGetValue("xIsBacFollowupAllowed"))

                Dim Response = ts.Process(GatewayURL.ToString)

                Logger.Log(Response.FormattedResponse, Method)
                ' For devices that take their reference number from this report, the gateway's
                ' reference number becomes the engine response's one.
                If IsIDevice_OOS_Refnum(MyDevice) Then MyEngine.Response.xRefNum = Response.xRefNum
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, Method)
            Finally
                Logger.Log("Exit", Method)
            End Try
        End Sub

        ''' <summary>
        ''' Text counts as EMV only if it contains "xtag" in any case or starts with DFEE or DFEF.
        ''' Even then, it is rejected when tag 9F39 is "02", "80" or "90", or when tag 9F6E is
        ''' present with POS entry mode "91".
        ''' </summary>
        Friend Shared Function IsEmv(text As String) As Boolean
            ' If it contains xTag or starts with DFEE DFEF, parse does not assume it's EMV.
            If text.ToLower.Contains("xtag") _
                OrElse text.ToUpper.StartsWith("DFEE") _
                OrElse text.ToUpper.StartsWith("DFEF") Then
                ' The text is parsed into key/value pairs so single tags can be looked up by name.
                Dim x As New solvodexDictionary(text)

                'PAYTAPE-724 No chip or reg
                If x.TryGetValue("xTag9F39").In({"02", "80", "90"}) Then Return False
                If x.ContainsKey("xTag9F6E") AndAlso x.TryGetValue("xPOSEntryMode") = "91" Then
                    Return False
                End If

                ' xTags are most important. 
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns True as soon as the text holds any of % ; = ? ^ . - or the letter B in either
        ''' case. For example, ";4111111111111111=2512?" is magstripe, while the plain digits
        ''' "4111111111111111" are not.
        ''' </summary>
        Friend Shared Function IsMagstripe(text As String) As Boolean
            'PAYTAPE-599 for mobile Android.  Mobile will change 01 and 02 tags for Manual command to trackdata (magstripe) from mPos.
            If text.Contains("%") Then Return True
            If text.Contains(";") Then Return True
            If text.Contains("=") Then Return True
            If text.Contains("?") Then Return True
            If text.Contains("^") Then Return True
            If text.Contains(".") Then Return True
            If text.Contains("-") Then Return True
            If text.ToUpper.Contains("B") Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Returns True when the close should be abandoned (the user did not confirm, or the device
        ''' cancel failed). It returns False after recording the error and disposing the device. It
        ''' throws when the engine is mid-processing, or when an out-of-scope device needs a manual
        ''' cancel and there is no form.
        ''' </summary>
        Friend Function CustomClose(
                                    CloseReason As CloseReason,
                                    DefaultMessage As String) As Boolean
            Try
                Logger.Log("Enter", "CustomClose")
                ' Out-of-scope devices that cannot cancel themselves and have no result yet need
                ' the user to cancel on the terminal. The user must type "cancel" and then
                ' "rebooted" (any case); any other input abandons the close.
                If IsIDevice_OOS(MyDevice) Then
                    If Not MyEngine.Response.Approved AndAlso
                            MyEngine.Response.xError = "" AndAlso
                            Not IsIDevice_Cancel(MyDevice) Then
                        If Form Is Nothing Then
                            Throw New Exception("Press cancel on terminal")
                        Else
                            Logger.Log("Prompting user to cancel on terminal", "CustomClose")
                            If solvodexFormInputBox(solvodexCore.F("Instructions:{CR}" _
                                                         & "{CR}" _
                                                         & "1. Press 'Cancel' on the terminal." _
                                                         & "{CR}" _
                                                         & "2. If the terminal is unresponsive type 'Cancel' below." _
                                                         & "{CR}" _
                                                         & "3. Click 'Ok'." _
                                                         & "{CR}" _
                                                         & "{CR}"), "Cancel Transaction", "", 360, True, False) <> "cancel" Then
                                Logger.Log("Exiting...user did not type 'cancel'", "CustomClose")
                                Return True
                            End If
                            Logger.Log("Continuing...user typed 'cancel'", "CustomClose")

                            Logger.Log("Prompting user to reboot terminal", "CustomClose")
                            If solvodexFormInputBox(solvodexCore.F("Instructions:{CR}" _
                                                         & "{CR}" _
                                                         & "1. Since the terminal is not responsive, please reboot the terminal." _
                                                         & "{CR}" _
                                                         & "2. After the terminal has rebooted, type 'Rebooted' below." _
                                                         & "{CR}" _
                                                         & "3. Click 'Ok'." _
                                                         & "{CR}" _
                                                         & "{CR}"), "Reboot Terminal", "", 360, True, False) <> "rebooted" Then
                                Logger.Log("Exiting...user did not type 'rebooted'", "CustomClose")
                                Return True
                            End If
                            Logger.Log("Continuing...user typed 'rebooted'", "CustomClose")
                        End If
                    End If
                End If

                ' The sub-status is saved so it can be restored if the device cancel fails.
                Dim subStatusBeforeCancel = PeStatus.SubStatus
                ' The check and the switch to Canceling happen in one compare-exchange, so a
                ' cancel cannot start while the status is InProgress with sub-status Processing.
                If Not PeStatus.SubStatusCompareExchange(Function(status) Not IsTransactionInProgress(), PeSubStatus.Canceling) Then
                    Logger.Log("Transaction In Progress, Cancel Aborted", "CustomClose")
                    Throw New CancelationException("Transaction In Progress, Cancel Aborted")
                End If

                ' Only a user-initiated close tries to cancel on the device; other close reasons
                ' go straight to the error and dispose steps.
                If CloseReason = CloseReason.UserClosing Then
                    If Not TryCancelTransaction(MyDevice) Then
                        ' The sub-status from before the cancel is restored only if it is still
                        ' Canceling, so a change made meanwhile is not overwritten.
                        PeStatus.SubStatusCompareExchange(Function(status) status = PeSubStatus.Canceling, subStatusBeforeCancel)
                        Return True
                    Else
                        If MyEngine.EnableWelcomeScreen AndAlso
                            IsIDevice_Welcome(MyDevice) Then
                            MyDevice.ShowWelcomeScreen(False)
                        End If
                    End If
                End If


                ' SetLocalError leaves an existing result in place, so DefaultMessage only shows
                ' when nothing else has been recorded.
                SetLocalError(DefaultMessage)

                ' The connection is closed before the device is disposed, and MyDevice is set to
                ' Nothing so later code cannot reuse the disposed device.
                If IsIDevice_CloseConnection(MyDevice) Then MyDevice.CloseConnection()
                If MyDevice IsNot Nothing Then
                    MyDevice.Dispose()
                    MyDevice = Nothing
                End If

                Return False
            Catch ex As Exception
                Logger.LogException(ex, "CustomClose")
                Throw
            Finally
                Logger.Log("Exit", "CustomClose")
            End Try
        End Function

        ''' <summary>
        ''' Records Message as an exception response unless the transaction is approved. An existing
        ''' result is kept unless Overwrite is True, and a result of "A" is never replaced.
        ''' </summary>
        Friend Sub SetLocalError(Message As String,
                                 Optional Overwrite As Boolean = False)
            Try
                Logger.Log("Enter", "SetLocalError")
                If MyEngine.Response.Approved Then Exit Sub
                If Not Overwrite AndAlso MyEngine.Response.xResult <> "" Then Exit Sub
                Logger.Log(solvodexCore.F("Message: {0}, Overwrite: {1}, Result: {2}, Error: {3}",
                                     Message, Overwrite, MyEngine.Response.xResult, MyEngine.Response.xError), "SetLocalError")
                If MyEngine.Response.xResult <> "A" Then
                    MyEngine.Response.SetExceptionResponse(New Exception(Message))
                End If
            Catch ex As Exception
                Throw Logger.LogException(ex, "SetLocalError")
            Finally
                Logger.Log("Exit", "SetLocalError")
            End Try
        End Sub

        ''' <summary>
        ''' Asks the gateway status URL for its status, with a 5 second timeout. A successful reply
        ''' clears Offline and puts the reply text in Status. On failure, Status gets the error
        ''' message plus either the length of a public page fetched within 3 seconds, for example "
        ''' (Internet Status: 15000)", or " (No Internet Connection)".
        ''' </summary>
        Public Sub CheckStatus()
            Dim method = "CheckStatus"
            Try
                Logger.Log("Enter", method)
                ' Offline is reset first, so a successful probe clears an earlier offline state.
                gatewayStatus.Offline = False
                gatewayStatus.Status = "Status: " & xWeb.DownloadString(UrlStatus(GatewayURL), Timeout:=5000)
            Catch Ex As Exception
                Logger.LogException_LogOnly(Ex, method)
                gatewayStatus.Offline = True
                gatewayStatus.Status = "Status: " & Ex.Message

                'check for internet connection
                Try
                    Dim googleTest = xWeb.DownloadString("https://www.google.com", Timeout:=3000)
                    gatewayStatus.Status &= solvodexCore.F(" (Internet Status: {0})", googleTest.Length)
                Catch googleEx As Exception
                    Logger.LogException_LogOnly(googleEx, method)
                    gatewayStatus.Status &= " (No Internet Connection)"
                End Try

            Finally
                Logger.Log(gatewayStatus.Status, method)
                Logger.Log("Exit", method)
            End Try
        End Sub

        ''' <summary>
        ''' The handler fits a BackgroundWorker RunWorkerCompleted event. It publishes whatever
        ''' CheckStatus left in gatewayStatus, because CheckStatus catches its own errors.
        ''' </summary>
        Sub CheckStatus_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
            OnGatewayStatusChanged(gatewayStatus)
        End Sub

        ''' <summary>
        ''' Reads tag 9F33, which must be exactly 3 bytes, and keeps only the second byte as the CVM
        ''' capability. For example, hex "E0B0C8" keeps B0 (10110000): plaintext PIN, signature and
        ''' offline enciphered PIN are allowed, while online enciphered PIN and no-CVM are not.
        ''' </summary>
        Private Class xTag9F33
            Public CvmCap As CvmCapability

            Public Sub New(Value As Byte())
                ' Tag9F33 1/25/2018.xml
                If Value.Length <> 3 Then Throw New Exception("Invalid # Of Bytes")
                CvmCap = New CvmCapability(Value(1))
            End Sub

            Sub New(Value As String)
                ' The hex string form is turned into bytes and goes through the same length check.
                Me.New(Value.HexToBytes)
            End Sub

            Public Class CvmCapability
                ''' <summary>
                ''' Each Allows method tests one bit of this byte, from the top bit down through the
                ''' fifth bit.
                ''' </summary>
                Private CvmCapByte As Byte

                Sub New(Value As Byte)
                    CvmCapByte = Value
                End Sub

                Public Function AllowsPlaintTextPin() As Boolean
                    Return CvmCapByte.ContainsBits(Bits._10000000)
                End Function

                Public Function AllowsOnlineEncipheredPin() As Boolean
                    Return CvmCapByte.ContainsBits(Bits._01000000)
                End Function

                Public Function AllowsSignature() As Boolean
                    Return CvmCapByte.ContainsBits(Bits._00100000)
                End Function

                Public Function AllowsOfflineEncipheredPin() As Boolean
                    Return CvmCapByte.ContainsBits(Bits._00010000)
                End Function

                Public Function AllowsNoCvm() As Boolean
                    Return CvmCapByte.ContainsBits(Bits._00001000)
                End Function

            End Class
        End Class

        ''' <summary>
        ''' Both conditions must hold. InProgress with any other sub-status, such as Canceling, does
        ''' not count as in progress.
        ''' </summary>
        Private Function IsTransactionInProgress() As Boolean
            Return PeStatus.Status = PeMainStatus.InProgress AndAlso PeStatus.SubStatus = PeSubStatus.Processing
        End Function

        ''' <summary>
        ''' True only when eWIC is enabled, the command starts with "ebtw", and the configured eWIC
        ''' type is "offline" (in any case).
        ''' </summary>
        Private Function IsOfflineEwic() As Boolean
            Return MyEngine.Settings.Internal.Merchant_Enable_Ewic AndAlso
                MyRequest.xCommand.StartsWith("ebtw") AndAlso
                MyEngine.Settings.Internal.Merchant_Ewic_Type = "offline"
        End Function

        Private Function IsAmexPinTryLimitExceededResponse() As Boolean
            ' A card type that does not parse becomes Unknown, so the result is False unless the
            ' card is Amex with issuer response code "106".
            Return TryParse(MyEngine.Response.xCardType, EnumCardTypes.Unknown) = EnumCardTypes.Amex _
            AndAlso MyEngine.Response.xIssuerResponseCode = "106"
        End Function

        Private Function IsRetryTransactionResponse() As Boolean
            ' The status must be "Declined" (any case) and the response code must be exactly
            ' "516".
            Return MyEngine.Response.xStatus = "Declined" AndAlso MyEngine.Response.xResponseCode = "516"
        End Function

        ''' <summary>
        ''' Prompts up to three times and returns the first amount within the maximum. With a
        ''' maximum of zero or less, any entry is accepted. After three rejected entries it returns
        ''' Nothing, which is 0 for Decimal. For example, with an amount of 20 and no configured
        ''' limit, the maximum is 60: an entry of 75 is rejected and 50 is returned.
        ''' </summary>
        Private Function DevicePromptForCashback(ByVal cardNumber As String) As Decimal
            Dim maxCashbackAmount = GetMaxCashbackAmount(MyRequest.xAmount)

            For attempt = 1 To 3
                Dim cashbackAmount = MyDevice.PromptForCashback(MyRequest.xAmount, cardNumber)

                If cashbackAmount > maxCashbackAmount AndAlso maxCashbackAmount > 0 Then
                    ' If the device cannot show messages, this throws, which ends the prompting on
                    ' the first rejected entry.
                    DeviceNotifyInvalidCashbackAmount(maxCashbackAmount)
                Else
                    Return cashbackAmount
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' AllowAbuse returns the configured limit unchanged, even when it is zero or less, which
        ''' then turns off the check in the caller. Otherwise the cap is three times the amount,
        ''' lowered to a positive limit. For example, a limit of 40 gives 40 for an amount of 20
        ''' (since 60 is larger) and 30 for an amount of 10.
        ''' </summary>
        Private Function GetMaxCashbackAmount(ByVal transactionAmount As Decimal) As Decimal
            Dim limit = MyEngine.Settings.Internal.PE_Cashback_MaxCustomAmount
            If MyEngine.Settings.Internal.PE_Cashback_AllowAbuse Then
                Return limit
            ElseIf limit <= 0 Then
                Return (transactionAmount * 3)
            Else
                Return Math.Min(limit, (transactionAmount * 3))
            End If
        End Function

        ''' <summary>
        ''' Shows the maximum as currency on the device and then blocks the calling thread for one
        ''' second before the caller prompts again.
        ''' </summary>
        Private Sub DeviceNotifyInvalidCashbackAmount(ByVal maxCashbackAmount As Decimal)

            If Not IsIDevice_ShowMessage(MyDevice) Then
                Throw New CashbackException(CashbackExceedsMaxAmountMessage & maxCashbackAmount)
            End If

            MyDevice.ShowMessage("Maximum cashback", $"{maxCashbackAmount.ToCurrency}")

            Thread.Sleep(1000)
        End Sub

        ''' <summary>
        ''' Passes the request amount to the device's account type prompt and returns its answer
        ''' unchanged.
        ''' </summary>
        Private Function PromptAccountType() As String
            Dim accountType = MyDevice.PromptForAccountType(MyRequest.xAmount)
            Return accountType
        End Function

    End Class
End Namespace
