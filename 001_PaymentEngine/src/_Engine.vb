' Runs one payment request and returns the resulting Response, either through a modal
' frmPaymentEngine or, in silent mode, by driving a clsPaymentEngine from a background task.
' EngineProcessOutOfScopeAsync is the entry point: it stores the request, picks the path, and
' turns a failure into a Response, attempting recovery when the error is the timeout text. In
' silent mode Cancel and RetryDevicePrompt have no form to call, so they queue a delegate in
' SilentModeInvoke, and the SilentTransaction polling loop runs it.
Option Compare Text
Imports System.Threading
Imports ralroRex
Imports ralroRex.xGateway
Imports ralroRex.xGateway.Transaction

Namespace PaymentEngine
Friend Class _Engine
    ''' <summary>
    ''' Holds at most one pending action, so a new assignment replaces any action the
    ''' SilentTransaction loop has not yet run.
    ''' </summary>
    Public SilentModeInvoke As Action 'Used to safely interact with silent "form"

    ''' <summary>
    ''' EngineProcessOutOfScopeAsync compares Response.xError with this text to decide whether to
    ''' try recovery, and under Option Compare Text that comparison ignores case.
    ''' </summary>
    Private Const TransactionTimeoutMessage As String = "Transaction timed out. Contact support to verify status (D5)"
    Dim MyForm As frmPaymentEngine
    Dim MyPE As clsPaymentEngine
    Dim MyMasterTimeout As Date
    ''' <summary>
    ''' The deadline is now plus Settings.Device_Timeout milliseconds; with 60000 the loop gives up
    ''' one minute after the reset.
    ''' </summary>
    Sub ResetMasterTimeout()
        MyMasterTimeout = NowLambda().AddMilliseconds(Settings.Device_Timeout)
    End Sub

    ''' <summary>
    ''' Blocks until load completes, initializes only if loading did not already finish, then polls
    ''' Done until the engine finishes or the deadline passes, at which point it cancels and throws
    ''' TimeoutException.
    ''' </summary>
    Private Sub SilentTransaction()
        'On some import transactions, this may be true 
        ExitFormIfApproved = True
        ExitFormIfNotApproved = True
        ExitFormOnDeviceError = True

        Logger.Log("PE: New", "SilentTransaction")
        MyPE = New clsPaymentEngine(Me, Nothing)
        MyPE.PaymentEngineLoadAsync().Wait() '.NET 8 -- Will not have app deadlock
        If Not MyPE.Done Then MyPE.PaymentEngine_Initialize()
        Logger.Log("PE: Waiting", "SilentTransaction")
        ' The reset comes after load and initialize, so their time does not count toward
        ' Device_Timeout.
        ResetMasterTimeout()
        Dim Loop2 As Integer
        ' Each pass sleeps at least a millisecond and runs any queued action on this thread, so
        ' queued status and close calls reach MyPE here.
        While Not MyPE.Done
            If NowLambda() > MyMasterTimeout Then
                Logger.Log("Transaction timed out", "SilentTransaction")
                Cancel("Transaction timed out")
                ' The loop ends here, so the close that Cancel queued runs now: the device stops waiting
                ' for a card once the caller is told the payment timed out.
                SilentModeInvoke?.Invoke()
                Throw New TimeoutException(TransactionTimeoutMessage)
            End If
            Thread.Sleep(1)
            Loop2 += 1
            If Loop2 Mod 500 = 0 Then Logger.Log("Waiting...", "SilentTransaction")

            If SilentModeInvoke IsNot Nothing Then
                ' Copying and clearing first means that an action queued while this one runs
                ' survives to the next pass.
                Dim TempInvoke = SilentModeInvoke
                SilentModeInvoke = Nothing 'In the event that there is a recursive call or a wait on GUI, ensure any occurring invokesets won't conflict 
                TempInvoke.Invoke() 'Invoke all statuses 
            End If
        End While
        Logger.Log("PE: Done = True", "SilentTransaction")
        Logger.Log("PE: Done", "SilentTransaction")

    End Sub

    ''' <summary>
    ''' Passes MyPE's request, a time ten minutes before now and the host from Settings.GatewayURL
    ''' to the recovery call. A success replaces Response, and any failure is logged and swallowed
    ''' so the timeout response stands.
    ''' </summary>
    Private Sub TryRetrieveResponseOnTimeout()
        Try
            Logger.Log("Enter", "TryRetrieveResponseOnTimeout")
            Response = RequestFailedToConnectRecovery(MyPE.MyRequest, NowLambda().AddMinutes(-10), Host_eHost(Settings.GatewayURL), Nothing)
        Catch ex As Exception
            Logger.LogIgnoredException(ex, "", "TryRetrieveResponseOnTimeout")
        Finally
            Logger.Log("Exit", "TryRetrieveResponseOnTimeout")
        End Try
    End Sub
    ''' <summary>
    ''' With a form, the status goes through the form; in silent mode the retry flag is set at once,
    ''' but the status waits for the polling loop. The button reads "&amp;Cancel" only when
    ''' Debug_EnableCancelButton is on. With neither form nor engine, nothing happens.
    ''' </summary>
    Sub RetryDevicePrompt()
        Try
            Logger.Log("Enter", "RetryDevicePrompt")
            If MyForm IsNot Nothing Then
                MyForm.InvokeSetStatus(If(Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
            ElseIf MyPE IsNot Nothing Then
                MyPE.IsRetryDevicePrompt = True
                SilentModeInvoke = Sub()
                                       MyPE.SetStatus(If(Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
                                   End Sub
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "RetryDevicePrompt")
        Finally
            Logger.Log("Exit", "RetryDevicePrompt")
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same two paths as RetryDevicePrompt; in silent mode nothing closes until the loop's
    ''' next pass, or its timeout branch, runs the queued close.
    ''' </summary>
    Sub Cancel(ByVal DefaultMessage As String)
        Try
            Logger.Log("Enter", "Cancel")
            If MyForm IsNot Nothing Then
                MyForm.InvokeCloseWithMessage(DefaultMessage)
            ElseIf MyPE IsNot Nothing Then
                Logger.Log("PE.Close", "Cancel")
                SilentModeInvoke = Sub()
                                       MyPE.Close(DefaultMessage)
                                   End Sub
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "Cancel")
        Finally
            Logger.Log("Exit", "Cancel")
        End Try
    End Sub
    Friend Function AsReadOnly() As ReadOnlyEngine
        Return New ReadOnlyEngine(Me)
    End Function
    ''' <summary>
    ''' Turns the credit command into its EBT form: underscores become colons, cc becomes ebtcb or
    ''' ebtfs, and credit becomes cash or return. For example, cc_credit gives ebtcb:cash with cash
    ''' benefits and ebtfs:return without them, while cc_sale gives ebtfs:sale.
    ''' </summary>
    Function GetConvertedEBTCommand(ByVal IsCashBenefits As Boolean) As String
        Try
            Logger.Log("Enter", "GetConvertedEBTCommand")
            Dim ConvertedCommand As String = Request.Item("xCommand").ToLower.Replace("_", ":")
            Dim EbtText As String = If(IsCashBenefits, "ebtcb", "ebtfs")
            Dim CreditText As String = If(IsCashBenefits, "cash", "return")
            Return ConvertedCommand.ToLower.Replace("cc", EbtText).Replace("credit", CreditText)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "GetConvertedEBTCommand")
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when an EBT prompt setting is on, xEBTFSAmount is nonzero, and either
    ''' partial authorization is allowed or xEBTFSAmount equals xAmount; every other path returns
    ''' the default False. With xAmount 20, an xEBTFSAmount of 20 gives True, and 5 gives False
    ''' unless partial authorization is allowed.
    ''' </summary>
    Function ShouldPromptForEBTType() As Boolean
        If IsPromptForEBTTypeSet() Then
            'If PartialAuth was requested, prompt for both types.  Otherwise prompt per the payment engine default
            If NzBool(Request.Item("xAllowPartialAuth"), False) OrElse xEBTFSAmount = NzDec(Request.Item("xAmount"), 0D) Then
                Return xEBTFSAmount <> 0
            End If
        End If
    End Function
    Private Function IsPromptForEBTTypeSet() As Boolean
        If Settings.RecognizeEBT AndAlso Settings.PromptForEBT_FS_CB Then Return True
        If Settings.OneClick_Enabled AndAlso Settings.OneClick_DetectEBT AndAlso Settings.OneClick_EbtPromptForFoodCash Then Return True
    End Function
    Function ShouldPromptForCreditDebit() As Boolean
        Dim value = Settings.ShouldPromptForCreditDebit AndAlso Request.Item("xCommand").ToLower.StartsWith("cc")
        Return value
    End Function
    Function ShouldDetectEBT(ByVal isKeyed As Boolean) As Boolean
        ' Only cc:sale and cc:credit, in this colon form, qualify and any other command returns
        ' False; keyed entry is refused when OneClick_BlockKeyedEbt is set.
        If Request.Item("xCommand").ToLower.In("cc:sale", "cc:credit") Then
            If isKeyed AndAlso Settings.OneClick_BlockKeyedEbt Then Return False
            Return Settings.ShouldDetectEBT
        End If
    End Function
    Function ShouldUseExternalDevice() As Boolean
        ' Needs a device configured by name or by object, and at least one of insert/tap/swipe or
        ' device keyed entry enabled.
        Return (Not Settings.Device_Name.IsNullOrWhiteSpace OrElse Settings.Device IsNot Nothing) AndAlso (EnableDeviceInsertTapSwipe OrElse EnableDeviceKeyedEntry)
    End Function

