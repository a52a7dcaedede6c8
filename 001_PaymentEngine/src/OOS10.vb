Imports ralroRex

Namespace PaymentEngine
    Module OOS10

        ''' <summary>
        ''' A response has a 5-character length prefix, then key^value pairs, each followed by "^".
        ''' For example, "00021transactiontype^ping^" gives transactiontype=ping. An odd number of
        ''' items throws on the missing value.
        ''' </summary>
        Private Function ResponseToDictionary(Response As String) As ralroRex.solvodexDictionary
            Try
                Logger.Log("Enter",)
                Logger.Log("Response:" & Response,)
                Dim xList = Response.Remove(0, 5).Trim().Split("^"c).ToList
                ' Drops the empty item that Split leaves after the trailing delimiter.
                xList.RemoveAt(xList.Count - 1)
                Dim xDictionary As New ralroRex.solvodexDictionary
                ' Even indexes are keys and odd indexes are the values that follow them.
                For i = 0 To xList.Count - 1 Step 2
                    xDictionary.Add(xList(i), xList(i + 1))
                Next
                Return xDictionary
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit",)
            End Try
        End Function

        Partial Friend Class Device_OOS10
            Implements IDevice, IDevice_IP, IDevice_OOS, IDevice_OOS_Refnum, IDevice_InternalReceiptHandling, IDevice_Description, IDevice_Validate

            Private _MySettings As PaymentEngineSettings

            Private MyTimeoutPath As String
            Private MyIdentifier As String
            Const Delimiter As String = "^"

            Private Property Settings As PaymentEngineSettings Implements IDevice.Settings
                Get
                    Return _MySettings
                End Get
                Set(value As PaymentEngineSettings)
                    _MySettings = value
                End Set
            End Property

            Private Function GetSerialNumber() As String
                Try
                    Logger.Log("Enter",)
                    Dim mdic As ralroRex.solvodexDictionary = ResponseToDictionary(GetData(BuildRequest("transactiontype" & Delimiter & "ping" & Delimiter)))
                    ' The result is "serial:merchantid". A missing key leaves its side empty.
                    Return $"{mdic.TryGetValue("terminalserialnumber")}:{mdic.TryGetValue("merchantid")}"
                Catch ex As Exception
                    Throw Logger.LogException_LogOnly(ex)
                Finally
                    Logger.Log("Exit",)
                End Try
            End Function

            Public Function BuildRequest(ByVal Request As ralroRex.solvodexList) As String
                ' Each item, including the last, is followed by the delimiter, matching what
                ' ResponseToDictionary strips.
                Return BuildRequest(Request.ToJoin(Delimiter) & Delimiter)
            End Function

            Public Function BuildRequest(ByVal Request As String) As String
                ' Prefixes the character count as five digits. For example,
                ' "transactiontype^ping^" (21 characters) becomes "00021transactiontype^ping^".
                Dim ret = Request.Count.PadWithZeroesToLength(5) & Request
                Logger.Log("Request: " & ret,)
                Return ret
            End Function

            Private Function GetCommand(commandType As ralroRex.xGateway.EnumCommandType) As String
                Select Case commandType
                    Case ralroRex.xGateway.EnumCommandType.CC_Sale
                        Return "sale"
                    Case ralroRex.xGateway.EnumCommandType.CC_Credit
                        Return "refund"
                    ' VoidRefund is sent to the terminal as a plain void.
                    Case ralroRex.xGateway.EnumCommandType.CC_Void, ralroRex.xGateway.EnumCommandType.CC_VoidRefund
                        Return "void"
                    Case ralroRex.xGateway.EnumCommandType.Report_Batch
                        Return "settlementreport"
                    Case Else
                        Throw New NotSupportedException("Unsupported Command: " & commandType.ToString())
                End Select
            End Function

            Public Sub Send(Data As String)
                Send(Data.ToBytes_UTF8)
            End Sub

            Public Function GetData(ByVal Data As String) As String
                Return GetData(Data.ToBytes_UTF8).ToChrW
            End Function

            Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
                Return "FD-Canada"
            End Function

            Public Function DefaultPort() As String Implements IDevice_IP.DefaultPort
                Return "9999"
            End Function

            ''' <summary>
            ''' The unframed link Send uses, kept in the device cache for these settings (GetData opens
            ''' one of its own for each exchange).
            ''' </summary>
            Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
                TryAddOrUpdatePinPad(Settings, New xIP.IP(Settings, False, False, False, Nothing))
            End Sub

            Public Sub Send(ByVal Data As Byte())
                PinPad(Settings).Send(Data)
            End Sub

            ''' <summary>
            ''' Sends Data and waits up to the device timeout for the whole reply: five digits giving
            ''' the length of what follows, then that many characters. Each exchange has a link of its
            ''' own, closed after it as OOS2 does, so a reply that comes after its request gave up is
            ''' not read by the next one.
            ''' </summary>
            Public Function GetData(ByVal Data As Byte()) As Byte()
                Dim Link As New xIP.IP(Settings, False, False, False, Nothing)
                Try
                    Return Link.SendV2(Data, Function(Comm, Reply) Reply.Length >= 5 AndAlso Reply.Length >= 5 + NzInt(Reply.GetString(Nothing).Substring(0, 5), 0), Settings.Device_Timeout)
                Finally
                    Link.Close()
                End Try
            End Function

            ''' <summary>
            ''' Sends Command as the transaction type and returns the terminal's reply as received.
            ''' </summary>
            Public Function SendCommand(ByVal Command As String) As String Implements IDevice_OOS.SendCommand
                Return GetData(BuildRequest("transactiontype" & Delimiter & Command & Delimiter))
            End Function

            ''' <summary>
            ''' Sends the transaction type, amount, invoice and (for a void) the reference number, and
            ''' turns the terminal's reply into the engine's result: approved when its response code is
            ''' 00, otherwise declined with the terminal's message, with the terminal's reference
            ''' number and approval code. The terminal prints the receipts. Any failure comes back as
            ''' an error result.
            ''' </summary>
            Public Function Transaction(WorkerBee As ComponentModel.BackgroundWorker, Request As xTransaction.Request, IsDebit As Boolean) As ralroRex.solvodexDictionary Implements IDevice_OOS.Transaction
                Try
                    Logger.Log("Enter",)
                    Dim Fields As New ralroRex.solvodexList From {"transactiontype", GetCommand(Request.xCommandType), "amount", Request.xAmount.ToString("0.00"), "invoicenumber", Request.xInvoice}
                    ' The caller holds the gateway's reference number (the engine gives it in place of
                    ' the terminal's), so the terminal's own is read from the gateway's record; a
                    ' number the gateway has no record of is taken as the terminal's own.
                    If Request.xRefNum <> 0 Then
                        Dim original = modOOS.GetOriginalTransaction(Settings, Request.xRefNum)
                        Dim terminalRefNum = If(original.Count > 0, Nz(original(0)("xOOSRefnum"), ""), "")
                        Fields.AddRange({"referencenumber", Nz(terminalRefNum, Request.xRefNum.ToString)})
                    End If

                    Dim Reply = ResponseToDictionary(GetData(BuildRequest(Fields)))
                    Dim Approved = Reply.TryGetValue("responsecode") = "00"
                    Dim r As New xGateway.Receipt With {
                        .xCommandType = Request.xCommandType,
                        .xResult = If(Approved, "A", "D"),
                        .xStatus = If(Approved, xGateway.xStatus_Approved, xGateway.xStatus_Declined),
                        .xError = If(Approved, "", Nz(Reply.TryGetValue("responsemessage"), xGateway.xStatus_Declined)),
                        .xAmount = Request.xAmount.ToString("0.00"),
                        .xAuthAmount = If(Approved, Request.xAmount.ToString("0.00"), "0.00"),
                        .xInvoice = Request.xInvoice,
                        .xRefNum = Reply.TryGetValue("referencenumber"),
                        .xAuthCode = Reply.TryGetValue("approvalcode")
                    }
                    Return New ralroRex.solvodexDictionary(r, ralroRex.solvodexDictionary.EnumListTypes.Properties).ToCopy(True)
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    Return xGateway.ExceptionResponse(ex)
                Finally
                    Logger.Log("Exit",)
                End Try
            End Function

            ''' <summary>
            ''' The terminal's serial number and merchant ID, read once per driver.
            ''' </summary>
            Public Function Identifier() As String Implements IDevice_Validate.Identifier
                If MyIdentifier Is Nothing Then MyIdentifier = GetSerialNumber()
                Return MyIdentifier
            End Function

            Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
                ValidateOOSIdentifier(Settings, Identifier())
            End Sub

        End Class
    End Module
End Namespace
