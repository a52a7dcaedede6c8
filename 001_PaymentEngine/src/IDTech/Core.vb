Option Compare Text

Imports System.ComponentModel
Imports System.Threading
Imports IDTechSDK
Imports ralroRex
Imports PaymentEngine.modPaymentEngine

Namespace PaymentEngine.IDTech
    Partial Friend Class Core
        Implements IDevice
        Implements IDevice_Serial
        Implements IDevice_EMV
        Implements IDevice_Swipe
        Implements IDevice_Cancel
        Implements IDevice_Welcome
        Implements IDevice_CloseConnection
        Implements IDevice_Validate
        Implements IDevice_ShowMessage
        Implements IDevice_Signature

        ''' <summary>
        ''' callbackException, callbackRequest and waitHandle carry state between a device callback
        ''' and the waiting caller. The AutoResetEvent starts unsignaled, so a wait blocks until
        ''' Set; each Set releases one waiter and then resets itself.
        ''' </summary>
        Protected callbackException As Exception
        Protected callbackRequest As xTransaction.Request
        Protected ReadOnly waitHandle As AutoResetEvent = New AutoResetEvent(False)

        Private _MySettings As modPaymentEngine.PaymentEngineSettings

        Private Property Settings As modPaymentEngine.PaymentEngineSettings Implements IDevice.Settings
            Get
                Return _MySettings
            End Get
            Set(value As modPaymentEngine.PaymentEngineSettings)
                _MySettings = value
            End Set
        End Property

        ''' <summary>
        ''' Under Option Compare Text this Select Case is case-insensitive, so "5a33" matches too.
        ''' Only that code sets 9F27 to "80" and 9B to "E800". Any other code gives 9F27 "00" and
        ''' leaves 9B unset.
        ''' </summary>
        Friend Function HostResponse_2GAC(Tag8A As String,
                                          Tag91 As String,
                                          HostDecision As ralroRex.xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC Implements IDevice_EMV.HostResponse_2GAC
            Dim OutDat As New modPaymentEngine.HostResponse_2GAC

            Select Case Tag8A
                Case "5A33"
                    OutDat.xTag9F27 = "80"
                    OutDat.xTag9B = "E800"
                Case Else
                    OutDat.xTag9F27 = "00"
            End Select

            Return OutDat
        End Function

        Public Sub HostResponse_IssuerScript(ScriptTagName As String,
                                             ScriptTagData As String) Implements IDevice_EMV.HostResponse_IssuerScript
            ' do nothing
        End Sub

        Public Sub HostResponse_ChangeAuthAmount(authAmount As Decimal) Implements IDevice_EMV.HostResponse_ChangeAuthAmount

            'Do Nothing 

        End Sub

        ''' <summary>
        ''' Errors are logged and not rethrown, so closing never fails the caller.
        ''' </summary>
        Public Sub CloseConnection() Implements IDevice_CloseConnection.CloseConnection

            Try
                Logger.Log("Enter", MethodName_Caller)
                IDT_Device.stopUSBMonitoring()
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try

        End Sub

        ''' <summary>
        ''' Tags must be an even-length hex string because Tools.StringToByteArray parses digit
        ''' pairs. Any return code outside the allowed set throws IDTechException. Errors are logged
        ''' and rethrown.
        ''' </summary>
        Friend Function StartTransaction(amount As Decimal,
                                         tags As String) As xTransaction.Request
            Try
                Return GetRequest(
                    Sub()
                        ExecuteWithRetry(3, 1000,
                            Sub() ValidateReturnCode(IDT_NEO2.SharedController.emv_startTransaction(
                                                                                                    (Tools.StringToByteArray(tags)),
                                                                                                    (Tools.StringToByteArray(tags)),
                                                                                                    5003,
                                                                                                    0,
                                                                                                    Nothing,
                                                                                                    "")))


                    End Sub)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' Runs start, which sets the reader going, and waits up to the device timeout for what
        ''' the reader hands back through OnTransactionData, or for a cancel. The wait handle and
        ''' the callback fields are cleared first, so a cancel left from before does not count.
        ''' </summary>
        Protected Function GetRequest(start As Action) As xTransaction.Request
            Try
                Logger.Log("Enter", MethodName_Caller)
                callbackException = Nothing
                callbackRequest = Nothing
                waitHandle.Reset()

                start()

                If Not waitHandle.WaitOne(Settings.Device_Timeout) Then Throw New TimeoutException("No response from the reader")
                If callbackException IsNot Nothing Then Throw callbackException
                Return callbackRequest
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' The reader takes the PIN in its own card read: this runs one for amount and returns the
        ''' PIN block and KSN it gives (the read's xDUKPT, see OnTransactionData).
        ''' </summary>
        Protected Function PinFromCardRead(workerBee As BackgroundWorker, amount As Decimal) As String
            Return Insert(workerBee, Nothing, amount, False, True).TryGetValue("xDUKPT")
        End Function

        ''' <summary>
        ''' The reader's card data: its tags become "xTag" + name (upper-case hex), with
        ''' xDeviceName, tag 57's track as xMagstripe and a PIN taken as xDUKPT, on callbackRequest;
        ''' a failure goes to callbackException. Either way the caller waiting in GetRequest is
        ''' released.
        ''' </summary>
        Protected Sub OnTransactionData(card As IDTTransactionData)
            Try
                Logger.Log("Enter", MethodName_Caller)
                Dim tags = Misc.ProcessCardData(card)
                If tags Is Nothing Then Throw New IDTechException("Card Data Could Not Be Read")

                Dim data As New solvodexDictionary("xDeviceName", Settings.Device_Name)
                For Each tag In tags
                    data("xTag" & tag.Key) = tag.Value.ToUpper
                Next
                ' An encrypted tag 57 comes with its masked copy (57_) and is no track.
                If data.TryGetValue("xTag57") <> "" AndAlso data.TryGetValue("xTag57_") = "" Then data("xMagstripe") = solvodexParse.solvodexParse.xTag57ToMagstripe(data.TryGetValue("xTag57"))
                ' A PIN the reader took in this read is the PIN block and KSN, as PinCvm joins them.
                If data.TryGetValue("xTag99") <> "" Then data("xDUKPT") = data.TryGetValue("xTag99") & data.TryGetValue("xTagDFEE51")
                ' A swipe after the chip failed (the reader's IDTechFallback mark) goes with entry
                ' mode 80, as the XPI fallback swipe does.
                If data.TryGetValue("xTagIDTechFallback") = "1" Then data("xPOSEntryMode") = "80"
                callbackRequest = data.ToClass(New xTransaction.Request)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                callbackException = ex
            Finally
                waitHandle.Set()
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Sub

        ''' <summary>
        ''' Connects to the reader (USB first, then the COM port); what it reports comes to
        ''' OnDeviceMessage.
        ''' </summary>
        Public Sub InstantiateSerial() Implements IDevice_Serial.InstantiateSerial
            Misc.Connect(Settings)
            IDT_Device.setCallback(AddressOf OnDeviceMessage)
        End Sub

        ''' <summary>
        ''' The reader's card data goes to OnTransactionData; a transaction that failed releases
        ''' the waiting caller with its return code.
        ''' </summary>
        Private Sub OnDeviceMessage(type As IDT_DEVICE_Types,
                                    state As DeviceState,
                                    data As Byte(),
                                    cardData As IDTTransactionData,
                                    emvCallback As EMV_Callback,
                                    transactionResultCode As RETURN_CODE)
            Select Case state
                Case DeviceState.TransactionData
                    OnTransactionData(cardData)
                Case DeviceState.TransactionFailed
                    callbackException = New IDTechException("Device Transaction Error", transactionResultCode)
                    waitHandle.Set()
            End Select
        End Sub

        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            Return Misc.GetSerialNumber()
        End Function

        ''' <summary>
        ''' The reader connected must be the model the settings name.
        ''' </summary>
        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            Dim deviceName = Misc.GetDeviceName()
            If deviceName <> Settings.Device_Name Then Throw New DeviceException($"Device Mismatch: {deviceName}")
        End Sub

        ''' <summary>
        ''' Starts an EMV transaction for amount (12 digits, in cents) and returns the card data
        ''' the reader gives back.
        ''' </summary>
        Public Function Insert(WorkerBee As BackgroundWorker,
                               Request As xTransaction.Request,
                               Amount As Decimal,
                               IsNegativeAmount As Boolean,
                               IsDebit As Boolean) As solvodexDictionary Implements IDevice_EMV.Insert
            Dim card = StartTransaction(Amount, NzLng(Math.Abs(Amount) * 100, 0).ToString("000000000000"))
            If card Is Nothing Then Throw New MissingRequiredValueException("No response received")
            Return card.ToDictionary.ToCopy(True)
        End Function

        ''' <summary>
        ''' The reader takes swipes in the same transaction as chip and tap, so this is Insert's
        ''' result as a dictionary string.
        ''' </summary>
        Public Function Swipe(WorkerBee As BackgroundWorker, Amount As Decimal) As String Implements IDevice_Swipe.Swipe
            Return Insert(WorkerBee, Nothing, Amount, False, False).ToString
        End Function

        ''' <summary>
        ''' Gives the card the host's answer (HostResponse_EMV). Both of its steps go through
        ''' IDevice_EMV, so a reader class that implements them again (VP6825) is the one that runs
        ''' them.
        ''' </summary>
        Public Function HostResponse(Request As xTransaction.Request,
                                     ByRef Response As ralroRex.xGateway.Transaction.Response,
                                     HostDecision As ralroRex.xEMV.EnumHostDecision) As ralroRex.xEMV.EnumCryptogram Implements IDevice_EMV.HostResponse
            Return HostResponse_EMV(Me, Request, Response, HostDecision)
        End Function

        ''' <summary>
        ''' The reader asks for the card itself when its transaction ends; nothing is sent.
        ''' </summary>
        Public Sub RemoveCard(Optional Line1 As String = "", Optional Line2 As String = "", Optional ShowMessageIfCardRemoved As Boolean = False) Implements IDevice_EMV.RemoveCard
        End Sub

        ''' <summary>
        ''' Releases a caller waiting on the reader with the links' abort message, so the engine drops
        ''' the cancelled read as it drops a read another exchange took over, and not as a device error.
        ''' </summary>
        Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
            callbackException = New Exception_Info(MSG_Aborting_due_to_thread_ID)
            waitHandle.Set()
            Return True
        End Function

        ''' <summary>
        ''' The reader shows its own prompts; there is no text to send it.
        ''' </summary>
        Public Sub ShowWelcomeScreen() Implements IDevice_Welcome.ShowWelcomeScreen
        End Sub

        ''' <summary>
        ''' The reader shows its own prompts; there is no text to send it.
        ''' </summary>
        Public Sub ShowMessage(Line1 As String, Optional Line2 As String = "", Optional Line3 As String = "", Optional Line4 As String = "") Implements IDevice_ShowMessage.ShowMessage
        End Sub

        ''' <summary>
        ''' Always returns Nothing.
        ''' </summary>
        Public Function Signature(workerBee As BackgroundWorker,
                                  message As String,
                                  mySignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
            Signature = Nothing

        End Function

    End Class
End Namespace
