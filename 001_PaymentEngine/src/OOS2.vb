' Drives a terminal over IP with text commands whose fields are separated by CharFS and begin with
' a three-digit tag. Every exchange opens a fresh link with InstantiateIP, and GetData closes it
' when done, so each GetData call must be preceded by InstantiateIP. Transaction sends the request
' but takes its outcome from a second exchange, the stored-response command 91.
' TryGetPreviousStoredTransaction parses that reply into a receipt after checking amount and
' invoice against the request. Identifier reads the terminal ID from that same stored response
' once and caches it, and failures are turned into exception responses rather than thrown to the
' caller.
Option Compare Text
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Partial Friend Module OOS2

    Partial Friend Class Device_OOS2
        Implements IDevice, IDevice_IP, IDevice_OOS, IDevice_OOS_Refnum, IDevice_Validate, IDevice_Description

        ''' <summary>
        ''' Replaced by InstantiateIP before each exchange and closed in GetData's Finally, so it
        ''' holds no open link between calls.
        ''' </summary>
        Private Sender As xIP.IP
        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        ''' <summary>
        ''' The terminal ID, read once per driver.
        ''' </summary>
        Private MyIdentifier As String

        ''' <summary>
        ''' A new unframed link to the terminal; GetData closes it after each exchange.
        ''' </summary>
        Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
            Sender = New xIP.IP(MySettings, False, False, False, Nothing)
        End Sub

        ''' <summary>
        ''' Sends the command with the amount in cents (tag 109) and the invoice (tag 110), and the
        ''' terminal runs it. The outcome is then read back as the terminal's stored response (91),
        ''' which must carry the same amount and invoice; a reply that timed out is recovered the
        ''' same way.
        ''' </summary>
        Public Function Transaction(WorkerBee As ComponentModel.BackgroundWorker, Request As xTransaction.Request, IsDebit As Boolean) As solvodexDictionary Implements IDevice_OOS.Transaction
            Try
                Logger.Log("Enter", "Transaction")

                ' Needed because GetData closes the link; without it Sender is Nothing on first
                ' use and already closed on later ones.
                InstantiateIP()
                Try
                    ' Example: a CC_Sale of 12.34 with invoice 55 sends 00, FS, 1091234, FS,
                    ' 11055. The direct reply is not parsed; only a TimeoutException reaching here
                    ' is tolerated, and any other error goes to the outer Catch.
                    GetData($"{GetCommand(Request.xCommandType)}{CharFS}109{CLng(Request.xAmount * 100)}{CharFS}110{Request.xInvoice}")
                Catch ex As TimeoutException
                    Logger.Log("Timeout: Retrieving the stored response", "Transaction")
                End Try

                ' The amount is passed as text with two decimals, so 12.3 becomes 12.30, the form
                ' the stored reply's amount is compared against.
                Return TryGetPreviousStoredTransaction(Request.xAmount.ToString("0.00"), Request.xInvoice)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "Transaction")
                Return ExceptionResponse(ex)
            Finally
                Logger.Log("Exit", "Transaction")
            End Try
        End Function

        ''' <summary>
        ''' The terminal ID (tag 601) from the terminal's stored response (91).
        ''' </summary>
        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            If MyIdentifier Is Nothing Then
                InstantiateIP()
                ' Takes the reply from position 8 on, splits on CharFS and keeps the value after
                ' the first field whose first three characters are 601, so a field 601T42 gives
                ' T42. With no such field the result is an empty string, which is cached too, so
                ' the terminal is not asked again.
                MyIdentifier = Nz(GetData("91").xMid(8).Split(CharFS).Where(Function(Field) Field.xLeft(3) = "601").Select(Function(Field) Field.xMid(4)).FirstOrDefault, "")
            End If
            Return MyIdentifier
        End Function

        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            ' Once the identifier has been read, this reuses the cached value instead of querying
            ' the terminal.
            ValidateOOSIdentifier(MySettings, Identifier())
        End Sub

        Private Function GetOriginalTransaction(RefNum As Long) As DataView
            Return modOOS.GetOriginalTransaction(MySettings, RefNum)
        End Function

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
        ''' Turns a command type into the two-digit code sent first in a request; GetCommandType is
        ''' its inverse. Other types throw NotSupportedException, which Transaction returns as an
        ''' exception response.
        ''' </summary>
        Private Function GetCommand(commandType As xGateway.EnumCommandType) As String
            Select Case commandType
                Case xGateway.EnumCommandType.CC_Sale : Return "00"
                Case xGateway.EnumCommandType.CC_Void : Return "03"
                Case xGateway.EnumCommandType.CC_Credit : Return "04"
                ' "05" is CC_PostAuth both ways (GetCommandType).
                Case xGateway.EnumCommandType.CC_PostAuth : Return "05"
                Case xGateway.EnumCommandType.CC_AuthOnly : Return "07"
                Case xGateway.EnumCommandType.CC_Settle : Return "20"
                Case Else : Throw New NotSupportedException($"Unsupported Command: {commandType}")
            End Select
        End Function

        Private Function GetCommandType(command As String) As xGateway.EnumCommandType
            Select Case command
                Case "00" : Return xGateway.EnumCommandType.CC_Sale
                Case "03" : Return xGateway.EnumCommandType.CC_Void
                Case "04" : Return xGateway.EnumCommandType.CC_Credit
                Case "05" : Return xGateway.EnumCommandType.CC_PostAuth
                Case "07" : Return xGateway.EnumCommandType.CC_AuthOnly
                Case "20" : Return xGateway.EnumCommandType.CC_Settle
                Case Else : Throw New NotSupportedException($"Unsupported Command: {command}")
            End Select
        End Function

        ''' <summary>
        ''' Maps the entry-mode value of tag 306 in the stored response; codes outside 0 to 6 give
        ''' Unknown Entry Mode.
        ''' </summary>
        Public Function CardEntryMode(EntryMode As String) As String
            Select Case EntryMode
                Case "0" : Return "Swipe"
                Case "1" : Return "Chip"
                Case "2" : Return "Proximity"
                Case "3" : Return "Keyed"
                Case "4" : Return "Chip Fallback to Swipe"
                Case "5" : Return "Chip Fallback to Keyed"
                Case "6" : Return "Card Not Present Manual"
                Case Else : Return "Unknown Entry Mode"
            End Select
        End Function

        Public Function GetData(Data As String) As String
            ' Text is sent as UTF-8 bytes and the reply bytes are turned back into text with
            ' ToChrW.
            Return GetData(Data.ToBytes_UTF8).ToChrW
        End Function

        ''' <summary>
        ''' Sends once, then reads with a 10 second timeout until a non-empty reply arrives. A read
        ''' timeout only re-reads and does not resend, and the third timeout is rethrown, so three
        ''' empty waits of about 10 seconds each end the call. The link is closed afterwards in
        ''' every case.
        ''' </summary>
        Public Function GetData(data As Byte()) As Byte()
            Dim MaxRetryCount As Integer = 3
            Dim TimeoutRetryCount As Integer = 0
            Dim Result As Byte()

            Try
                Logger.Log("Enter", "GetData")

                Sender.Send(data, False)

                Result = {}
                Do
                    Try
                        Result = Sender.GetData(New Byte() {}, 10000)

                        ' Leading bytes of value 17 are heartbeats and are stripped; bytes of that
                        ' value later in the reply are kept. A read holding nothing but heartbeats
                        ' leaves Result empty, and the loop reads again without counting a
                        ' timeout.
                        Do While Result.Any AndAlso Result(0) = 17
                            Logger.Log($"Removing Heartbeat (Result Length: {Result.Count})", "GetData")
                            Result = Result.Skip(1).ToArray
                        Loop

                        If Result.Any Then Exit Do
                    Catch ex As TimeoutException
                        TimeoutRetryCount += 1
                        Logger.Log($"Timeout Count: {TimeoutRetryCount}", "GetData")
                        If TimeoutRetryCount >= MaxRetryCount Then Throw
                    Catch ex As Exception
                        ' Any other read error ends the loop at once with no retry.
                        Throw
                    End Try
                Loop

                Return Result
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "GetData")
            Finally
                Try
                    ' Closing on success too is why every caller reopens with InstantiateIP; a
                    ' close failure is only logged, so it does not replace the result or the
                    ' original exception.
                    Sender?.Close()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "GetData")
                End Try
                Logger.Log("Exit", "GetData")
            End Try
        End Function

        ''' <summary>
        ''' For CC_PostAuth, the original record must exist, be in BatchNumber (compared as
        ''' text), carry this device's OOS identifier and have a non-empty OOS refnum. Any failure
        ''' is logged and returns 0, so callers must read 0 as no usable original.
        ''' </summary>
        Private Function GetOriginalRefNum(Request As xTransaction.Request, BatchNumber As String) As Long
            Try
                Logger.Log("Enter", "GetOriginalRefNum")

                ' For every command other than CC_PostAuth the request's own reference number is
                ' the result.
                GetOriginalRefNum = If(Request.xRefNum <> 0, Request.xRefNum, 0)

                If Request.xCommandType.In(xGateway.EnumCommandType.CC_PostAuth) Then
                    Dim v As DataView = GetOriginalTransaction(Request.xRefNum)
                    If v.Count = 0 Then Throw New Exception("No records returned")
                    Dim OriginalRecord As DataRowView = v(0)
                    ' Compared as text against BatchNumber, so 7 and 007 count as different
                    ' batches.
                    If Nz(OriginalRecord("xResponseBatch"), "") <> BatchNumber Then
                        Throw New Exception("Batch Number Mismatch")
                    End If
                    If Identifier() <> Nz(OriginalRecord("xOOSIdentifier"), "") Then
                        Throw New Exception("OOS Identifier Mismatch")
                    End If
                    If Nz(OriginalRecord("xOOSRefnum"), "") = "" Then Throw New Exception("Refnum Mismatch")
                    GetOriginalRefNum = NzLng(OriginalRecord("xOOSRefNum"), 0)
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GetOriginalRefNum")
                ' Even a request with a nonzero reference number yields 0 when a check fails.
                Return 0
            Finally
                Logger.Log("Exit", "GetOriginalRefNum")
            End Try


            Return GetOriginalRefNum
        End Function

        Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
            Return "Elavon-Canada"
        End Function

        Public Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "9999"
        End Function

        ''' <summary>
        ''' Reads the terminal's last stored response (command "91"), after each request and after a
        ''' timeout. It is accepted only when its amount and invoice match the pending request. Every
        ''' failure comes back as an exception response telling the operator to contact support,
        ''' never as a thrown exception.
        ''' </summary>
        Private Function TryGetPreviousStoredTransaction(amount As String, invoice As String) As solvodexDictionary
            Try
                Logger.Log("Enter", "TryGetPreviousStoredTransaction")

                Logger.Log("Issuing command to retrieve last transaction response", "TryGetPreviousStoredTransaction")

                InstantiateIP()
                ' Opens a fresh link first because the previous GetData closed it.
                Dim CommandResult As String = GetData("91")

                Dim r As New Receipt
                ' A reply that does not start with 91 is treated as not retrieved; the thrown
                ' exception becomes the contact-support response in the Catch.
                If CommandResult.xLeft(2) <> "91" Then
                    r.xResult = "E"
                    r.xStatus = "Error"
                    r.xError = "Previous transaction response could not be retrieved. Contact support."
                    Throw New InvalidValueException("Previous transaction response could not be retrieved")
                End If
                If CommandResult.Length > 2 Then
                    Dim xDictionary As New solvodexDictionary
                    ' Fields start at position 8; each is split into a three-character tag and the
                    ' value from the fourth character on, so 110INV7 becomes tag 110 with value
                    ' INV7.
                    Dim Fields As String() = CommandResult.xMid(8).Split({CharFS}, StringSplitOptions.None)

                    For Each Field As String In Fields
                        xDictionary.Add(Field.xLeft(3), Field.xMid(4))
                    Next

                    r.xAmount = xDictionary.TryGetValue("109")
                    r.xInvoice = xDictionary.TryGetValue("110")

                    'Validate Amount and Invoice
                    r.xAmount = FormatAmount(r.xAmount)
                    ' Both checks guard against taking a stored response that belongs to another
                    ' transaction; any mismatch ends as a contact-support response rather than a
                    ' result.
                    If r.xAmount <> amount Then Throw New InvalidValueException("Amount Mismatch On Timeout Response Retrieval")
                    If r.xInvoice <> invoice Then Throw New InvalidValueException("Invoice Mismatch On Timeout Response Retrieval")
                    r.xAuthAmount = r.xAmount
                    ' The status code is the two characters at positions 4 and 5 of the whole
                    ' reply.
                    Dim xResult As String = CommandResult.xMid(4, 2)
                    ' 00 is the only approval; 10 and any unlisted code are declines, the listed
                    ' codes from 11 to 95 are errors, and 01 is thrown so a partial charge is not
                    ' reported as a normal result.
                    If xResult = "00" Then 'Approved
                        r.xResult = "A"
                        r.xStatus = "Approved"
                    ElseIf xResult = "01" Then 'Partial Approval
                        Throw New InvalidValueException("Unsupported Response: Partial Approval. Contact Support to refund the amount charged.")
                    ElseIf xResult = "10" Then 'Declined By Host or Card
                        r.xResult = "D"
                        r.xStatus = "Declined"
                        r.xError = "Declined by host or by card"
                    ElseIf xResult = "11" Then 'Communication Error
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Communication Error"
                    ElseIf xResult = "12" Then 'Cancelled by User
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Cancelled by User"
                    ElseIf xResult = "13" Then 'Timeout
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Timed out on User Input"
                    ElseIf xResult = "14" Then 'Transaction / Function not completed
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Transaction/Function Not Completed"
                    ElseIf xResult = "15" Then 'Batch Empty
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Batch Empty"
                    ElseIf xResult = "16" Then 'Decline by Merchant
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Declined by Merchant"
                    ElseIf xResult = "30" Then 'Invalid ECR Parameter
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Invalid ECR Parameter"
                    ElseIf xResult = "95" Then 'Terminal Busy or in Stand Alone Mode
                        r.xResult = "E"
                        r.xStatus = "Error"
                        r.xError = "Terminal busy or in Stand-Alone mode"
                    Else
                        r.xResult = "D"
                        r.xStatus = "Declined"
                        ' An unlisted status is reported as a decline, showing the value of tag
                        ' 101.
                        r.xError = $"Transaction Status Unknown: {xDictionary("101")}"
                    End If

                    Dim tmpCommandType As String = ""
                    tmpCommandType = xDictionary.TryGetValue("100")
                    ' GetCommandType throws on a missing or unknown tag 100, so even an approved
                    ' stored response then comes back as a contact-support response.
                    r.xCommandType = GetCommandType(tmpCommandType)

                    r.xTag9A = xDictionary.TryGetValue("102")
                    r.xTag9F21 = xDictionary.TryGetValue("103") 'Time

                    r.xInvoice = xDictionary.TryGetValue("110")
                    r.xCardType = xDictionary.TryGetValue("300")
                    r.xMaskedCardNumber = xDictionary.TryGetValue("302")
                    r.xTransactionMode = CardEntryMode(xDictionary.TryGetValue("306"))

                    r.xTID = xDictionary.TryGetValue("601")

                    ' The receipt's properties are copied into a new dictionary, the form that
                    ' Transaction returns to its caller.
                    Return New solvodexDictionary(r, solvodexDictionary.EnumListTypes.Properties).ToCopy(True)
                Else
                    Logger.Log("Previous transaction response could not be retrieved", "TryGetPreviousStoredTransaction")

                    Throw New InvalidValueException("Previous transaction response could not be retrieved")
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "TryGetPreviousStoredTransaction")
                ' Every failure, including mismatches and the partial-approval status, is returned
                ' with its message prefixed, for example Contact support to verify status: Amount
                ' Mismatch On Timeout Response Retrieval.
                Return ExceptionResponse(New Exception($"Contact support to verify status: {ex.Message}"))
            Finally
                Logger.Log("Exit", "TryGetPreviousStoredTransaction")
            End Try
        End Function

    End Class

End Module
End Namespace