#Region "Properties"
    'Not Request because they will be modified by payment engine
    Public ExitFormIfApproved As Boolean
    Public ExitFormIfNotApproved As Boolean
    Public ExitFormOnDeviceError As Boolean

    Public KeepTopMost As Boolean
    Public Form_Timeout As Integer
    Public Require_AVS As Boolean
    Public Require_CVV As Boolean
    Public Require_AVS_Zip As Boolean
    Public EnableDeviceInsertTapSwipe As Boolean
    Public EnableDeviceKeyedEntry As Boolean
    Public EnableDeviceSignature As Boolean
    Public EnableDeviceSignature_MinAmount As Decimal = 0
    Public EnableDeviceSignatureDebit As Boolean = False
    Public EnableDeviceSignatureGift As Boolean = True
    Public EnableDeviceSignatureKeyed As Boolean = True
    Public EnableWelcomeScreen As Boolean
    Public EnableDevicePin As Boolean
    Public EnableDevicePrompt As Boolean
    Public EnableAmountConfirmationPrompt As Boolean
    Public EnableServiceFee As Boolean
    Public EnableConvenienceFee As Boolean
    Public TipPromptOption As String 'SelectFromSaleAmount or ManualEntry
    Public EnableKeyedEntry As Boolean = True

    Public EnableStoredAccount As Boolean = False
    Public EnableStoreSignature As Boolean = True
    Public SignatureFormat As SignatureRequest.SignatureFormat = SignatureRequest.SignatureFormat.PNG
    'Custom text entered when CustomerPin is required.
    Public StoredAccount_Message, StoredAccount_CustomerPin, StoredAccount_ManagerPin As String
    Public ShowAmount As Boolean = True
    Public ShowAmountAsNegative As Boolean = False
    Public AmountMessage As String = ""
    Public TransactionCompleteHandler As ralroRex.xGateway.Transaction.OnTransactionComplete
    Public Settings As PaymentEngineSettings

    Public DisableExpAndCvv As Boolean = False
    Public IsBalanceInquiry As Boolean = False
    Public ShowMenu As Boolean = True
    Public ShowMenu_AllowDuplicate As Boolean = True
    Public ShowMenu_Debit As Boolean = False
    Public ShowMenu_DeviceKeyedEntry As Boolean
    Public ShowMenu_EBT As Boolean = False
    Public ShowMenu_Installments As Boolean = False
    Public ShowKeyPad As Boolean = False
    Public ShowCenterScreen As Boolean = False
    Public ShowEditAmount As Boolean = True
    Public ShowDeviceKeyedEntry As Boolean = False
    Public RequireLastFourVerification As Boolean = False

    Public ProcessPaymentText As String = "&Process Payment"
    Public Form_BackColor As Color = SystemColors.ControlLight
    Public Form_CustomStatus As String = ""
    ''' <summary>
    ''' Replaced at the start of every EngineProcessOutOfScopeAsync call; the helpers read xCommand,
    ''' xAmount and xAllowPartialAuth from it.
    ''' </summary>
    Public Request As solvodexDictionary
    ''' <summary>
    ''' Starts empty and is the value EngineProcessOutOfScopeAsync returns; recovery or an error can
    ''' replace it.
    ''' </summary>
    Public Response As New ralroRex.xGateway.Transaction.Response

    Public xEBTFSAmount As Decimal = 0
    Friend BalanceStore As TempStore
