' Runs the load step of a payment request, checking and reshaping the incoming request before any
' later step uses it. PaymentEngineLoadAsync raises StartedLoad, moves EBT card data into CardData
' and wipes the card fields from MyRequest. It then enforces required fields and amount rules and
' optionally runs the tip prompt. Next it applies a convenience or service fee, with optional
' confirmation, and checks cashback limits. Finally it calls SetAmount and raises FinishedLoad.
' Option Compare Text makes the = and Select Case string comparisons here case-insensitive.
Option Compare Text

Imports System.Net.NetworkInformation
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports IdTechSDK_RemoteClientModel.Responses.Device
Imports ralroRex.xGateway
Imports ralroRex
Imports PaymentEngine.Ewic

Namespace PaymentEngine
Partial Friend Class clsPaymentEngine

    ''' <summary>
    ''' Handler signatures for the events this class raises, such as those fired through
    ''' OnStartedLoad and OnFinishedLoad below.
    ''' </summary>
    Public Delegate Sub AmountChangedHandler(source As Object, e As AmountChangedEventArgs)
    Public Delegate Sub DeviceStatusChangedHandler(source As Object, e As DeviceStatusChangedEventArgs)
    Public Delegate Sub FinishedLoadHandler(source As Object, e As FinishedLoadEventArgs)
    Public Delegate Sub FinishedPaymentEngineInitializeHandler(source As Object, e As EventArgs)
    Public Delegate Sub GatewayStatusChangedHandler(source As Object, e As GatewayStatusChangedEventArgs)
    Public Delegate Sub PropertyChangedHandler(Of T)(source As Object, e As PropertyChangedEventArgs(Of T))
    Public Delegate Sub ReceivedSignatureHandler(source As Object, e As ReceivedSignatureEventArgs)
    Public Delegate Sub StartedDeviceInitializeHandler(source As Object, e As EventArgs)
    Public Delegate Sub StartedLoadHandler(source As Object, e As StartedLoadEventArgs)
    Public Delegate Sub StartedPaymentEngineInitializeHandler(source As Object, e As StartedPaymentEngineInitializeEventArgs)
    Public Delegate Sub StartedPaymentEngineValidateHandler(source As Object, e As StartedPaymentEngineValidateEventArgs)
    Public Delegate Sub StatusChangedHandler(source As Object, e As StatusChangedEventArgs)

    ''' <summary>
    ''' Never rethrows: any failure is logged, stored as the exception response on
    ''' MyEngine.Response, and passed to Close with its message, so callers must read the response
    ''' rather than catch.
    ''' </summary>
    Friend Async Function PaymentEngineLoadAsync() As Task
        Try
            Logger.Log("Enter", "PaymentEngineLoadAsync")


            ' When no message sink has been assigned, messages go to the console.
            If Logger.CustomMsgBox Is Nothing Then
                Logger.CustomMsgBox = AddressOf Console.WriteLine
            End If

            MyEngine.Settings.SetPaymentEngineFormOrClass(Form, Me)

            Dim storedAccount = GetStoredAccount()

            ' Raised before any validation, so listeners see the stored account and partial-auth
            ' flag even for requests that fail below.
            OnStartedLoad(New StartedLoadEventArgs(MyEngine, storedAccount, NzBool(MyRequest.TryGetValue("xAllowPartialAuth"))))

            ' For EBT commands without stored accounts, card data is kept in CardData: the
            ' magstripe when present, otherwise card number and expiry serialized as a dictionary
            ' string.
            If MyRequest.xCommand.ToLower.StartsWith("ebt") AndAlso MyEngine.EnableStoredAccount = False Then
                CardData = MyRequest.xMagstripe

                If CardData = "" AndAlso MyRequest.xCardNum <> "" Then
                    CardData = New solvodexDictionary From {
                        {"xCardNum", MyRequest.xCardNum},
                        {"xExp", MyRequest.xExp}
                    }.ToString
                End If
            End If

            ' Card fields are cleared only after CardData has captured them, and before
            ' validation, so they are wiped even when a check below throws.
            MyRequest.xMagstripe = ""
            MyRequest.xCardNum = ""
            MyRequest.xExp = ""
            MyRequest.xCVV = ""
            MyRequest.xDUKPT = ""

            ' Trim makes whitespace-only values count as missing.
            If MyRequest.xKey.Trim = "" Then
                Throw New Exception("Required Variable: xKey")
            End If

            If MyRequest.xSoftwareName.Trim = "" Then
                Throw New Exception("Required Variable: xSoftwareName")
            End If

            If MyRequest.xSoftwareVersion.Trim = "" Then
                Throw New Exception("Required Variable: xSoftwareVersion")
            End If

            If MyRequest.xCommand.Trim = "" Then
                Throw New Exception("Required Variable: xCommand")
            End If


            ' A zero or negative amount is allowed only for the listed commands, which move no
            ' funds or only query or set up a card or device.
            If MyRequest.xAmount <= 0 AndAlso MyRequest.xCommand.NotIn("cc:save", "cc:balance", "cc:encrypt", "ebtfs:balance", "ebtw:balance", "ebtcb:balance", "gift:balance", "gift:activate", "gift:deactivate", "device:initialize") Then
                Throw New Exception("Required Variable: xAmount")
            End If

            ' eWIC requests are validated here only for the Ebtw_Balance command type when running
            ' offline.
            If MyRequest.xCommandType.In(xGateway.EnumCommandType.Ebtw_Balance) Then
                If IsOfflineEwic() Then
                    ValidateEwicRequest(MyRequest, MyEngine.Settings)
                End If
            End If
            If MyEngine.ShouldDetectEBT(False) Then
                ' When the food-stamp portion is positive but below the total, e.g. 30 of a 50
                ' amount, the rest can only be approved partially, so partial auth must be
                ' enabled.
                If MyEngine.xEBTFSAmount > 0 AndAlso MyEngine.xEBTFSAmount < MyRequest.xAmount Then
                    If Not NzBool(MyRequest.xAllowPartialAuth) Then
                        Throw New Exception("AllowPartialAuth is required when using EBTFSAmount")
                    End If
                End If
            End If


            MyEngine.AmountMessage = Nz(MyEngine.AmountMessage, "")
            Logger.Log("AmountMessage: " & MyEngine.AmountMessage, "PaymentEngineLoadAsync")
            Logger.Log("ShowAmountAsNegative: " & MyEngine.ShowAmountAsNegative, "PaymentEngineLoadAsync")


            'Tip Prompt
            If MyEngine.Settings.EnableTipPrompt AndAlso MyRequest.xCommandType.In(xGateway.EnumCommandType.CC_Sale, xGateway.EnumCommandType.Ebtfs_Sale) Then
                ' PerformTip runs on its own task; ConfigureAwait(False) means the rest of this
                ' method does not resume on the captured context.
                Dim x = New Task(AddressOf PerformTip)
                x.Start()
                Await x.ConfigureAwait(False)
            End If

            Dim wType As String = ""
            ' An empty or "none" fee type skips all fee handling; any other type forbids partial
            ' auth, because a partial approval would not cover the fee.
            If MyEngine.Settings.Internal.Merchant_FeeType.NotIn("", "none") Then
                If NzBool(MyRequest.xAllowPartialAuth) Then
                    Throw New InvalidValueException($"Partial Auth not allowed on {If(MyEngine.Settings.Internal.Merchant_FeeType = "conveniencefee", "Convenience", If(MyEngine.Settings.Internal.Merchant_FeeType = "servicefee", "Service", MyEngine.Settings.Internal.Merchant_FeeType))} Fee transaction.")
                End If


                'Apply Fee
                Dim myFee As Decimal
                ' Select Case compares under Option Compare Text, so the fee type matches
                ' regardless of casing; an unrecognized type throws.
                Select Case MyEngine.Settings.Internal.Merchant_FeeType
                    Case "conveniencefee"
                        If MyEngine.EnableConvenienceFee Then
                            wType = "Convenience"
                            ' A percentage fee takes priority over a flat fee. It is rounded to
                            ' two places (Math.Round on Decimal rounds halves to even, so 2.345
                            ' becomes 2.34) and formatted without digit grouping, so 1234.5
                            ' becomes "1234.50" before conversion back. Unlike the service fee,
                            ' the convenience fee is added into xAmount.
                            If MyEngine.Settings.Internal.Merchant_ConvenienceFeePercentage > 0 Then
                                Logger.Log("ConvenienceFeePercentage: " & MyEngine.Settings.Internal.Merchant_ConvenienceFeePercentage, "PaymentEngineLoadAsync")
                                MyConvenienceFee = Calculate_FeePercentage(MyRequest.xAmount, MyEngine.Settings.Internal.Merchant_ConvenienceFeePercentage)
                                MyConvenienceFee = NzDec(FormatNumber(Math.Round(MyConvenienceFee, 2), 2, TriState.UseDefault, TriState.False, TriState.False))
                                MyRequest.xAmount += MyConvenienceFee
                                Logger.Log("Calculated Convenience Fee: " & MyConvenienceFee, "PaymentEngineLoadAsync")
                            ElseIf MyEngine.Settings.Internal.Merchant_ConvenienceFee > 0 Then
                                Logger.Log("Convenience Fee (Flat Fee): " & MyEngine.Settings.Internal.Merchant_ConvenienceFee, "PaymentEngineLoadAsync")
                                MyConvenienceFee = NzDec(FormatNumber(Math.Round(MyEngine.Settings.Internal.Merchant_ConvenienceFee, 2), 2, TriState.UseDefault, TriState.False, TriState.False))
                                MyRequest.xAmount += MyConvenienceFee
                            End If
                        End If
                    Case "servicefee"
                        If MyEngine.EnableServiceFee Then
                            wType = "Service"
                            ' A service fee already supplied in the request is kept; a fee is
                            ' calculated, percentage first and flat fee second, only when the
                            ' request carries none.
                            If NzDec(MyRequest.xServiceFee) = 0 Then
                                If MyEngine.Settings.Internal.Merchant_ServiceFeePercentage > 0 Then
                                    Logger.Log("ServiceFeePercentage: " & MyEngine.Settings.Internal.Merchant_ServiceFeePercentage, "PaymentEngineLoadAsync")
                                    MyRequest.xServiceFee = Calculate_FeePercentage(MyRequest.xAmount, MyEngine.Settings.Internal.Merchant_ServiceFeePercentage)
                                    Logger.Log("Calculated Service Fee: " & MyRequest.xServiceFee, "PaymentEngineLoadAsync")
                                ElseIf MyEngine.Settings.Internal.Merchant_ServiceFee > 0 Then
                                    Logger.Log("Service Fee (Flat Fee): " & MyEngine.Settings.Internal.Merchant_ServiceFee, "PaymentEngineLoadAsync")
                                    MyRequest.xServiceFee = MyEngine.Settings.Internal.Merchant_ServiceFee
                                End If
                            Else
                                Logger.Log("Service Fee: " & MyRequest.xServiceFee, "PaymentEngineLoadAsync")
                            End If
                            ' The service fee is rounded and formatted like the convenience fee
                            ' but stays separate from xAmount and is passed to SetAmount on its
                            ' own.
                            MyRequest.xServiceFee = NzDec(FormatNumber(Math.Round(MyRequest.xServiceFee, 2), 2, TriState.UseDefault, TriState.False, TriState.False))
                        End If
                    Case Else
                        Throw New Exception($"Unknown Fee Type: {MyEngine.Settings.Internal.Merchant_FeeType.ToLower}")
                End Select

                'Fee Confirmation
                myFee = If(MyRequest.xServiceFee > 0, MyRequest.xServiceFee, MyConvenienceFee)
                If ShouldPromptForFeeConfirmation(myFee) Then
                    PromptForFeeConfirmation(wType, myFee)
                End If
            End If


            'Cashback Check
            If MyRequest.xCashbackAmount <> 0 AndAlso MyEngine.Settings.CashbackAmountIncludedInAmount = False Then
                Throw New Exception("CashbackAmount must be included in amount. Update and set CashbackAmountIncludedInAmount = True")
            End If

            If MyRequest.xCashbackAmount > 0 Then
                ' The limit is derived from xAmount after any convenience fee has been added to
                ' it.
                Dim maxCashback As Decimal = GetMaxCashbackAmount(MyRequest.xAmount)
                If MyRequest.xCashbackAmount > maxCashback Then
                    Throw New CashbackException($"{CashbackExceedsMaxAmountMessage}{maxCashback}")
                End If
            End If

            ' Hands over the final amount and service fee, both after fee adjustments, and must
            ' run before FinishedLoad so listeners see the adjusted values.
            SetAmount(Nz(MyRequest.xAmount, ""), Nz(MyRequest.xServiceFee, ""))

            OnFinishedLoad(New FinishedLoadEventArgs(MyEngine, MyRequest, GatewayURL))

        Catch ex As Exception
            Logger.LogException(ex, "PaymentEngineLoadAsync")
            MyEngine.Response.SetExceptionResponse(ex)
            Close(ex.Message)
        Finally
            Logger.Log("Exit", "PaymentEngineLoadAsync")
        End Try
    End Function


End Class
End Namespace
