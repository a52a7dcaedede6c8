' Adds pin pad commands to a device driver that reaches the terminal over IP: cancelling the
' current transaction, mapping card entry codes, and resolving the original reference number for
' follow-up commands. A cancel is sent on its own fresh connection as a background task. That task
' is stored in a dictionary shared by all instances and keyed by the device's connection
' identifier. A later call to ClearAnyPreviousCancelledTransactions can then collect or discard
' its reply before a new exchange begins. Option Compare Text makes string equality and Select
' Case matching here case-insensitive.
Option Compare Text
Imports System.Collections.Concurrent
Imports System.Net
Imports ralroRex
Imports ralroRex.xGateway
Imports PaymentEngine.PAX

Namespace PaymentEngine
Partial Module OOS3

    Partial Friend Class Device_OOS3_Core
        Implements IDevice, IDevice_IP, IDevice_Serial, IDevice_OOS, IDevice_OOS_Refnum, IDevice_Validate,
                   IDevice_Passthrough, IDevice_Cancel, IDevice_CloseConnection, IDevice_Pin,
                   IDevice_Welcome, IDeviceConfig_IsDefault, IDevice_Description, IDeviceIpVerifySerialNumber,
                   IDevice_ReprintReceipt, IDevice_ExternalComm

        Private Sender As xIP.IP
        Private MyEndPoint As IPEndPoint

        Private MyEnablePin As Boolean

        Private Const TransactionWaitTimeForCancelResultMilliseconds As Integer = 5000
        ''' <summary>
        ''' One second: how long ClearAnyPreviousCancelledTransactions waits for a leftover cancel
        ''' reply before dropping it.
        ''' </summary>
        Private Const TransactionWaitTimeForPreviousCancelResultMilliseconds As Integer = 1000

        ''' <summary>
        ''' Shared across all driver instances, so drivers with the same connection identifier see
        ''' the same pending cancel; ConcurrentDictionary lets cancel and clear calls on different
        ''' threads touch it at once.
        ''' </summary>
        Private Shared ReadOnly TransactionResultsOnCancel As New ConcurrentDictionary(Of String, Task(Of Byte()))

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        ''' <summary>
        ''' Returns a new connection object on each call; the Debug_Comm_V2 setting picks the IP_v2
        ''' implementation instead of IP, with the same arguments.
        ''' </summary>
        Private Shared Function GetPinPadConnectionDetails(settings As PaymentEngineSettings) As IComm
            If settings.Internal.Debug_Comm_V2 Then
                Return New xIP.IP_v2(settings, True, False, False, Nothing)
            Else
                Return New xIP.IP(settings, True, False, False, Nothing)
            End If
        End Function

        Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
            Try
                Logger.Log("Enter", "TryCancelRequest")
                ' The request is the A14 command, a field separator and the API version's
                ' description text.
                Dim vRequest As String = $"A14{CharFS}{xPAX.ApiVersion.v1_26.Description}"

                'Assign task to wait for response with transaction on cancel
                Dim awaiter As New Task(Of Byte())(Function()
                                                       Dim tmpCommand = vRequest.ToBytes
                                                       ' The completion test treats the reply as finished
                                                       ' once its text contains ETX.
                                                       Return GetPinPadConnectionDetails(MySettings).SendV2(tmpCommand, Function(connection, data) data.GetString(Nothing).Contains(ETX))
                                                   End Function)

                ' Registered before Start so the task is visible to
                ' ClearAnyPreviousCancelledTransactions even while the send is in progress; an
                ' older entry for the same identifier is overwritten, and the entry is not removed
                ' here, so its reply stays reachable for the next clear.
                TransactionResultsOnCancel(GetDeviceConnectionIdentifier) = awaiter

                'Begin waiting for response
                awaiter.Start()

                'Block until result is received
                Dim CancelResult As Byte() = awaiter.Result

                Dim response As New xPAX.Response(CancelResult.GetString(Nothing).Split(CharFS), "A14")

                ' True only when the first response code is one of the ECR-aborted codes; any
                ' failure, including an exception raised through the task's Result, lands in the
                ' Catch and gives False.
                Return xPAX.Response.EcrAbortedErrorCodes.Contains(response.ResponseCode(0))

            Catch ex As Exception
                Logger.LogException(ex, "TryCancelRequest")
                Return False
            Finally
                Logger.Log("Exit", "TryCancelRequest")
            End Try
        End Function

        Public Sub ShowWelcomeScreen() Implements IDevice_Welcome.ShowWelcomeScreen
        End Sub

        Public Function SendCommand(Command As String) As String Implements IDevice_OOS.SendCommand
            Try
                Logger.Log("Enter", "SendCommand")

                Return "-1"
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "SendCommand")
            Finally
                Logger.Log("Exit", "SendCommand")
            End Try
        End Function

        ''' <summary>
        ''' Takes the pending cancel task for this connection out of the shared dictionary first, so
        ''' a new cancel can register, then gives it up to one second to finish and logs its bytes
        ''' or the failure. A task still running after the wait is no longer tracked, and errors are
        ''' logged and ignored.
        ''' </summary>
        Private Sub ClearAnyPreviousCancelledTransactions()
            Try
                Logger.Log("Enter", "ClearAnyPreviousCancelledTransactions")
                Dim outputResult As Task(Of Byte()) = Nothing
                If TransactionResultsOnCancel.TryGetValue(GetDeviceConnectionIdentifier(), outputResult) Then
                    Logger.Log("Previous transaction found, removing", "ClearAnyPreviousCancelledTransactions")

                    'Retrieve any leftover responses from previous cancels
                    TransactionResultsOnCancel.TryRemove(GetDeviceConnectionIdentifier, Nothing)

                    If outputResult.Wait(TransactionWaitTimeForPreviousCancelResultMilliseconds) Then
                        Dim PreviousTransactionBytes = outputResult.Result
                        Logger.Log($"Previous transaction result: {PreviousTransactionBytes.ToChrW_HexBlend(".", False)}", "ClearAnyPreviousCancelledTransactions")
                    Else
                        Logger.Log($"Failed to read previous transaction result", "ClearAnyPreviousCancelledTransactions")
                    End If

                End If
            Catch ex As Exception
                Logger.LogIgnoredException(ex, "Will overwrite if needed", "ClearAnyPreviousCancelledTransactions")
            Finally
                Logger.Log("Exit", "ClearAnyPreviousCancelledTransactions")
            End Try
        End Sub

        ''' <summary>
        ''' The same digits mean different modes here than in Device_OOS2.CardEntryMode; any code
        ''' outside 0 to 5, including an empty one, yields Unknown Entry Mode.
        ''' </summary>
        Private Function GetCardEntryMode(EntryMode As String) As String
            Select Case EntryMode
                Case "0" : Return "Manual"
                Case "1" : Return "Swipe"
                Case "2" : Return "Contactless"
                Case "3" : Return "Scanner"
                Case "4" : Return "Chip"
                Case "5" : Return "Chip Fallback Swipe"
                Case Else : Return "Unknown Entry Mode"
            End Select
        End Function

        ''' <summary>
        ''' Starts from the request's reference number, which is returned unchanged for other
        ''' command types. For CC_PostAuth and CC_Void the stored original must exist, be in the
        ''' current batch (compared as integers), carry this device's identifier and have a
        ''' non-empty OOS refnum. The first failed check throws its V001 to V004 message; otherwise
        ''' the stored OOS refnum is returned.
        ''' </summary>
        Private Function GetOriginalRefNum(Request As xTransaction.Request) As Long
            GetOriginalRefNum = If(Request.xRefNum <> 0, Request.xRefNum, 0)

            If Request.xCommandType.In(xGateway.EnumCommandType.CC_PostAuth, xGateway.EnumCommandType.CC_Void) Then
                Dim BatchNumber As Integer = GetCurrentBatch()
                Dim v As DataView = GetOriginalTransaction(Request.xRefNum)
                If v.Count = 0 Then Throw New Exception("Unable to void (V001)")
                Dim OriginalRecord As DataRowView = v(0)
                If NzInt(OriginalRecord("xResponseBatch"), 0) <> BatchNumber Then Throw New Exception("Unable to void (V002)")
                If Identifier() <> Nz(OriginalRecord("xOOSIdentifier"), "") Then Throw New Exception("Unable to void (V003)")
                If Nz(OriginalRecord("xOOSRefnum"), "") = "" Then Throw New Exception("Unable to void (V004)")
                GetOriginalRefNum = NzLng(OriginalRecord("xOOSRefNum"), 0)
            End If
        End Function

        Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
            Return "EMV"
        End Function

        ''' <summary>
        ''' Overridable so a derived driver can supply a different port.
        ''' </summary>
        Public Overridable Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "10009"
        End Function

    End Class

End Module
End Namespace
