Option Compare Text

Namespace PaymentEngine
''' <summary>
''' Identity and loading of an XPI device, its screens and the card, PIN and amount prompts every
''' XPI model has.
''' </summary>
Partial Class Device_XPI_Core

    ''' <summary>
    ''' Mx and Engage models run the form agent (X-commands, forms); Vx models do not.
    ''' </summary>
    Private ReadOnly Property IsFormAgentDevice As Boolean
        Get
            Return MyIsMx OrElse modDeviceNames.IsEngageDeviceName(Settings.Device_Name)
        End Get
    End Property

#Region "Identity and loading"
    ''' <summary>
    ''' Asks the device for its name and versions (S95) over the given link.
    ''' </summary>
    Private Function GetS95(comm As IComm) As EMVResponse_S95
        Return New EMVResponse_S95(comm.GetData("S95".ToBytes_UTF8), modDeviceNames.IsEngageDeviceName(Settings.Device_Name))
    End Function

    ''' <summary>
    ''' The device's serial number (S95), without its field padding.
    ''' </summary>
    Public Function Identifier() As String Implements IDevice_Validate.Identifier
        Return GetS95(PinPad(Settings)).SerialNumber.Trim
    End Function

    ''' <summary>
    ''' The version of the device's XPI application (S95).
    ''' </summary>
    Protected Friend Function XpiAppVersion() As String
        Return GetS95(PinPad(Settings)).AppVersion
    End Function

    ''' <summary>
    ''' Loads the device first when initialization is required, then checks that it is the device
    ''' the settings were loaded for (the last 8 characters of its serial number).
    ''' </summary>
    Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
        Try
            Logger.Log("Enter")
            If Settings.Internal.PE_Initialize = "Required" Then InitializeDevice()
            Settings.Validate_Identifier(16, SerialNumberTag(Identifier()), True, PinPad(Settings), Nothing)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' True when the device at ipAddress reports serialNumber (S95), over a link of its own.
    ''' </summary>
    Public Function VerifySerialNumber(serialNumber As String, ipAddress As String) As Boolean Implements IDeviceIpVerifySerialNumber.VerifySerialNumber
        Dim comm = GetPinPadConnectionDetails(Settings.ForIpAddress(ipAddress), MyIsMx)
        Try
            Return GetS95(comm).SerialNumber.Trim.xRight(serialNumber.Length) = serialNumber
        Finally
            TryCast(comm, xComm_Core)?.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records the device (serial number, model, XPI version), sets its variables and welcome
    ''' screen (form agent models), loads the EMV tables when EMV is on, and clears the request.
    ''' </summary>
    Private Sub InitializeDevice()
        Try
            Logger.Log("Enter")
            Dim internal = Settings.Internal
            Dim s95 = GetS95(PinPad(Settings))
            internal.xTag9F1E = SerialNumberTag(s95.SerialNumber)
            internal.Device_SerialNumber = s95.SerialNumber.Trim
            internal.Device_V_Name = Settings.Device_Name
            internal.Device_V_Key = Settings.Merchant_Key
            internal.Device_XpiAppVersionAtLeast5300 = MyIsMx AndAlso New XpiVersion(s95.AppVersion.Trim) >= New XpiVersion(53, 0, "a"c)
            Dim deviceType = GetDeviceType(internal)

            If IsFormAgentDevice Then
                SetDeviceVariables()
                DownloadWelcomeImages(s95.SerialNumber.Trim)
            End If
            If MyEnableEMV Then LoadEmvTables(deviceType)

            internal.PE_Initialize = ""
            internal.Save()
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Engage models take the AIDs and keys as INI files and their EMV flags (contactless, and
    ''' Interac in Canada) as D25; the others take the D-commands, sent again only when they
    ''' differ from the last load (their hash is kept on the device). Then the preferred AID list
    ''' and the PIN bypass flag are brought in line with the merchant.
    ''' </summary>
    Private Sub LoadEmvTables(deviceType As XPI_D.EnumXpi)
        Dim internal = Settings.Internal
        If XPI_D.IsEngage(deviceType) Then
            MxDld(XPI_INI.GetContactAidFile(internal.AID.Values.Where(Function(x) x.SupportsEMVContact), Settings).ToBytes_UTF8, "ContactAIDs.INI", True, 30000, True)
            If XPI_D.IsContactless(deviceType) Then MxDld(XPI_INI.GetContactLessAidFile(internal.AID.Values.Where(Function(x) x.SupportsEMVContactless), Settings).ToBytes_UTF8, "ContactlessAIDs.INI", True, 30000, True)
            MxDld(XPI_INI.GenerateCapkFile(internal.CAPK).ToBytes_UTF8, "CAPK.INI", True, 30000, True)
            Run(XPI_D.D25_SetOptionalEMVFlags_CAM(True, XPI_D.IsContactless(deviceType), True, True, 2, True, 2, 2, 2, IsEngageCanada(Settings)))
        Else
            Dim commands = New Device_XPI_Initialize(internal).EMV_Initialize_FD(deviceType)
            Dim commandHash = MD5(commands.ToJoin(""))
            If ShouldRunDCommands(commandHash) Then
                For Each thisCommand In commands
                    Run(thisCommand)
                Next
                SetVar(DCommandsVarName, commandHash)
            End If
        End If

        If ShouldLoadCommonPreferredAIDsList(deviceType, internal) Then
            LoadCommonPreferredAIDsList()
        ElseIf ShouldLoadEmptyPreferredAIDsList(deviceType, internal) Then
            MxDld(New Byte() {}, "PreferredAIDs.INI", True, 30000, True)
            SetVar(CommonDebitPreferredVarName, "0")
        End If

        If ShouldLoadOnlinePin(deviceType, internal) Then
            EMV_Initialize_FD_PreInsert(internal, internal.PE_CVM, Nothing)
            SetVar(PinBypassVarName, If(internal.Merchant_SupportsPinBypass, "1", "0"))
        End If
    End Sub

    ''' <summary>
    ''' Puts the welcome image (and on Engage models the header image) on the device, from the
    ''' content server or the built-in logo.
    ''' </summary>
    Private Sub DownloadWelcomeImages(deviceNumber As String)
        Dim cdn As New xCDN.CdnClient(xGateway.eHost.CDN, Nothing)
        Dim isEngage = modDeviceNames.IsEngageDeviceName(Settings.Device_Name)
        MxDld(GetWelcomeImage(Settings, deviceNumber, cdn), If(Settings.Internal.Device_Welcome_Image_IsAnimated, "welcome.eet", "welcome.png"), isEngage, Settings.Device_Timeout, False)
        If isEngage Then MxDld(GetWelcomeHeaderImage(Settings, cdn), "welcome_header.png", True, Settings.Device_Timeout, False)
    End Sub
#End Region

#Region "Screens"
    ''' <summary>
    ''' Form agent models show their welcome form; Vx models their idle screen (S00).
    ''' </summary>
    Public Sub ShowWelcomeScreen() Implements IDevice_Welcome.ShowWelcomeScreen
        If IsFormAgentDevice Then
            Dim FormAgent As New FormAgentClient(Me)
            FormAgent.InitForm(GetWelcomeFormName(), False)
            FormAgent.ShowForm()
        Else
            Send(S00(0, 0).HexToBytes)
        End If
    End Sub

    ''' <summary>
    ''' Mx models draw the lines as text on a cleared screen, in the model's own text area where
    ''' GetDefaultDisplayTextOptions has one and over the whole screen otherwise; the others show
    ''' them with S14.
    ''' </summary>
    Public Sub ShowMessage(Line1 As String, Optional Line2 As String = "", Optional Line3 As String = "", Optional Line4 As String = "") Implements IDevice_ShowMessage.ShowMessage
        If MyIsMx Then
            Dim options As FormAgentClient.DisplayTextOptions
            Try
                options = GetDefaultDisplayTextOptions(Settings.Device_Name)
            Catch ex As Exception
                options = New FormAgentClient.DisplayTextOptions With {.OptionFlags = FormAgentClient.DisplayTextOptionFlags.Visible Or FormAgentClient.DisplayTextOptionFlags.StripLeadingBlanks Or FormAgentClient.DisplayTextOptionFlags.WrapText}
                DeviceSize(options, False)
            End Try
            Dim FormAgent As New FormAgentClient(Me)
            FormAgent.ClearScreen()
            FormAgent.DisplayText({Line1, Line2, Line3, Line4}.Where(Function(x) x <> "").ToJoin(vbLf), options)
        Else
            Send(S14(Line1, Line2, Line3, Line4).HexToBytes)
        End If
    End Sub
#End Region

#Region "Card entry"
    ''' <summary>
    ''' Waits for a swipe and returns the card data as a dictionary string.
    ''' </summary>
    Public Function Swipe(WorkerBee As BackgroundWorker, Amount As Decimal) As String Implements IDevice_Swipe.Swipe
        Return Swipe(WorkerBee, Nothing, Amount, True).ToDictionary(solvodexDictionary.EnumListTypes.Fields).ToCopy(True).ToString
    End Function

    ''' <summary>
    ''' S16, swipe only, 90 seconds; the idle screen follows when displayIdleScreen is set.
    ''' </summary>
    Private Function Swipe(workerBee As BackgroundWorker, request As xTransaction.Request, amount As Decimal, displayIdleScreen As Boolean) As S16Response
        workerBee.Verify
        Return ReadCard(S16SwipeOnly(90, True, displayIdleScreen))
    End Function

    ''' <summary>
    ''' The customer keys the card number, expiry and (when the request requires it) the CVV.
    ''' </summary>
    Public Function KeyedEntry(request As xTransaction.Request) As String Implements IDeviceKeyed.KeyedEntry
        Return ReadCard(S16Legacy(request.RequireCVV, 90, True)).ToDictionary(solvodexDictionary.EnumListTypes.Fields).ToCopy(True).ToString
    End Function

    ''' <summary>
    ''' Sends an S16 card read and returns its reply; any status but "00" throws.
    ''' </summary>
    Private Function ReadCard(s16 As String) As S16Response
        Dim reply As New S16Response(GetReply(s16.HexToBytes, Settings.Device_Timeout))
        If reply.ResponseCode <> "00" Then Throw New Exception($"Command: S16, Error Code: {reply.ResponseCode}")
        Return reply
    End Function
#End Region

#Region "Post-transaction prompts (S23)"
    ''' <summary>
    ''' Shows one S23 prompt and returns what the customer entered (field 8), or "" on cancel or
    ''' skip (04, as the tip prompt reads it). Timeouts and errors throw.
    ''' </summary>
    Private Function PromptS23(amount As Decimal, promptOption As PromptIndexArray, accountNumber As String) As String
        Dim fields = GetReply(S23(amount, promptOption, accountNumber).ToBytes_UTF8, Settings.Device_Timeout).ToChrW.Split(xControlCodes.FS)
        Select Case fields(0).xMid(4, 2)
            Case "00" : Return fields.ElementAtOrDefault(8)
            Case "02" : Throw New TimeoutException("Timed out")
            Case "03", "04" : Return ""
            Case Else : Throw New Exception($"Command: S23, Error Code: {fields(0).xMid(4, 2)}")
        End Select
    End Function

    ''' <summary>
    ''' Online PIN for the card, returned as the PIN block and KSN; "" when the customer cancels or
    ''' the prompt times out.
    ''' </summary>
    Public Function Pin(workerBee As BackgroundWorker, amount As Decimal, cardNumber As String, isCardNumberEncrypted As Boolean, command As String) As String Implements IDevice_Pin.Pin
        workerBee.Verify
        Dim pinData As String
        Try
            pinData = PromptS23(amount, PromptIndexArray.EnterOnlinePIN, cardNumber)
        Catch ex As TimeoutException
            pinData = ""
        End Try
        ' A cancel or timeout gives no PIN block, which the engine takes as a failed PIN entry.
        If pinData = "" Then Return ""
        Return xSerial.ParsePin(pinData)
    End Function

    ''' <summary>
    ''' The cashback the customer enters (sent in cents); 0 on cancel.
    ''' </summary>
    Public Function PromptForCashback(Amount As Decimal, CardNumber As String) As Decimal Implements IDevice_Cashback.PromptForCashback
        Return NzDec(PromptS23(Amount, PromptIndexArray.Cashback, CardNumber), 0D) / 100D
    End Function

    ''' <summary>
    ''' The tip the customer enters; -1 when the customer skips (the option list then shows
    ''' itself again).
    ''' </summary>
    Public Function PromptForTip(Amount As Decimal) As Decimal Implements IDevice_TipPrompt.PromptForTip
        Return DeviceTipMultiOption.PromptForTipEnhanced(Settings, Amount, "")
    End Function

    ''' <summary>
    ''' The account the customer selects; "" on cancel.
    ''' </summary>
    Protected Friend Function AccountType(amount As Decimal) As String
        Return PromptS23(amount, PromptIndexArray.SelectAccount, "")
    End Function
#End Region

End Class
End Namespace
