Imports ralroRex

Namespace PaymentEngine
Module PVM
    ''' <summary>
    ''' PVM - Deprecated
    ''' </summary>
    Partial Friend Class Device_PVM
        Implements IDevice,
                           IDevice_IP, IDevice_OOS, IDevice_InternalReceiptHandling,
                           IDevice_Cancel, IDevice_Validate, IDeviceConfig_IsDeprecated

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
            If MySettings.Internal.Debug_Comm_V2 Then
                TryAddOrUpdatePinPad(MySettings, New xIP.IP_v2(MySettings, False, False, False, Nothing))
            Else
                TryAddOrUpdatePinPad(MySettings, New xIP.IP(MySettings, False, False, False, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Sends the command and its fields as one XML request (Command first) and returns the
        ''' terminal's XML reply.
        ''' </summary>
        Private Function PVM_GetText(Command As String, Fields As solvodexDictionary) As String
            Dim request As New solvodexDictionary("Command", Command)
            If Fields IsNot Nothing Then
                For Each field In Fields
                    request(field.Key) = field.Value
                Next
            End If
            Return PinPad(MySettings).GetData(request.ToXML("Request").ToString, MySettings.Device_Timeout)
        End Function

        ''' <summary>
        ''' Runs the request's command on the terminal for its amount (and the record to void) and
        ''' returns the terminal's answer as a gateway reply: result (A, D or E) and status, error,
        ''' authorization, card and the terminal's record number (xRefNum, which a void sends back
        ''' as RecNum). A failure comes back as an error reply, as from the other terminals.
        ''' </summary>
        Public Function Transaction(WorkerBee As System.ComponentModel.BackgroundWorker, Request As xTransaction.Request, IsDebit As Boolean) As solvodexDictionary Implements IDevice_OOS.Transaction
            Try
                Logger.Log("Enter", "Transaction")
                Dim fields As New solvodexDictionary("Amount", Request.xAmount.ToString("0.00"))
                If Request.xRefNum <> 0 Then fields("RecNum") = CStr(Request.xRefNum)
                Dim reply As New solvodexDictionary
                reply.FromXML(PVM_GetText(GetCommand(Request.xCommandType), fields))
                Dim result = reply.ToClass(New P, Nothing, solvodexDictionary.EnumListTypes.Fields)

                Dim ReturnValue As New solvodexDictionary
                ReturnValue("xStatus") = If(result.Result.ToUpper = "APPROVED", "Approved", If(result.Result.ToUpper = "DECLINED", "Declined", "Error"))
                ReturnValue("xResult") = ReturnValue("xStatus").Substring(0, 1)
                ' The terminal's text names the outcome; only a refusal carries it as the error.
                ReturnValue("xError") = If(ReturnValue("xResult") = "A", "", result.ResultText)
                ReturnValue("xErrorCode") = result.ErrorCode
                ReturnValue("xAuthCode") = result.Authorization
                ReturnValue("xAuthAmount") = result.AuthAmt
                ReturnValue("xMaskedCardNumber") = result.CardNumber
                ReturnValue("xCardType") = result.CardType
                ReturnValue("xRefNum") = result.RecNum
                Return ReturnValue
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "Transaction")
                Return xGateway.ExceptionResponse(ex)
            Finally
                Logger.Log("Exit", "Transaction")
            End Try
        End Function

        Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
            Try
                SendCommand("CANCEL")
                Return True
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "TryCancelRequest")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The terminal's serial number.
        ''' </summary>
        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            Return SendCommand("SERIALNUMBER")
        End Function

        ''' <summary>
        ''' Initializes the host and the pinpad when initialization is required, recording the
        ''' terminal's serial number, then checks the terminal against it.
        ''' </summary>
        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            If MySettings.Internal.PE_Initialize = "Required" Then
                InitializeDevice()
                MySettings.Internal.xTag9F1E = Identifier()
                MySettings.Internal.PE_Initialize = ""
                MySettings.Internal.Save()
            End If
            MySettings.Validate_Identifier(8, Identifier(), False, PinPad(MySettings), Nothing)
        End Sub

        ''' <summary>
        ''' The host is initialized before the pinpad, and the final sleep blocks the calling thread
        ''' for ten seconds.
        ''' </summary>
        Private Sub InitializeDevice()
            Logger.Log("HOST", "InitializeDevice")
            SendCommand("INITHOST")
            Logger.Log("PINPAD", "InitializeDevice")
            SendCommand("INITPINPAD")
            Threading.Thread.Sleep(10000)
        End Sub

        ''' <summary>
        ''' The reply is parsed as XML and only its ResultText entry is returned. On any error the
        ''' exception is logged and the logger's returned exception is thrown. The exit entry is
        ''' logged either way.
        ''' </summary>
        Public Function SendCommand(Command As String) As String Implements IDevice_OOS.SendCommand
            Try
                Logger.Log("Enter", "SendCommand")

                Dim _XML As New solvodexDictionary
                _XML.FromXML(PVM_GetText(Command, Nothing).ToString)
                Return _XML("ResultText")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "SendCommand")
            Finally
                Logger.Log("Exit", "SendCommand")
            End Try
        End Function


        ''' <summary>
        ''' Maps each command type to the terminal's command text. Ebtfs_Void and Ebtcb_Void both
        ''' send EBTVOID, and any type not listed throws.
        ''' </summary>
        Private Function GetCommand(CommandType As xGateway.EnumCommandType) As String
            Select Case CommandType
                Case xGateway.EnumCommandType.CC_Sale
                    Return "CCSALE"
                Case xGateway.EnumCommandType.CC_Void
                    Return "CCVOID"
                Case xGateway.EnumCommandType.CC_Credit
                    Return "CCREFUND"
                Case xGateway.EnumCommandType.Ebtfs_Sale
                    Return "EBTFOODSALE"
                Case xGateway.EnumCommandType.Ebtfs_Return
                    Return "EBTFOODREFUND"
                Case xGateway.EnumCommandType.Ebtfs_Balance
                    Return "EBTFOODBALANCE"
                Case xGateway.EnumCommandType.Ebtfs_Voucher
                    Return "EBTFOODVOUCHERSALE"
                Case xGateway.EnumCommandType.Ebtfs_Void
                    Return "EBTVOID"
                Case xGateway.EnumCommandType.Ebtcb_Cash
                    Return "EBTWITHDRAWAL"
                Case xGateway.EnumCommandType.Ebtcb_Sale
                    Return "EBTCASHSALE"
                Case xGateway.EnumCommandType.Ebtcb_Balance
                    Return "EBTCASHBALANCE"
                Case xGateway.EnumCommandType.Ebtcb_Void
                    Return "EBTVOID"
                Case xGateway.EnumCommandType.CC_Settle
                    Return "BATCHCLOSE"
                Case Else
                    Throw (New Exception("Unsupported Type: " & CommandType.ToString))
            End Select
        End Function
        Public Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "9001"
        End Function

        ''' <summary>
        ''' Every reply field is held as text, including the amount and the error code.
        ''' </summary>
        Private Class P
            Public AuthAmt As String
            Public Authorization As String
            Public CardNumber As String
            Public ErrorCode As String
            Public Result As String
            Public Receipt As String
            Public ReceiptCustomer As String
            Public RecNum As String
            Public ResultText As String
            Public CardType As String
        End Class
    End Class
End Module
End Namespace
