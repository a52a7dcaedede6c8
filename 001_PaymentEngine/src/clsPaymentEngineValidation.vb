' Validates and gathers the card input for a payment in the payment engine before the request goes
' to the gateway. CollectAndValidateData checks the raw card data and an optional stored-account
' PIN, then the manually entered fields. It then runs the EBT type, credit/debit, account type,
' cashback and PIN prompts, and may replace the request with an encrypted one. It returns True
' only when the request is ready. False means an error status was shown, or an asynchronous PIN or
' CVM device request was started and its callback carries the flow on. The helper methods below
' decide card length, online PIN and enciphered-PIN results. Option Compare Text makes the = and
' <> string comparisons here case-insensitive.
Option Compare Text

Imports System.Security
Imports ralroRex

Namespace PaymentEngine
Partial Class clsPaymentEngine

	''' <summary>
	''' data is ByRef because the encryption step near the end swaps in a new request object, and
	''' the caller receives that object. MyRequest, MyPin, MyDevice, IsStoredAccount and CardData
	''' are shared class state that this method reads and changes.
	''' </summary>
	Private Function CollectAndValidateData(ByVal secureCardData As SecureString, ByVal isEMV As Boolean, ByVal isIDTechKB As Boolean, ByRef data As xTransaction.Request) As Boolean
		Dim pinCardData As String
		' Empty card data always returns False. The error is shown only when the device status
		' colour is black; otherwise the status goes back to in-progress/idle.
		If secureCardData.ToUnsecureString = "" Then
			If lblDeviceStatus_ForeColor = Color.Black Then
				SetStatus_Error("Card # Required", True, True, Form_txtCardNumber)
			Else
				SetStatus(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.Idle, False, Nothing, False)
			End If
			Return False
		Else
			If IsStoredAccount Then
				' The stored-account PIN check runs only when a customer PIN or a manager PIN has
				' been set.
				If MyEngine.StoredAccount_CustomerPin <> "" OrElse MyEngine.StoredAccount_ManagerPin <> "" Then
					If MyEngine.StoredAccount_CustomerPin <> "" Then
						Logger.Log("Customer Pin: True", "CollectAndValidateData")
					End If
					If MyEngine.StoredAccount_ManagerPin <> "" Then
						Logger.Log("Manager Pin: True", "CollectAndValidateData")
					End If

					' The engine request is copied and given the settings so Device_PromptEntry
					' can prompt on the device.
					Dim request As xTransaction.Request = MyEngine.Request.ToClass(Of xTransaction.Request)()
					request.Settings = MyEngine.Settings

					Dim pin As String = request.Device_PromptEntry
					' The flag is cleared before the entry is checked, so once a PIN has been
					' checked, the CVV skip for stored accounts further down no longer applies.
					IsStoredAccount = False
					If pin = "" Then
						SetStatus_Error("Stored Account Pin Required", True, True, Form_txtCardNumber)
						Return False
					ElseIf pin = "-1" Then
						SetStatus_Error("Stored Account Pin Failed", True, True, Form_txtCardNumber)
						Return False
					Else
						' An entry passes if it matches either PIN. An empty entry and "-1" are
						' rejected first with their own messages.
						If MyEngine.StoredAccount_CustomerPin <> pin AndAlso MyEngine.StoredAccount_ManagerPin <> pin Then
							SetStatus_Error("Stored Account Pin Incorrect", True, True, Form_txtCardNumber)
							Return False
						End If
					End If
				End If
			End If

			' EMV, keyboard-reader and RSA v2 encrypted input is only length-checked. For example,
			' 7 characters fails with "Length = 7" and clears CardData.
			If isEMV OrElse isIDTechKB OrElse RSA_IsEncryptedV2CardData(secureCardData.ToUnsecureString) Then
				If secureCardData.ToUnsecureString.Length < 8 Then
					SetStatus_Error(F("Invalid EMV Read (Length = {0})", secureCardData.ToUnsecureString.Length), True, True, Form_txtCardNumber)
					CardData = ""
					Return False
				End If
			Else
				' The branches are tried in order: token, offline eWIC with a card number, a
				' magstripe swipe with no card number, and otherwise manual entry.
				If data.xToken <> "" Then
					' using token, don't check card data
				ElseIf IsOfflineEwic AndAlso data.xCardNum <> "" Then
					' using ewic
				ElseIf IsMagstripe(secureCardData.ToUnsecureString) AndAlso data.xCardNum = "" Then
					TryCancelTransaction(MyDevice)
					If data.xMagstripe = "" Then
						data.xMagstripe = secureCardData.ToUnsecureString
					End If
					' Extra parameters are cleared so values left from an earlier attempt are not
					' sent with the swiped data.
					data.AdditionalParameters.Clear()
				Else
					TryCancelTransaction(MyDevice)
					If data.xCardNum = "" Then
						data.xCardNum = secureCardData.ToUnsecureString
						data.AdditionalParameters.Clear()
					End If

					If Form IsNot Nothing Then
						' The expiry is taken from the form only when it parses as a positive
						' number. Blank or "0000" leaves data.xExp unchanged.
						If NzInt(Form_txtExpiration.Text.Trim, 0) > 0 Then data.xExp = Form_txtExpiration.Text.Trim
					End If

					If Form IsNot Nothing Then
						If Form_txtCVV.Text.Trim <> "" Then data.xCVV = Form_txtCVV.Text.Trim
					End If

					If Not ValidateCardNumberLength(data) Then
						SetStatus_Error("Invalid Card # (Length = " & data.xCardNum.Length & ")", True, True, Form_txtCardNumber)
						Return False
					End If

					' non-encrypted, manually entered card data
					If Not MyEngine.DisableExpAndCvv Then
						' Expiry and CVV checks are skipped when DisableExpAndCvv is set, or when
						' EBT detection is on and the first six digits are an EBT BIN.
						If Not MyEngine.ShouldDetectEBT(False) OrElse Not IsEbtBin(xMid(data.xCardNum, 1, 6)) Then
							' validate exp and cvv for non-ebt transactions
							If data.xExp.In({"", "0000"}) Then
								SetStatus_Error($"Enter Expiration Date", True, True, Form_txtExpiration)
								Return False
							End If

							' xExp is read as MMYY. For example, "0726" gives month 7 and year 26.
							Dim month As Integer = NzInt(xMid(data.xExp, 1, 2))
							Dim year As Integer = NzInt(xMid(data.xExp, 3, 2))
							If month < 1 OrElse month > 12 Then
								SetStatus_Error(F("Invalid Expiration Month: ({0})", month), True, True, Form_txtExpiration)
								Return False
							End If
							' The year is compared with the current two-digit year. If the current
							' date is 07/25, then "0625" fails, "0725" passes and "0126" passes.
							Select Case year
								Case Is < NzInt(NowLambda.ToString("yy"))
									SetStatus_Error(F("Expiration Date Must Be In Future: ({0})", data.xExp), True, True, Form_txtExpiration)
									Return False
								Case Is = NzInt(NowLambda.ToString("yy"))
									If month < NowLambda.Month Then
										SetStatus_Error(F("Expiration Date Must Be Future Date: ({0})", data.xExp), True, True, Form_txtExpiration)
										Return False
									End If
								Case Else
									' future date, do nothing
							End Select

							If MyEngine.Require_CVV Then
								If Not IsStoredAccount Then
									If data.xCVV = "" Then
										SetStatus_Error($"CVV Required", True, True, Form_txtCVV)
										Return False
									End If
								End If
							End If
							' The stored-account flag is cleared here as well, after the expiry
							' and CVV checks.
							IsStoredAccount = False
						End If
					End If
					If Form IsNot Nothing Then
						' Full AVS requires the street and then the zip. Zip-only AVS requires
						' just the zip. Both checks run only when a form exists.
						If MyEngine.Require_AVS Then
							If Form.txtStreet.Text.Trim = "" Then
								SetStatus_Error($"Street Address Required", True, True, Form_txtStreet)
								Return False
							ElseIf Form.txtZip.Text.Trim = "" Then
								SetStatus_Error($"Zip Required", True, True, Form_txtZip)
								Return False
							End If
						ElseIf MyEngine.Require_AVS_Zip Then
							If Form.txtZip.Text.Trim = "" Then
								SetStatus_Error($"Zip Required", True, True, Form_txtZip)
								Return False
							End If
						End If
					End If
				End If
			End If

			' Parsing and prompting are skipped for tokens, keyboard-reader input and RSA v2
			' encrypted data. Those go straight to the encryption and gateway steps.
			If data.xToken = "" AndAlso Not isIDTechKB AndAlso Not RSA_IsEncryptedV2CardData(secureCardData.ToUnsecureString) Then
				' no track token and not daptor or kb, do checks, and parse cc data
				' PARSE CREDIT CARD
				Dim ccInfo As CreditCardInfo = solvodexParse.solvodexParse.CreditCard(Nz(data.xCardNum, data.xMagstripe), data.xCardNum = "", isGiftCommand:=MyRequest.xCommand.ToLower.StartsWith("gift:"))

				Try
					If Not isEMV Then
						If ShouldDetectEBT(ccInfo) Then
							' check if EBT commodity required card mask
							Dim mask As String = solvodexValidate.CreditCard.Card(ccInfo.CardNumber, "ebt")
							' A non-empty result from the EBT card check is used as the error
							' message itself.
							If mask <> "" Then
								SetStatus_Error(mask, True, True, Form_txtCardNumber)
								Return False
							Else
								Dim ebtType As EnumPromptForEbtTypes = DetermineEBTType
								If ShouldPromptForEBTType() Then
									' prompt fs or cb
									SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "EBT Type" & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "EBT Type"))
									ebtType = PromptForEBTType()
								End If

								' SNAP sets the displayed amount to the EBT food-stamp amount. The
								' command is then converted to the cash or non-cash EBT form.
								If ebtType = EnumPromptForEbtTypes.Snap Then
									SetAmount(Nz(MyEngine.xEBTFSAmount, ""), Nz(MyRequest.xServiceFee, ""))
								End If
								MyRequest.xCommand = MyEngine.GetConvertedEBTCommand(ebtType = EnumPromptForEbtTypes.Cash)
							End If
						End If

						If ShouldPromptForCreditDebit() Then
							SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "Credit debit prompt" & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "Credit debit prompt"))
							Dim result As Boolean = IsDebit_Prompt(MyDevice?.MyDevice, MyEngine.Settings, False)
							' The prompt result is stored as the string "True" or "False", which
							' NzBool reads back below to set MyPrompt.
							data.AdditionalParameters("xIsDebit") = result.ToString
						End If
					End If
				Catch ex As Exception
					SetStatus_Error(ex.Message, True, True, Form_txtCardNumber)
					Return False
				End Try

				If isEMV AndAlso MyRequest.xAccountType.IsNullOrEmpty AndAlso IsIDeviceAccountType(MyDevice) AndAlso data.xTag84.StartsWith("A0000002771010") AndAlso IsEngageDeviceName(MyEngine.Settings.Device_Name) Then
					' When tag 9F39 is "07", the account type is set to "1" without prompting.
					If data.xTag9F39 = "07" Then
						MyRequest.xAccountType = "1"
					Else
						SetStatus_InProgress("Prompting for Account Type...")
						MyRequest.xAccountType = PromptAccountType()
					End If
				End If

				If NzBool(data.TryGetValue("xIsDebit"), False) Then
					MyPrompt = "Debit"
				End If

				' Cashback is prompted only when all of these hold: a device is attached, no PIN
				' has been taken yet, the device is not a PAX V13, cashback is enabled, no
				' cashback is already set, and the command is cc:sale or ebtcb:sale.
				If MyDevice IsNot Nothing AndAlso MyPin = "" AndAlso MyDevice.DeviceType() <> GetType(DevicePaxV13) AndAlso MyEngine.Settings.EnableCashback AndAlso MyRequest.xCashbackAmount = 0 AndAlso MyRequest.xCommand.ToLower.In({"cc:sale", "ebtcb:sale"}) Then
					If isEMV Then
						If IsDebit() OrElse MyEngine.Settings.PromptForEBT_FS_CB OrElse MyEngine.Settings.Internal.Merchant_SupportsCommonDebitAID Then
							For Each aid As ralroRex.xEMV.clsAID In MyEngine.Settings.Internal.AID.Values
								' The longest of tags 4F, 9F06 and 84 is matched against each AID.
								' Only the first AID that matches is looked at, whether or not it
								' leads to a prompt.
								If Nz({data.xTag4F, data.xTag9F06, data.xTag84}.OrderByDescending(Function(s) s?.Length).First, "").StartsWith(aid.AID) Then
									' AndAlso binds tighter than OrElse. The condition reads as (a
									' debit-only AID) or (tag 5A is a debit card type).
									If aid.SupportsDebit AndAlso Not aid.SupportsCredit OrElse CreditCards.CreditCardType(data.xTag5A).In(CreditCards.EnumCardTypes.DebitCard, CreditCards.EnumCardTypes.DebitCardNotPIN) Then
										' aid supports (only) debit or the card is a debit card, so prompt for cashback
										SetStatus_InProgress("Prompting for cashback...")
										data.xCashbackAmount = DevicePromptForCashback(data.xTag5A)
									End If
									Exit For
								End If
							Next

						End If
					Else
						If IsDebit() Then
							SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "CASHBACK" & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "CASHBACK"))
							data.xCashbackAmount = DevicePromptForCashback(ccInfo.CardNumber)
						End If
					End If

					If data.xCashbackAmount <> 0 Then
						Logger.Log($"Amount (Prompt): {MyRequest.xAmount}, CashbackAmount: {data.xCashbackAmount}", "CollectAndValidateData")
						' The cashback is added into the amount. For example, a 20.00 sale with
						' 10.00 cashback gives xAmount 30.00 and xCashbackAmount 10.00.
						MyRequest.xAmount += data.xCashbackAmount

						MyRequest.xCashbackAmount = data.xCashbackAmount
						Logger.Log($"Amount (Updated): {MyRequest.xAmount}", "CollectAndValidateData")
						SetAmount(Nz(MyRequest.xAmount, ""), Nz(MyRequest.xServiceFee, ""))
					End If
				End If

				If isEMV Then
					' The checks run in this order: device CVM, online PIN, PIN error, and finally
					' consuming the PIN. Each request branch returns False, and its callback
					' resumes the flow later.
					If MyPin = "" AndAlso data IsNot Nothing AndAlso data.xTag9F39 <> "07" AndAlso Not isIDTechKB AndAlso IsIDeviceEmvPinCvm(MyDevice) Then
						'need to check for actual cvm
						SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "Waiting for CVM (Pin)" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "Waiting for CVM (Pin)"))
						' A copy of the request values is passed, so the CVM request does not work
						' on data itself.
						MyDevice = New PinCvmRequest(MyEngine.Settings, MyRequest.xAmount, MyEngine.ShowAmountAsNegative, data.ToDictionary.ToCopy(True), Form, MyRequest.xCommand)
						MyDevice.Request(AddressOf CVMCompleted, False, "", False)
						Return False
					ElseIf IsOnlinePinRequired(data, ccInfo) Then
						If ccInfo.CardNumber = "" Then
							Throw New MissingRequiredValueException("Missing Card Number")
						End If

						SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "Waiting for CVM (Pin)" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "Waiting for CVM (Pin)"))
						' Tag 57 is sent for PIN entry only when the card is encrypted, tag 57 is
						' present, the magstripe lacks "DFEE", the device is not Engage and the
						' magstripe lacks "|EncryptedPax". Otherwise the parsed card number is
						' sent.
						If ccInfo.Encrypted AndAlso Not data.xTag57.IsNullOrWhiteSpace AndAlso Not data.xMagstripe.Contains("DFEE") AndAlso Not IsEngageDeviceName(MyEngine.Settings.Device_Name) AndAlso Not ccInfo.MagStripe.Contains("|EncryptedPax", StringComparison.OrdinalIgnoreCase) Then
							pinCardData = data.xTag57
						Else
							pinCardData = ccInfo.CardNumber
						End If

						MyDevice = New PinRequest(MyEngine.Settings, MyRequest.xAmount, pinCardData, data, False, MyRequest.xCommand, ccInfo.Encrypted)
						MyDevice.Request(AddressOf PinCompleted, False, "", True)
						Return False
					ElseIf MyPin = "-1" Then
						SetStatus_Error("CVM Error", True, True, Form_txtCardNumber)
						MyPin = ""
						Return False
					Else
						' An accepted PIN is cleared here so the next pass through this method
						' does not reuse it.
						MyPin = ""
					End If
				Else
					If IsDebit() Then
						If MyPin = "" Then
							' Non-EMV debit needs valid track 2 data unless the command is an EBT
							' command.
							If Not MyRequest.xCommand.ToLower.StartsWith("ebt") AndAlso Not solvodexParse.solvodexParse.ValidTrack2(data.xMagstripe) Then
								SetStatus_Error("Debit Requires Track 2 Data", True, True, Form_txtCardNumber)
								Return False
							Else
								Try
									SetStatus_InProgress(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "Waiting for Pin" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "&Cancel", "Waiting for Pin"))
									Dim res2 As String = If(ccInfo.Encrypted AndAlso Not data.xTag57.IsNullOrWhiteSpace, data.xTag57, ccInfo.CardNumber)
									' PinCompleted processes CardData again when no PIN comes back.
									CardData = secureCardData.ToUnsecureString

									MyDevice = New PinRequest(MyEngine.Settings, MyRequest.xAmount, res2, data, False, MyRequest.xCommand, ccInfo.Encrypted)
									MyDevice.Request(AddressOf PinCompleted, False, "", True)
								Catch ex As Exception
									SetStatus_Error(ex.Message, True, True, Form_txtCardNumber)
									Return False
								End Try
								Return False
							End If
						ElseIf MyPin = "-1" Then
							SetStatus_Error("Pinpad Error", True, True, Form_txtCardNumber)
							MyPin = ""
							Return False
						ElseIf MyPin.Length < 32 Then
							SetStatus_Error("Invalid Pin", True, True, Form_txtCardNumber)
							MyPin = ""
							Return False
						End If
					End If
				End If

				' wipe card data for security
				ccInfo.CardNumber.Wipe
				' The parsed card strings are wiped and the reference dropped once no more prompts
				' need them.
				ccInfo.MagStripe.Wipe
				ccInfo = Nothing

				'clean up card number on data, now that we have pin
				PinRequest.RemoveCardNumberForPin(data)
			End If

			If data.xToken = "" Then
				' The masked card data is put in front of the encrypted payload. data is then
				' replaced by a new request that keeps only tags 9F33 and 9F34 plus these
				' parameters, and the caller receives it through ByRef.
				If RequiresRSAv2Encryption(data) OrElse MyRequest.TryGetValue("xCommand").ToLower = "cc:encrypt" Then
					Dim mc As String = GetMaskedCardData(data)
					Dim xTransactionMode As String = data.GetTransactionMode
					' Encryption cannot run without the L3 merchant key, so its absence throws
					' instead of returning False.
					If MyEngine.Settings.Internal.Merchant_Load4.IsNullOrWhiteSpace Then Throw New MissingRequiredValueException("Missing Encryption Key (L3)")
					Dim cardNumEncrypted As String = $"{mc}{RSAv2_EncryptTransactionData(MyEngine.Settings.Internal.GetMerchantLoad4, data)}"
					' reset pin since card data is encrypted
					Dim delimitedData9f33 As String = data.xTag9F33
					Dim delimitedData9f34 As String = data.xTag9F34
					data = New xTransaction.Request
					data.xTag9F33 = delimitedData9f33
					data.xTag9F34 = delimitedData9f34

					' cc:encrypt and a payment taken offline are answered locally with these
					' (GetCCEncryptResponse); the card is not posted.
					data.AdditionalParameters("xCardNumEncrypted") = cardNumEncrypted
					data.AdditionalParameters("xMaskedCardNumber") = Nz(solvodexParse.solvodexParse.ParseCardNumber(mc), mc)
					data.AdditionalParameters("xTransactionMode") = xTransactionMode
					data.xCardType = CreditCards.CreditCardType(Nz(solvodexParse.solvodexParse.ParseCardNumber(mc), mc)).ToString
				End If
			End If

			' The sending flag and the status are set before the cashback checks below, and those
			' checks can still throw.
			IsSendingToGateway = True
			SetStatus_InProgress("Processing..." & vbCrLf & vbCrLf & vbCrLf & vbCrLf, "Processing...")

			' The cap is computed from xAmount, which by now includes any cashback added above.
			' The exception message ends with the cap value.
			Dim maxCashbackAmt As Decimal = GetMaxCashbackAmount(MyRequest.xAmount)
			If MyRequest.xCashbackAmount > maxCashbackAmt Then
				Throw New PaymentEngine.CashbackException(CashbackExceedsMaxAmountMessage & maxCashbackAmt)
			ElseIf MyRequest.xCashbackAmount <> 0 AndAlso MyPin = "" AndAlso data.xDUKPT = "" Then
				Throw New MissingRequiredValueException("Cashback Requires Pin")
			Else
				If Form IsNot Nothing Then
					MyRequest.xInstallments = Form.GetInstallments()
					Form.PopulateRequest(MyRequest)

					' Any raw card number, magstripe or EMV data clears the request token, so the
					' request carries the card rather than a token.
					If data.xCardNum <> "" Then
						MyRequest.xToken = ""
					End If
					If data.xMagstripe <> "" Then
						MyRequest.xToken = ""
					End If
					If isEMV Then
						MyRequest.xToken = ""
					End If
				End If

				' True is returned even when no form exists; the form-only steps are then skipped.
				Return True
			End If
		End If
	End Function

	''' <summary>
	''' A card number of 13 or more characters passes. Twelve characters pass only when the number
	''' starts with "1". Gift commands pass at any length. Errors are logged and rethrown, and
	''' "Exit" is always logged.
	''' </summary>
	Private Function ValidateCardNumberLength(ByVal data As xTransaction.Request) As Boolean
		Try
			Logger.Log("Enter", "ValidateCardNumberLength")
			If data.xCardNum.Length >= 13 Then
				Return True
			ElseIf data.xCardNum.Length >= 12 AndAlso data.xCardNum.StartsWith("1"c) Then
				Return True
			ElseIf MyRequest.xCommand.ToLower.In({"gift:issue", "gift:redeem", "gift:balance", "gift:activate", "gift:deactivate"}) Then
				Return True 'may be activate/load/reload with short card number
			Else
				Return False
			End If

		Catch ex As Exception
			Logger.LogException(ex, "ValidateCardNumberLength")
			Throw
		Finally
			Logger.Log("Exit", "ValidateCardNumberLength")
		End Try
	End Function

	Private Function IsOnlinePinRequired(ByVal data As xTransaction.Request, ByVal ccInfo As CreditCardInfo) As Boolean
		' no pin entered and no pin block yet: online pin is required unless nothing calls for it
		If MyPin = "" AndAlso data.xDUKPT = "" Then
			' Without a PIN, the result is True when 9F39 is "07" and IsOnlinePin holds, or
			' cashback is set, or debit is preferred and the card is debit. Otherwise the BIN-type
			' rule decides.
			If (data.xTag9F39 <> "07" OrElse Not IsOnlinePin(data)) AndAlso
			 MyRequest.xCashbackAmount = 0 AndAlso (Not MyEngine.Settings.ShouldPreferDebit OrElse Not IsDebit()) Then
				Return ShouldForceDebitOnBinType(ccInfo)
			End If
			Return True
		End If

		Return False
	End Function

	Private Function IsOnlinePin(ByVal request As xTransaction.Request) As Boolean
		'9F34: Cardholder Verification Method (CVM) Results: 87 00 00 First Byte, Bits 0-5 2=Enciphered PIN verified online
		Return (request.xTag9F34 <> "" AndAlso (request.xTag9F34.HexToBytes()(0) And &H3F) = 2) OrElse (request.xTagDFEE52 = "02")
	End Function
End Class
End Namespace
