' Handles the input side of a payment: PaymentEngine_Initialize prepares the device, invoice and
' amount confirmation, then either processes card data already supplied or waits for input. Device
' callbacks (card read, PIN, CVM, transaction, prompt) each store what they received, set
' State_CancelTransaction and hand the data to Process as a secure string. Card data lives only in
' a secure-string field behind the CardData property, whose setter raises a change event. Close
' ends the session through the form when one exists, otherwise through CustomClose, and then
' closes the device connection. Option Compare Text makes the string = and Select Case tests here
' case-insensitive, so "yes" also matches "Yes".
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Text
Imports Newtonsoft.Json
Imports ralroRex
Imports ralroRex.xGateway
Imports ralroRex.xGateway.Base.RequestException
Imports ralroRex.xNet

Namespace PaymentEngine
Partial Friend Class clsPaymentEngine

#Region " Properties "

    ''' <summary>
    ''' When a form exists, the form closes itself and the device connection is still closed and
    ''' Done set. Without a form, CustomClose decides whether to stop there. A CancelationException
    ''' leaves Done as it was, while any other error still sets Done so the session is treated as
    ''' finished.
    ''' </summary>
    Friend Sub Close(defaultMessage As String)
        Try
            Logger.Log("Enter")

			If Form IsNot Nothing Then

                Form.CloseWithMessage(defaultMessage)

            Else

                ' A True result returns early and skips closing the connection and setting Done;
                ' only the Finally logging still runs.
                If CustomClose(CloseReason.UserClosing, defaultMessage) Then
                    Exit Sub
                End If

            End If

			' Only devices that support closing a connection are closed; other device types are
			' left as they are.
			If modIDevice.IsIDevice_CloseConnection(MyDevice) Then
				MyDevice.CloseConnection()
			End If

            Done = True

        Catch ex As CancelationException
            Logger.LogException(ex)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Done = True

        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' The plain card text is rebuilt from _SecureCardData on every read. Each write re-secures the
    ''' value and raises OnCardNumberChanged with the plain text, even when it is empty.
    ''' </summary>
    Private Property CardData As String
        Get
            Return _SecureCardData.ToUnsecureString
        End Get
        Set(value As String)
            _SecureCardData = value.ToSecureString
            OnCardNumberChanged(New PropertyChangedEventArgs(Of String)(value))
        End Set
    End Property

    ''' <summary>
    ''' Every set raises OnDeviceStatusColorChanged, even when the color does not change.
    ''' </summary>
    Friend Property lblDeviceStatus_ForeColor As Drawing.Color
        Get
            Return MyDeviceStatusColor
        End Get
        Set(value As Drawing.Color)
            MyDeviceStatusColor = value
            OnDeviceStatusColorChanged(New PropertyChangedEventArgs(Of Drawing.Color)(value))
        End Set
    End Property

    ''' <summary>
    ''' The Form_ properties below follow the same rule and return Nothing when no form is attached,
    ''' so callers must handle Nothing.
    ''' </summary>
    Friend ReadOnly Property CanControlUI() As Boolean
        Get
            Return Form IsNot Nothing
        End Get
    End Property
    Friend ReadOnly Property Form_txtCardNumber() As Windows.Forms.Control
        Get
            Return If(Form Is Nothing, Nothing, Form.txtCardNumber)
        End Get
    End Property
    Friend ReadOnly Property Form_txtExpiration() As Windows.Forms.Control
        Get
            Return If(Form Is Nothing, Nothing, Form.txtExpiration)
        End Get
    End Property
    Friend ReadOnly Property Form_txtCVV() As Windows.Forms.Control
        Get
            Return If(Form Is Nothing, Nothing, Form.txtCVV)
        End Get
    End Property
    Friend ReadOnly Property Form_txtStreet() As Windows.Forms.Control
        Get
            Return If(Form Is Nothing, Nothing, Form.txtStreet)
        End Get
    End Property
    Friend ReadOnly Property Form_txtZip() As Windows.Forms.Control
        Get
            Return If(Form Is Nothing, Nothing, Form.txtZip)
        End Get
    End Property
    ''' <summary>
    ''' Converts the configured gateway URL setting to an eHost value through Host_eHost.
    ''' </summary>
    Friend ReadOnly Property GatewayURL() As xGateway.eHost
        Get
            Return xGateway.modGateway.Host_eHost(MyEngine.Settings.GatewayURL)
        End Get
    End Property

    ''' <summary>
    ''' Three checks in order: a device without quick-chip support is always False. With
    ''' Device_DisableQuickChip off the result is True. With it on, quick chip stays available only
    ''' when ShowAmountAsNegative is set.
    ''' </summary>
    Friend ReadOnly Property QuickChipEnabled() As Boolean
        Get

            If Not modIDevice.IsIDeviceEmvQuickChip(MyDevice) Then
                Return False
            End If

            If Not MyEngine.Settings.Internal.Device_DisableQuickChip Then
                'Always Enable if device IDC_DisableQuickChipSetting is False
                Return True
            End If

            If MyEngine.ShowAmountAsNegative Then
                'If device IDC_DisableQuickChipSetting is True disable
                'only for sales, allow quick chip refunds/returns
                Return True
            End If

            Return False

        End Get
    End Property

#End Region

#Region " Methods - Private "

    ''' <summary>
    ''' Goes through the CardData setter, so the secure field is replaced with an empty value and
    ''' listeners get a change event carrying "".
    ''' </summary>
    Friend Sub ClearCardData()
        Try
            Logger.Log("Enter")
            CardData = ""
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Private Sub PerformTip()
        Try
            Logger.Log("Enter")
            ' Replaces MyDevice with a new BaseRequest built from the current settings before
            ' prompting.
            MyDevice = New BaseRequest(MyEngine.Settings, True)

            Dim PromptStatus = "Prompting for Tip..."
            SetStatus_InProgress(PromptStatus, Nothing)

            Dim tipRequest As xTransaction.Request = MyEngine.Request.ToClass(Of xTransaction.Request)() 'Do not use the same request, as we are inheriting from BaseRequest
            tipRequest.Settings = MyEngine.Settings
            ' The tip text is converted with NzDec and added on top of the amount. For example,
            ' xAmount 10.00 with tip "2.50" gives xTip 2.50 and xAmount 12.50.
            Dim TipAmount As String = tipRequest.DevicePromptForTip()
            MyRequest.xTip = solvodexCore.NzDec(TipAmount)
            MyRequest.xAmount += MyRequest.xTip
        Catch ex As Exception
            Logger.LogException(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when all three gates pass: the device name starts with "verifone_mx" (any
    ''' case) or is an Engage name, a COM port or IP address is configured, and the fee is not zero.
    ''' For example, "Verifone_MX915" on "COM3" with fee 1.50 gives True, but the same device with
    ''' fee 0.00 gives False.
    ''' </summary>
    Private Function ShouldPromptForFeeConfirmation(feeAmount As Decimal) As Boolean
        Try
            Logger.Log("Enter")
            If Not MyEngine.Settings.Device_Name.ToLower.StartsWith("verifone_mx") AndAlso Not modDeviceNames.IsEngageDeviceName(MyEngine.Settings.Device_Name) Then
                Return False
            End If

            If MyEngine.Settings.Device_COM_Port = "" AndAlso MyEngine.Settings.Device_IP_Address = "" Then
                Return False
            End If

            If feeAmount = 0.00D Then
                Return False
            End If

            Logger.Log("ShouldPromptForFeeConfirmation: True")
            Return True

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Works on a copy of the request with the welcome screen disabled. FeeType "Service" and
    ''' FeeAmount 2.00D show "Service Fee of $2.00". Any answer other than "Yes" throws, so the
    ''' caller must treat an exception as a declined fee.
    ''' </summary>
    Private Sub PromptForFeeConfirmation(FeeType As String, FeeAmount As Decimal)

        Dim confirmationRequest = MyEngine.Request.ToClass(Of xTransaction.Request)() 'Do not use the same request, as we are inheriting from BaseRequest
        confirmationRequest.Settings = MyEngine.Settings
        confirmationRequest.EnableWelcomeScreen = False

        '==CONFIRMATION PROMPT==
        Dim ConfirmationResponse = confirmationRequest.Device_PromptForConfirmation(
            $"{FeeType} Fee of ${FeeAmount}",
            "OK?"
        )

        If Not ConfirmationResponse = "Yes" Then
            Throw New Exception($"User declined {FeeType} Fee")
        End If

        Logger.Log($"{FeeType} Fee Confirmed")

    End Sub

    ''' <summary>
    ''' Returns an empty string when stored accounts are disabled. Otherwise it builds a receipt
    ''' from xCardNum, xExp and xToken, stores its URL-encoded form in MyStoredAccount for
    ''' ProcessStoredAccount, and returns the formatted stored-account message.
    ''' </summary>
    Private Function GetStoredAccount() As String

        Dim StoredAccountWarning = String.Empty

        If Not MyEngine.EnableStoredAccount Then
            Return StoredAccountWarning
        End If

        Dim MyReceipt = New Receipt With {
            .xCardNum = MyRequest.TryGetValue("xCardNum"),
            .xExp = MyRequest.TryGetValue("xExp")
        }

        Dim ExpirationWarning As String = ""

        ' xExp is read as month then two-digit year; values that do not parse become 0 through
        ' NzInt.
        Dim month = solvodexCore.NzInt(xMid(MyReceipt.xExp, 1, 2))
        Dim year = solvodexCore.NzInt(xMid(MyReceipt.xExp, 3, 2))

        If month < 1 OrElse month > 12 Then
            ExpirationWarning = solvodexCore.F(" - Exp ({0}) Invalid Expiration Month", MyReceipt.xExp)
        End If

        ' The year check runs after the month check and overwrites its warning. If the current
        ' two-digit year is 25, year 24 is expired. Year 25 is expired only when the month is
        ' below the current month.
        Select Case year
            Case Is < solvodexCore.NzInt(solvodexCore.NowLambda.ToString("yy"))
                ExpirationWarning = solvodexCore.F(" - Expired ({0})", MyReceipt.xExp)
            Case Is = solvodexCore.NzInt(solvodexCore.NowLambda.ToString("yy"))
                If month < solvodexCore.NowLambda.Month Then
                    ExpirationWarning = solvodexCore.F(" - Expired ({0})", MyReceipt.xExp)
                End If
        End Select

        MyReceipt.xToken = MyRequest.TryGetValue("xToken")
        MyStoredAccount = MyReceipt.ToURLEncoded

        ' StoredAccount_Message gets the expiration warning appended and is then filled with the
        ' masked number, the last four digits and the card type, in that placeholder order.
        StoredAccountWarning = solvodexCore.F(MyEngine.StoredAccount_Message + ExpirationWarning, solvodexCore.MaskedCCorAccountNumber(MyReceipt.xCardNum, True), MyReceipt.xCardNum.xRight(4), ralroRex.CreditCards.CreditCardType(MyReceipt.xCardNum))

        Return StoredAccountWarning

    End Function

#End Region

#Region " Methods - Friend "

    ''' <summary>
    ''' Rejects text that does not parse, amounts that round below zero, and zero amounts unless the
    ''' command is one of the listed save, balance, encrypt, gift activate/deactivate or device
    ''' initialize commands.
    ''' </summary>
    Friend Sub SetAmount(Amount As String, Fee As String)
        Try
            Logger.Log("Enter")

            Dim MyAmount As Decimal = 0.00
            If Not Decimal.TryParse(Amount, MyAmount) Then
                Throw New Exception("Invalid Value: Amount")
            End If

            If Math.Round(MyAmount, 2) < 0 Then
                'Payment Engine settings validation requires you cannot be negative.
                'Actual might be negative if using xConcurAdapter to process refund (return).
                Throw New Exception($"Negative amount not allowed")
            End If

            If MyAmount = 0 AndAlso
                MyRequest.xCommand.Trim.NotIn("cc:save", "cc:balance", "cc:encrypt", "ebtfs:balance", "ebtw:balance", "ebtcb:balance", "gift:balance", "gift:activate", "gift:deactivate", "device:initialize") Then
                Throw New Exception("Amount must be > 0.")
            End If

            ' Rounds to two places and formats without grouping or parentheses before NzDec reads
            ' it back. For example, 1234.567 becomes "1234.57" and then 1234.57. The event below
            ' still receives the unrounded value.
            MyRequest.xAmount = solvodexCore.NzDec(FormatNumber(Math.Round(MyAmount, 2), 2, , TriState.False, TriState.False))
            Logger.Log("Amount: " & MyRequest.xAmount)

            Dim e = New AmountChangedEventArgs(MyAmount, solvodexCore.NzDec(Fee), MyEngine.AmountMessage, MyEngine.IsBalanceInquiry, MyEngine.ShowAmountAsNegative)
            OnAmountChanged(e)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    Friend Sub StoredAccountPrompt()
        Try
            Logger.Log("Enter")

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' For "device:initialize" the method only creates the device, marks the response Success,
    ''' opens the pinpad and closes with "Device Initialized". A failure there clears MyDevice and
    ''' rethrows into the outer catch, which records an exception response and closes.
    ''' </summary>
    Friend Sub PaymentEngine_Initialize()

        Try

            Logger.Log("Enter")
            Logger.Log(String.Format("Caller: {0}", solvodexCore.MethodName_Caller))

            If MyRequest.TryGetValue("xCommand").ToLower() = "device:initialize" Then
                Try
                    OnStartedDeviceInitialize(EventArgs.Empty)
                    SetDeviceStatus("", modPaymentEngine.PeMainStatus.InProgress, modPaymentEngine.PeSubStatus.Initializing)
                    MyDevice = New BaseRequest(MyEngine.Settings, True)
                    MyEngine.Response = New xGateway.Transaction.Response
                    MyEngine.Response.xStatus_Set("Success")
                    MyDevice.InstantiatePinpad()
                    Close("Device Initialized")
                    Exit Sub

                Catch ex As Exception
                    SetStatus_Error(ex.Message, False, True, Nothing, Nothing, False, Nothing)
                    MyDevice = Nothing
                    Throw Logger.LogException_LogOnly(ex)
                End Try
            End If

            Try
                SetStatus_InProgress("Initializing...", Nothing)

                ' An external device gets a new BaseRequest; otherwise the identifier setting is
                ' validated instead.
                Dim UseExternalDevice As Boolean = MyEngine.ShouldUseExternalDevice()
                Dim PEStartedEventArgs As New StartedPaymentEngineValidateEventArgs(UseExternalDevice)
                OnStartedPaymentEngineValidate(PEStartedEventArgs)

                SetDeviceStatus("", modPaymentEngine.PeMainStatus.InProgress, modPaymentEngine.PeSubStatus.Initializing)
                If UseExternalDevice Then
                    MyDevice = New BaseRequest(MyEngine.Settings, True)
                Else
                    MyEngine.Settings.Validate_Identifier(8, "", False, Nothing, Nothing)
                End If

            Catch ex As Exception
                SetDeviceStatus(ex.Message, modPaymentEngine.PeMainStatus.Failed, modPaymentEngine.PeSubStatus.None)
                MyDevice = Nothing
                ' When a form is attached the error is not rethrown, so initialization continues
                ' with MyDevice Nothing and the failed status visible. Without a form it goes to
                ' the outer catch.
                If Not CanControlUI Then
                    Logger.LogException_LogOnly(ex)
                    Throw
                End If
            End Try

            ' One tick-based value becomes the default invoice when xInvoice is blank or "0". It
            ' is also the PO number for an OOS2 device that has none, so both fields share it.
            Dim RefNum As String = solvodexCore.NowLambda.Ticks.ToString

            If MyRequest.xInvoice = "" OrElse MyRequest.xInvoice = "0" Then MyRequest.xInvoice = RefNum
            If MyDevice IsNot Nothing AndAlso MyDevice.DeviceType = GetType(OOS2.Device_OOS2) AndAlso MyRequest.xPONum = "" Then MyRequest.xPONum = RefNum

            ' The signature and tip flags check the same four device types, and all flags are
            ' False when no device was created.
            Dim isInstantiated As Boolean = MyDevice IsNot Nothing
            Dim isPVM As Boolean = MyDevice IsNot Nothing AndAlso MyDevice.DeviceType = GetType(PVM.Device_PVM)
            Dim isSignatureCapable As Boolean = MyDevice IsNot Nothing AndAlso MyDevice.DeviceType.In(GetType(Device_XPI_Mx), GetType(Device_XPI_Mx_NonEMV), GetType(Device_XPI_Engage), GetType(Device_XPI_Engage_TouchScreen))
            Dim isTipPromptCapable As Boolean = MyDevice IsNot Nothing AndAlso MyDevice.DeviceType.In(GetType(Device_XPI_Mx), GetType(Device_XPI_Mx_NonEMV), GetType(Device_XPI_Engage), GetType(Device_XPI_Engage_TouchScreen))
            OnStartedPaymentEngineInitialize(New StartedPaymentEngineInitializeEventArgs(isInstantiated, isPVM, isSignatureCapable, isTipPromptCapable))

            ' Card data that is already present is processed at once. Otherwise the engine shows
            ' Idle and waits for a device callback.
            If Not CardData.Trim = "" Then
                'The Process Sub will handle sending to the gateway.
                'It is the first submission, so the Process Sub will also Destroy the CardData.

                SetStatus(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), modPaymentEngine.PeMainStatus.InProgress, modPaymentEngine.PeSubStatus.Processing, False, Nothing, False, Nothing)
                Process(CardData.ToSecureString)
            Else

                If MyDevice IsNot Nothing AndAlso modIDevice.IsIDevice_Prompt(MyDevice) Then
                    With MyRequest
                        .Settings = MyEngine.Settings
                        .EnableWelcomeScreen = False
                        ' The confirmation runs only on prompt-capable devices, with the option on
                        ' and a positive amount. Any answer but "Yes" throws
                        ' UserCanceledException, which the outer catch turns into an exception
                        ' response and Close.
                        If MyEngine.EnableAmountConfirmationPrompt AndAlso .xAmount > 0 Then
                            Dim AmountStr As String = .Device_PromptForConfirmation("Confirm Amount", $"{.xAmount:c}")
                            If Not AmountStr = "Yes" Then
                                Throw New UserCanceledException("Amount not confirmed.")
                            End If
                        End If
                    End With
                End If

                SetStatus(If(MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), modPaymentEngine.PeMainStatus.InProgress, modPaymentEngine.PeSubStatus.Idle, True, Nothing, False, Nothing)
                OnFinishedPaymentEngineInitialize(EventArgs.Empty)
            End If

            'Load MerchantBatch to ensure it is created to prevent problems with xVersion 4.99.x
            If MyEngine.Settings.EnableOfflineTransactions Then MyEngine.Settings.Internal.GetMerchantLoad4()

        Catch ex As Exception
            MyEngine.Response.SetExceptionResponse(ex)
            Close(ex.Message)
        Finally
            Logger.Log("Exit")
        End Try

    End Sub
    Public Function IsStoredAccountAvailable() As Boolean
        ' True when stored accounts are enabled and either both card number and expiration are
        ' present, or a token is present on its own.
        Return MyEngine.EnableStoredAccount AndAlso ((Not MyRequest.xCardNum.IsNullOrWhiteSpace AndAlso Not MyRequest.xExp.IsNullOrWhiteSpace) OrElse Not MyRequest.xToken.IsNullOrWhiteSpace)
    End Function
    Friend Sub DeviceInputCompleted(data As String)
        Try
            Logger.Log("Enter")

            ' An empty or "-1" result means the device gave nothing back. It is reported as failed
            ' unless a retry prompt is under way.
            Select Case data
                Case "", "-1"
                    If Not IsRetryDevicePrompt Then
                        SetDeviceStatus("No Response", modPaymentEngine.PeMainStatus.Failed, modPaymentEngine.PeSubStatus.None)
                    End If
                Case Else
                    ' Any other result is parsed as key/value data. An "Error" status is shown and
                    ' stops here, while other results become the card data and go to Process.
                    Dim d As New Transaction.Response(New solvodexDictionary(data))
                    If d.xStatus = "Error" Then
                        SetDeviceStatus(d.FormattedResponse, modPaymentEngine.PeMainStatus.Failed, modPaymentEngine.PeSubStatus.None)
                        Exit Sub
                    End If

                    MyEngine.Settings.State_CancelTransaction = True
                    CardData = data
                    Process(data.ToSecureString)
            End Select

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            'must reset to allow multiple retry prompts
            IsRetryDevicePrompt = False
            Logger.Log("Exit")
        End Try
    End Sub
    Friend Sub PinCompleted(Data As String)
        'Expected Format for encryptedPIN: "PIN=PinPadType:SerialNumber:EncryptedPIN:Ksn"

        'Nz function handles vbNullString and vbNullChar alike
        Dim MyData As String = solvodexCore.Nz(Data, "-1")
        'For some reason, if the device cannot encrypt the pin, it will write to drive and will fire event
        MyEngine.Settings.State_CancelTransaction = True

        Dim pinElements As solvodexDictionary = MyData.ToDictionary()
        Dim DUKPT As String = pinElements.TryGetValue("xDUKPT")

        ' A PIN result with xDUKPT replaces the card data with the whole PIN payload. Anything
        ' else, "-1" from a failed PIN request included, marks the PIN as "-1" (a PIN error), so
        ' the existing card data is not sent to the PIN pad again and again.
        If DUKPT <> "" Then
            CardData = MyData
            MyPin = DUKPT
        Else
            MyPin = "-1"
        End If

        ' Process receives either the new PIN payload or the card data already held, unchanged.
        Process(CardData.ToSecureString)
    End Sub
    Friend Sub CVMCompleted(Data As String)
        'Nz function handles vbNullString and vbNullChar alike
        Dim MyData As String = solvodexCore.Nz(Data, "-1")
        ' MyPin keeps the raw result, "-1" included. A "-1" result replaces the card data with an
        ' exception response reading "CVM Error", so Process sees an error rather than stale card
        ' data.
        MyPin = MyData
        MyEngine.Settings.State_CancelTransaction = True
        If MyData = "-1" Then
            CardData = xGateway.modGateway.ExceptionResponse(New Exception("CVM Error")).ToString
        Else
            CardData = MyData
        End If
        Process(CardData.ToSecureString)
    End Sub
    Friend Sub TransactionCompleted(data As String)
        ' A run that a new one replaced (Edit Amount, Debit) is cut off; only the new run answers.
        If Web.HttpUtility.UrlDecode(data).Contains(MSG_Aborting_due_to_thread_ID) Then Exit Sub
        MyEngine.Settings.State_CancelTransaction = True
        ' The raw result is sent to Process directly; CardData is not changed here.
        Process(data.ToSecureString)
    End Sub
    Friend Sub PromptCompleted(data As String)
        ' A missing result is stored in MyPrompt as "-1", while Process receives data exactly as
        ' it arrived.
        MyPrompt = solvodexCore.Nz(data, "-1")
        MyEngine.Settings.State_CancelTransaction = True
        Process(data.ToSecureString)
    End Sub
    Private Function IsIdtechKb(data As String) As Boolean
        ' The HID check takes precedence. Data that carries one of the listed HID model markers is
        ' never treated as keyboard input, even if it also looks like TLV or starts with "DFEE".
        Return Not IsIdtechHid(data) AndAlso (solvodexParse.solvodexParse.IsEMVTLVData(data) OrElse data.StartsWith("DFEE") OrElse IsIdtechFallback(data))
    End Function
    Private Function IsIdtechFallback(data As String) As Boolean
        Return (data.Contains("DFEE23"))
    End Function
    Private Function IsIdtechHid(data As String) As Boolean
        ' The five model markers are matched anywhere in the data, ignoring case.
        Return data.Contains("IDTech_VP3300.12", StringComparison.OrdinalIgnoreCase) OrElse
               data.Contains("IDTech_VP6300.12", StringComparison.OrdinalIgnoreCase) OrElse
               data.Contains("IDTech_VP6800.12", StringComparison.OrdinalIgnoreCase) OrElse
               data.Contains("IDTech_VP3350.12", StringComparison.OrdinalIgnoreCase) OrElse
               data.Contains("IDTech_VP6825.12", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' True only when all three conditions hold: tag 9F39 is "91", tag 57 ends in "0000000000F",
    ''' and the tag set contains MyAlternativeTrack2DataTagName. A missing 9F39 or 57 simply fails
    ''' its test.
    ''' </summary>
    Private Function ShouldReplaceTag57(tags As solvodexDictionary) As Boolean
        Dim IsAppliedScheme As Boolean = tags.TryGetValue("9F39") = "91"
        Dim SchemeDataFailure = tags.TryGetValue("57").EndsWith("0000000000F")
        Dim ContainsTrack2Equivalent As Boolean = tags.ContainsKey(MyAlternativeTrack2DataTagName)

        If IsAppliedScheme AndAlso SchemeDataFailure Then

            Return ContainsTrack2Equivalent

        End If

        Return False

    End Function
    ''' <summary>
    ''' Takes the segment after the last ';'. If the whole string contains '=', it takes the text
    ''' after that segment's last '='; otherwise it takes the text after the last '^'. Three
    ''' characters from position 5 of that text are then returned. For example, "…;1234=2512101?"
    ''' yields "2512101?" before the xMid call.
    ''' </summary>
    Private Function GetServiceCode(magstripe As String) As String
        If magstripe.Contains("=") Then
            Return magstripe.Split(";"c).LastOrDefault().Split("="c).LastOrDefault().xMid(5, 3)
        End If
        Return magstripe.Split(";"c).LastOrDefault().Split("^"c).LastOrDefault().xMid(5, 3)
    End Function
    Friend Sub ProcessStoredAccount()
        Try
            Logger.Log("Enter")

            ' In this file MyStoredAccount is assigned only by GetStoredAccount, so that call has
            ' to run first for this to send the current request's account.
            Process(MyStoredAccount.ToSecureString)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub


#End Region

End Class
End Namespace
