Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports PaymentEngine.xTransaction
Imports ralroRex
Imports ralroRex.Forms
Imports ralroRex.xGateway

Namespace PaymentEngine
''' <summary>
''' Request handling entry points. ProcessRequest runs PrepareRequest and then ExecuteRequest.
''' ExecuteRequest asks UseProcessFunction which path to take: HandleRequestExecution, which does
''' the work in this module, or request.ProcessOutOfScope.
''' </summary>
Public Module PaymentEngineExt
    ''' <summary>
    ''' Both branches end in the same lock file name, so only its folder depends on the platform.
    ''' Unix and macOS use a "paymentengine" folder under the application data folder, and every
    ''' other platform uses the temp path.
    ''' </summary>
    Public Function GetLockFileName() As String
        Const fileName As String = "paymentengineext.lock"

        Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix, PlatformID.MacOSX
                Dim homeDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "paymentengine")
                ' CreateDirectory does nothing when the folder already exists, so each call
                ' returns the same path without failing.
                Directory.CreateDirectory(homeDirectory)
                Return Path.Combine(homeDirectory, fileName)
            Case Else
                Return Path.Combine(Path.GetTempPath(), fileName)
        End Select
    End Function

    ''' <summary>
    ''' The response dictionary is copied with ToCopy(True) before it is serialized, and each format
    ''' then serializes that copy. KVP uses the dictionary's ToString, and XML uses "Response" as
    ''' the root element name.
    ''' </summary>
    Friend Function FormattedResponse(response As xTransaction.Response, responseFormat As EnumResponseFormats) As String
        Dim xResponse = response.ToDictionary.ToCopy(True)

        Select Case responseFormat
            Case EnumResponseFormats.KVP : Return xResponse.ToString
            Case EnumResponseFormats.XML : Return xResponse.ToXML("Response").ToString
            Case EnumResponseFormats.JSON : Return xResponse.ToJSON
            ' Only reached by an enum value outside the three named members. For example, a
            ' numeric string that ResponseFormat parsed into an undefined value ends up here.
            Case Else : Throw New InvalidValueException("Invalid or Missing: xResponseFormat")
        End Select
    End Function
    ''' <summary>
    ''' The request's xResponseFormat wins, and defaultResponseFormat is used only when the request
    ''' value is empty. When both are empty it throws MissingRequiredValueException. For example, a
    ''' request value of "" with a default of "xml" parses to XML.
    ''' </summary>
    Public Function ResponseFormat(request As Request, defaultResponseFormat As String) As EnumResponseFormats
        Try
            Logger.Log("Enter", "ResponseFormat")

            Dim formatValue As String = request.TryGetValue("xResponseFormat")
            ' VB's = treats a Nothing string as equal to "", so a missing key and an empty value
            ' are both handled as absent here.
            If defaultResponseFormat = "" AndAlso formatValue = "" Then Throw New MissingRequiredValueException("Required: xResponseFormat")
            If formatValue = "" Then formatValue = defaultResponseFormat

            Dim outResponseFormat As EnumResponseFormats
            ' Passing True makes the parse case-insensitive, so "json" and "JSON" both match.
            ' Enum.TryParse also accepts numeric strings, so "1" becomes JSON through the enum's
            ' declared order.
            If Not System.Enum.TryParse(formatValue, True, outResponseFormat) Then Throw New InvalidValueException("Invalid: xResponseFormat")

            Return outResponseFormat
        Catch ex As Exception
            ' The logging call returns an exception, and that exception is thrown, so callers
            ' still receive the failure.
            Throw Logger.LogException_LogOnly(ex, "ResponseFormat")
        Finally
            Logger.Log("Exit", "ResponseFormat")
        End Try
    End Function

    ''' <summary>
    ''' PrepareRequest must run before ExecuteRequest because it fills Settings, clears
    ''' AdditionalParameters and unpacks UpdateItems data, and ExecuteRequest reads that state.
    ''' Exceptions from either step are logged and returned as an error Response instead of being
    ''' thrown.
    ''' </summary>
    Public Function ProcessRequest(request As Request, defaultSettings As Request) As xTransaction.Response
        Try
            Logger.Log("Enter", "ProcessRequest")

            PrepareRequest(request, defaultSettings)
            Return ExecuteRequest(request)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ProcessRequest")
            Return New xTransaction.Response(ex)
        Finally
            Logger.Log("Exit", "ProcessRequest")
        End Try
    End Function

    ''' <summary>
    ''' Returns the key that identifies the device connection. The COM port comes first, then the IP
    ''' address, then "default". With no COM port or IP but a serial number, it shows a wait dialog
    ''' and resolves the serial number to an IP. With none of the three, it falls back to the COM
    ''' port and IP from Settings.
    ''' </summary>
    Public Function ConnectionId(request As Request) As String
        Dim waitForm As FrmWait = Nothing

        Try
            Logger.Log("Enter", "ConnectionId")

            'Start Resolving Serial Number
            Dim deviceComPort = request.TryGetValue("xDeviceComPort")
            Dim deviceIPAddress = request.TryGetValue("xDeviceIPAddress")
            Dim deviceSerialNumber = request.TryGetValue("xDeviceSerialNumber")

            If {deviceComPort, deviceIPAddress}.All(AddressOf String.IsNullOrEmpty) Then
                If String.IsNullOrEmpty(deviceSerialNumber) = False Then
                    waitForm = New FrmWait("Payment Engine", "Searching For Device" & vbNewLine &
                                       " This may take a while")
                    ' ShowDialog runs on a thread-pool task so this thread can keep resolving the
                    ' serial number while the dialog is up. The spin wait ends once the form has a
                    ' handle or the dialog has already returned, so the Finally block can marshal
                    ' to the form's thread.
                    Dim showTask = Task.Run(AddressOf waitForm.ShowDialog)
                    Threading.SpinWait.SpinUntil(Function() waitForm.IsHandleCreated OrElse showTask.IsCompleted)

                    Dim deviceName As String = request.TryGetValue("xDeviceName")
                    deviceName = Nz(deviceName, request.Settings.Device_Name)

                    Dim deviceIPPort As String = request.TryGetValue("xDeviceIPPort")
                    deviceIPPort = Nz(deviceIPPort, request.Settings.Device_IP_Port)

                    Dim dApp As New DeviceFunctions
                    ' The device name and IP port come from the request when given, otherwise from
                    ' Settings. They are set together with the serial number before
                    ' ResolveSerialNumberToIp is called.
                    dApp.DeviceSetSerialNumber(deviceName, deviceSerialNumber, deviceIPPort)
                    deviceIPAddress = dApp.ResolveSerialNumberToIp
                    ' The resolved address is stored under the same key a caller would use to
                    ' supply an IP directly.
                    request.AdditionalParameters.Add("xDeviceIPAddress", deviceIPAddress)
                Else
                    deviceComPort = request.Settings.Device_COM_Port
                    deviceIPAddress = request.Settings.Device_IP_Address
                End If
            End If

            'Return Value
            Return Nz(Nz(deviceComPort, deviceIPAddress), "default")
        Catch ex As Exception
            ' Unlike most methods here, this one uses LogException rather than
            ' LogException_LogOnly, and the bare Throw keeps the original stack trace.
            Logger.LogException(ex, "ConnectionId")
            Throw
        Finally
            ' The form lives on the task's thread, so it is disposed through Invoke, which also
            ' closes the dialog and lets showTask finish. Nothing is disposed if the form never
            ' got a handle.
            If waitForm IsNot Nothing AndAlso waitForm.IsHandleCreated Then waitForm.Invoke(Sub() waitForm.Dispose())
            Logger.Log("Exit", "ConnectionId")
        End Try
    End Function

    ''' <summary>
    ''' Merges request keys into Settings and the request's own flags. Each line passes the request
    ''' key first and the property's current value second, so a missing key leaves the current value
    ''' in place. It then applies gateway identity from defaultSettings and unpacks UpdateItems
    ''' data. Errors are logged and rethrown to ProcessRequest.
    ''' </summary>
    Public Sub PrepareRequest(request As Request, defaultSettings As Request)
        Try
            Logger.Log("Enter", "PrepareRequest")

            With request
                'Set Request Properties
                .Settings.Device_Name = Nz(.TryGetValue("xDeviceName"), .Settings.Device_Name)
                ' An explicit xDeviceComPort always wins. Without one, the stored COM port is kept
                ' only when both the serial number and the IP are empty, and is otherwise blanked.
                ' For example, a request carrying only xDeviceIPAddress sets the COM port to "",
                ' so an IP connection is not shadowed by a saved port.
                .Settings.Device_COM_Port = Nz(.TryGetValue("xDeviceComPort"), If({.TryGetValue("xDeviceSerialNumber"), .TryGetValue("xDeviceIPAddress")}.All(AddressOf solvodexExtensions.IsNullOrEmpty), .Settings.Device_COM_Port, ""))
                .Settings.Device_COM_Baud = Nz(.TryGetValue("xDeviceComBaud"), .Settings.Device_COM_Baud)
                .Settings.Device_COM_Parity = Nz(.TryGetValue("xDeviceComParity"), .Settings.Device_COM_Parity)
                .Settings.Device_COM_DataBits = Nz(.TryGetValue("xDeviceComDataBits"), .Settings.Device_COM_DataBits)
                .Settings.Device_IP_Address = Nz(.TryGetValue("xDeviceIPAddress"), .Settings.Device_IP_Address)
                .Settings.Device_IP_Port = Nz(.TryGetValue("xDeviceIPPort"), .Settings.Device_IP_Port)
                .Settings.Device_SerialNumber = Nz(.TryGetValue("xDeviceSerialNumber"), .Settings.Device_SerialNumber)
                .Settings.Device_Timeout = NzInt(.TryGetValue("xDeviceTimeout"), .Settings.Device_Timeout)

                ' Each Boolean falls back to the flag's current value rendered as text ("True" or
                ' "False"). NzBool's final default of False applies when neither yields a value.
                .ExitFormOnDeviceError = NzBool(Nz(.TryGetValue("xExitFormOnDeviceError"), .ExitFormOnDeviceError.ToString), False)
                .EnableSilentMode = NzBool(Nz(.TryGetValue("xEnableSilentMode"), .EnableSilentMode.ToString), False)
                .EnableWelcomeScreen = NzBool(Nz(.TryGetValue("xEnableWelcomeScreen"), .EnableWelcomeScreen.ToString), False)
                .EnableKeyedEntry = NzBool(Nz(.TryGetValue("xEnableKeyedEntry"), .EnableKeyedEntry.ToString), False)
                .EnableStoredAccount = NzBool(Nz(.TryGetValue("xEnableStoredAccount"), .EnableStoredAccount.ToString), False)
                .StoredAccount_Message = Nz(.TryGetValue("xStoredAccountMessage"), .StoredAccount_Message)
                .ShowMenu_Debit = NzBool(Nz(.TryGetValue("xShowMenuDebit"), .ShowMenu_Debit.ToString), False)
                .EnableAmountConfirmationPrompt = NzBool(Nz(.TryGetValue("xEnableAmountConfirmationPrompt"), .EnableAmountConfirmationPrompt.ToString), False)
                .EnableServiceFee = NzBool(Nz(.TryGetValue("xEnableServiceFee"), .EnableServiceFee.ToString), False)
                .EnableConvenienceFee = NzBool(Nz(.TryGetValue("xEnableConvenienceFee"), .EnableConvenienceFee.ToString), False)
                .EnableTipPrompt = NzBool(Nz(.TryGetValue("xEnableTipPrompt"), .EnableTipPrompt.ToString), False)
                ' These three keys are read without the "x" prefix that the other request keys
                ' carry.
                .Form_Height = NzInt(.TryGetValue("Form_Height"), .Form_Height)
                .Form_Width = NzInt(.TryGetValue("Form_Width"), .Form_Width)
                .Form_Timeout = NzInt(.TryGetValue("Form_Timeout"), .Form_Timeout)

                .ResponseViaSocket = NzBool(Nz(.TryGetValue("xResponseViaSocket"), .ResponseViaSocket.ToString), False)
                .Settings.HideAdditionalinfo = NzBool(Nz(.TryGetValue("HideAdditionalInfo"), .HideAdditionalInfo.ToString), False)

                .RequireAVS = NzBool(Nz(.TryGetValue("xRequireAVS"), .RequireAVS.ToString), False)
                .RequireCVV = NzBool(Nz(.TryGetValue("xRequireCVV"), .RequireCVV.ToString), False)
                ' These request keys are named differently from the properties they set:
                ' xEnableDeviceSwipe feeds EnableDeviceInsertSwipeTap, xRequirePin feeds
                ' EnableDevicePin, and xRequireSignature feeds EnableDeviceSignature.
                .EnableDeviceInsertSwipeTap = NzBool(Nz(.TryGetValue("xEnableDeviceSwipe"), .EnableDeviceInsertSwipeTap.ToString), False)
                .EnableDevicePin = NzBool(Nz(.TryGetValue("xRequirePin"), .EnableDevicePin.ToString), False)
                .EnableDeviceSignature = NzBool(Nz(.TryGetValue("xRequireSignature"), .EnableDeviceSignature.ToString), False)

                .ExitFormIfApproved = NzBool(Nz(.TryGetValue("xExitFormIfApproved"), .ExitFormIfApproved.ToString), False)
                .ExitFormIfNotApproved = NzBool(Nz(.TryGetValue("xExitFormIfNotApproved"), .ExitFormIfNotApproved.ToString), False)

                ' Always forced to True, whatever the request says.
                .KeepTopMost = True

                'Set Gateway Properties
                .AdditionalParameters.Clear()

                ' When defaultSettings is given, its key, version and software identity replace
                ' whatever the request carried. When it is Nothing, the request's own values stay.
                If defaultSettings IsNot Nothing Then
                    .xKey = defaultSettings.xKey
                    .xVersion = defaultSettings.xVersion
                    .xSoftwareName = defaultSettings.xSoftwareName
                    .xSoftwareVersion = defaultSettings.xSoftwareVersion
                End If

                ' The items are loaded from xData using xSerializationType, and then both are
                ' cleared so later steps no longer see the raw payload.
                If .xCommandType = EnumCommandType.UpdateItems Then
                    .UpdateItems(.xSerializationType, .xData)
                    .xData = Nothing
                    .xSerializationType = Nothing
                End If
            End With
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "PrepareRequest")
            Throw
        Finally
            Logger.Log("Exit", "PrepareRequest")
        End Try
    End Sub

    Private Function ExecuteRequest(request As Request) As xTransaction.Response
        Try
            Logger.Log("Enter", "ExecuteRequest")

            ' tempStore defaults to False when the key is absent or empty, and UseProcessFunction
            ' uses it only for UpdateItems.
            Dim tempStore = NzBool(request.AdditionalParameters.TryGetValue("UsingEbtwBalance"), False)
            Dim result As New xTransaction.Response

            If UseProcessFunction(request, tempStore) = True Then
                result = HandleRequestExecution(request)
            Else
                ' If the shared status socket server is listening, its two listeners are attached
                ' to Settings before ProcessOutOfScope runs, so device and transaction status go
                ' through that socket.
                Dim socketHandle As Bbpos.TransactionStatusSocketServer = Bbpos.TransactionStatusSocketServer.Instance
                If socketHandle.IsSocketListening Then
                    request.Settings.Listener_DeviceStatus = AddressOf socketHandle.DeviceStatusListener
                    request.Settings.Listener_TransactionStatus = AddressOf socketHandle.TransactionStatusListener
                End If
                ' This clears only the local reference; the shared Instance is unaffected.
                socketHandle = Nothing

                result = request.ProcessOutOfScope()
            End If

            Return result
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ExecuteRequest")
            Return New xTransaction.Response(ex)
        Finally
            Logger.Log("Exit", "ExecuteRequest")
        End Try
    End Function
    ''' <summary>
    ''' Device commands are run directly on the request, and "Success" is set only after the device
    ''' call returns. An exception skips that and reaches ExecuteRequest's catch, which turns it
    ''' into an error response. Optional message, path and form keys default to "". Every other
    ''' command goes to request.Process and its result is wrapped in a new Response.
    ''' </summary>
    Private Function HandleRequestExecution(request As Request) As xTransaction.Response
        Dim result As New xTransaction.Response
        Dim xSignaturePath As String = Nz(request.TryGetValue("xSignaturePath"), "")
        Dim xSignatureMessage As String = Nz(request.TryGetValue("xSignatureMessage"), "")
        Dim xConfirmationMessage1 As String = Nz(request.TryGetValue("xConfirmationMessage1"), "")
        Dim xConfirmationMessage2 As String = Nz(request.TryGetValue("xConfirmationMessage2"), "")
        Dim xFormName As String = Nz(request.TryGetValue("xFormName"), "")
        Dim xFormPath As String = Nz(request.TryGetValue("xFormPath"), "")

        Select Case request.xCommandType
            Case EnumCommandType.Device_ShowWelcomeScreen
                request.Device_ShowWelcomeScreen()
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_SendData
                ' DeviceDataToBytes throws when xDeviceData or xDeviceDataType is empty, so
                ' sending requires both.
                request.Device_Send(DeviceDataToBytes(request))
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_GetData
                Dim bytes = request.Device_GetData(DeviceDataToBytes(request))
                result.xDeviceData = DeviceBytesToDataType(bytes, request.xDeviceDataType)
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_GetNoWait
                ' Passes an empty byte array, so the device is read without any outgoing data.
                Dim bytes = request.Device_GetData(New Byte() {})
                result.xDeviceData = DeviceBytesToDataType(bytes, request.xDeviceDataType)
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_GetSignature
                Dim signature As String

                ' xDeviceData takes precedence over xSignaturePath as the save destination. For
                ' example, an empty xDeviceData with an xSignaturePath of "sig.png" saves to
                ' "sig.png".
                If request.xDeviceData <> "" OrElse xSignaturePath <> "" Then
                    signature = request.GetSignatureAndSaveToFile(Nz(request.xDeviceData, xSignaturePath), True, xSignatureMessage)
                Else
                    signature = request.GetSignature(xSignatureMessage)
                End If

                result.xDeviceData = signature
                ' A result shorter than three characters is reported as an error, but it is still
                ' returned in xDeviceData.
                If signature.Length < 3 Then
                    result.xStatus_Set("Error")
                    result.xError = "Empty or Invalid Signature"
                Else
                    result.xStatus_Set("Success")
                End If

            Case EnumCommandType.Device_GetSignatureData
                ' The device returns a hex string, which is turned into bytes and then re-encoded
                ' in the caller's xDeviceDataType. The screenshot case below works the same way.
                Dim bytes = HexToBytes(request.Device_GetSignatureData)
                result.xDeviceData = DeviceBytesToDataType(bytes, request.xDeviceDataType)
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_ShowItems
                ' Items are loaded from xData before they are shown. PrepareRequest clears xData
                ' only for UpdateItems, so it is still present for this command.
                request.UpdateItems(request.xSerializationType, request.xData)
                request.Device_ShowItems()
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_GetScreenshot
                Dim bytes = HexToBytes(request.Device_GetScreenShot)
                result.xDeviceData = DeviceBytesToDataType(bytes, request.xDeviceDataType)
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_Download
                request.Device_Download(xFormPath, xFormName)
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_Initialize
                request.Device_ForceInitialize()
                result.xStatus_Set("Success")

            Case EnumCommandType.Device_PromptForConfirmation
                Dim xStatus = request.Device_PromptForConfirmation(xConfirmationMessage1, xConfirmationMessage2)
                result.xDeviceData = xStatus
                result.xStatus_Set("Success")

            Case Else
                result = New xTransaction.Response(request.Process("", 45000))
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Turns the caller's xDeviceData into bytes according to xDeviceDataType, and both values are
    ''' required. The type is lowered, and Option Compare Text also makes the Select
    ''' case-insensitive, so "Hex" matches "hex". Any type other than string, base64 or hex throws.
    ''' </summary>
    Private Function DeviceDataToBytes(request As Request) As Byte()
        Try
            If request.xDeviceData = "" Then Throw New MissingRequiredValueException("Required: xDeviceData")
            If request.xDeviceDataType = "" Then Throw New MissingRequiredValueException("Required: xDeviceDataType")

            Select Case request.xDeviceDataType.ToLower
                Case "string" : Return request.xDeviceData.ToBytes_UTF8
                Case "base64" : Return request.xDeviceData.Base64ToBytes
                Case "hex" : Return request.xDeviceData.HexToBytes
                Case Else : Throw New InvalidValueException("Invalid: xDeviceDataType")
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "DeviceDataToBytes")
        Finally
            Logger.Log("Exit", "DeviceDataToBytes")
        End Try
    End Function
    ''' <summary>
    ''' Reverse of DeviceDataToBytes, using the same three type names. The type is required, and any
    ''' other name throws InvalidValueException.
    ''' </summary>
    Private Function DeviceBytesToDataType(deviceBytes() As Byte, dataType As String) As String
        Try
            If dataType = "" Then Throw New MissingRequiredValueException("Required: xDeviceDataType")

            Select Case dataType.ToLower
                Case "base64" : Return deviceBytes.ToBase64String
                Case "hex" : Return deviceBytes.ToHex
                Case "string" : Return deviceBytes.GetString(Nothing)
                Case Else : Throw New InvalidValueException("Invalid: xDeviceDataType")
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "DeviceBytesToDataType")
        Finally
            Logger.Log("Exit", "DeviceBytesToDataType")
        End Try
    End Function

    ''' <summary>
    ''' True sends the request to HandleRequestExecution, and False sends it to ProcessOutOfScope.
    ''' For example, CC_Sale with only xCardNum and EnableStoredAccount set returns False and goes
    ''' out of scope. With xToken or xMagstripe present it returns True. The loyalty and voucher
    ''' group needs xDUKPT, LeadAuth is always False, and commands not listed are always True.
    ''' </summary>
    Private Function UseProcessFunction(request As Request, Optional tempStore As Boolean = False) As Boolean
        Try
            Logger.Log("Enter", "UseProcessFunction")

            Select Case request.xCommandType
                Case EnumCommandType.PaySimpleSale, EnumCommandType.CC_AuthOnly, EnumCommandType.PaySimpleAuth, EnumCommandType.PaySimpleBalanceInquiry, EnumCommandType.PaySimpleCredit, EnumCommandType.CC_Sale, EnumCommandType.CC_Refund, EnumCommandType.CC_Credit
                    If Not request.xToken = "" Then Return True
                    If Not request.xMagstripe = "" Then Return True
                    If Not request.xCardNum = "" AndAlso request.EnableStoredAccount = False Then Return True
                    Return False


                Case EnumCommandType.PontoOptimumCalculatePoints,
                EnumCommandType.PontoOptimumRedeemPoints,
                EnumCommandType.PontoVasPatientLoyaltyIssuance,
                EnumCommandType.PontoVasPoints,
                EnumCommandType.PontoVasRedeemerIssuance,
                EnumCommandType.PontoVasRefund,
                EnumCommandType.PontoVasRevoke,
                EnumCommandType.PontoVasVoucherRedemption,
                EnumCommandType.PontoVasVoucherRefund,
                EnumCommandType.PontoVasVoucherRevoke,
                EnumCommandType.GetManagementData
                    If Not request.xDUKPT = "" Then Return True
                    Return False


                Case EnumCommandType.UpdateItems
                    Return tempStore

                Case EnumCommandType.LeadAuth
                    Return False

                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "UseProcessFunction")
        Finally
            Logger.Log("Exit", "UseProcessFunction")
        End Try
    End Function


    ''' <summary>
    ''' Masks the value after every "xKey=" in the text, case-insensitively. The lookbehind keeps
    ''' "xKey=" out of the match, and the value stops at "&amp;" or whitespace. Each value becomes
    ''' its first four characters, a middle part, and its last four. Empty or Nothing input returns
    ''' "", and any error also returns "" instead of the input text.
    ''' </summary>
    Public Function MaskBelvilixKey(request As String) As String
        Try
            Logger.Log("Enter", "MaskBelvilixKey")
            If request.IsNullOrEmpty Then Return ""

            ' Static locals are created once on first use and then shared by every call.
            Static belvilixKeyRegex As New Regex("(?<=xKey=)([^&\s]+)", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            ' Because of the ^ and $ anchors, the middle part becomes "********" only when all of
            ' it is letters, digits, "_", "." or "-". Any other middle part is left as it is.
            Static removeExcessCharcters As New Regex("^[a-zA-Z0-9_.-]*$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)


            For Each keyMatch As Match In belvilixKeyRegex.Matches(request)
                Dim key As String = keyMatch.Value.Replace(" ", "")
                ' String.Replace changes every occurrence of the matched text anywhere in the
                ' string, not just at this match's position.
                request = request.Replace(keyMatch.Value, (xLeft(key, 4) & removeExcessCharcters.Replace(xMid(key, 7, key.Length - 4), "********") & xRight(key, 4)))
            Next

            Return request

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "MaskBelvilixKey")
            Return ""
        Finally
            Logger.Log("Exit", "MaskBelvilixKey")
        End Try
    End Function

    ''' <summary>
    ''' The members are implicitly numbered 0, 1 and 2 in this order, and ResponseFormat's TryParse
    ''' maps numeric strings by those numbers. Reordering the members therefore changes what "1"
    ''' selects.
    ''' </summary>
    Public Enum EnumResponseFormats
        KVP
        JSON
        XML
    End Enum

End Module
End Namespace