#End Region
#Region "2.78"
    ''' <summary>
    ''' Blocks in form mode because ShowDialog does not return until the form closes. In silent mode
    ''' it awaits SilentTransaction on a new task, and the await passes that task's exception, such
    ''' as the timeout, to the catch below.
    ''' </summary>
    Async Function EngineProcessOutOfScopeAsync(ByVal setRequest As solvodexDictionary) As Task(Of ralroRex.xGateway.Transaction.Response)
        Try
            Logger.Log("Enter", "EngineProcessOutOfScopeAsync")
            Request = setRequest
            If Settings.EnableSilentMode Then
                With New Task(AddressOf SilentTransaction)
                    .Start()
                    Await .ConfigureAwait(False)
                End With

            Else
                Logger.Log("New Form", "EngineProcessOutOfScopeAsync")
                MyForm = New frmPaymentEngine(Me)
                Logger.Log("ShowDialog", "EngineProcessOutOfScopeAsync")
                MyForm.ShowDialog()
                Try
                    Logger.Log("Dispose", "EngineProcessOutOfScopeAsync")
                    MyForm.Dispose()
                    Logger.Log("Nothing", "EngineProcessOutOfScopeAsync")
                    ' Clearing MyForm sends later Cancel or RetryDevicePrompt calls to the MyPE
                    ' path, or makes them do nothing.
                    MyForm = Nothing
                    Logger.Log("End", "EngineProcessOutOfScopeAsync")
                Catch ex As Exception
                    Logger.LogIgnoredException(ex, "", "EngineProcessOutOfScopeAsync")
                End Try
            End If
            Return Response
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "EngineProcessOutOfScopeAsync")
            'If server timeout, wait for back-end to complete.
            If Response.xRefNum.IsNullOrEmpty Then Response = New ralroRex.xGateway.Transaction.Response(ex)
            If Response.xError = TransactionTimeoutMessage Then TryRetrieveResponseOnTimeout()
            Return Response
        Finally
            Logger.Log($"Response: {Response?.FormattedResponse()}", "EngineProcessOutOfScopeAsync")
            Logger.Log("Exit", "EngineProcessOutOfScopeAsync")
        End Try
    End Function
#End Region
End Class
End Namespace
