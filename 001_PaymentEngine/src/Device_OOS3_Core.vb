Option Compare Text

Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.xGateway
Imports PaymentEngine.PAX

Namespace PaymentEngine
Partial Module OOS3

    ''' <summary>
    ''' A PAX terminal that runs the transaction itself (T00/T02/T04/T06 messages from xPAX). The
    ''' link is the cached one for the device's settings (or the host's IExternalComm), framed with
    ''' STX/ETX/LRC.
    ''' </summary>
    Partial Friend Class Device_OOS3_Core

        ''' <summary>
        ''' The terminal's serial number, read once per driver.
        ''' </summary>
        Private MyIdentifier As String

        ''' <summary>
        ''' The version the driver's own terminal commands (A02 variables) are sent as.
        ''' </summary>
        Protected Overridable ReadOnly Property PaxVersion As xPAX.ApiVersion
            Get
                Return xPAX.ApiVersion.v1_26
            End Get
        End Property

        Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
            TryAddOrUpdatePinPad(MySettings, GetPinPadConnectionDetails(MySettings))
        End Sub

        Public Sub InstantiateSerial() Implements IDevice_Serial.InstantiateSerial
            If MySettings.Internal.Debug_Comm_V2 Then
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort_v2(MySettings, True, False, Nothing))
            Else
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort(MySettings, True, False, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Runs the request on the terminal (debit when IsDebit or a PIN was asked for) and waits up
        ''' to the device timeout for its reply, which becomes the engine's result: approved,
        ''' declined or error by the terminal's response code, with the host's reference number,
        ''' auth code and amount. Any failure comes back as an error result.
        ''' </summary>
        Public Function Transaction(WorkerBee As BackgroundWorker, Request As xTransaction.Request, IsDebit As Boolean) As solvodexDictionary Implements IDevice_OOS.Transaction
            Try
                Logger.Log("Enter", "Transaction")

                ClearAnyPreviousCancelledTransactions()

                Dim PaxRequest As New xPAX.Request With {
                    .CommandType = Request.xCommandType,
                    .Invoice = Request.xInvoice,
                    .Amount = Request.xAmount,
                    .Tip = Request.xTip,
                    .Street = Request.xStreet,
                    .Zip = Request.xZip,
                    .AuthCode = Request.xAuthCode,
                    .EnableTipPrompt = MySettings.EnableTipPrompt,
                    .AllowDuplicate = Request.xAllowDuplicate
                }
                Dim Payload = xPAX.Payload(PaxRequest, MyEnablePin OrElse IsDebit, "", GetOriginalRefNum(Request))
                Dim Reply = PinPad(MySettings).GetData(Payload.ToJoin(CharFS).ToBytes, MySettings.Device_Timeout)
                Dim Response As New xPAX.Response(Reply.GetString(Nothing).Split(CharFS), Payload(0))

                Dim r As New Receipt With {
                    .xCommandType = Request.xCommandType,
                    .xAmount = Request.xAmount.ToString("0.00"),
                    .xInvoice = Request.xInvoice,
                    .xRefNum = Response.xRefnum,
                    .xAuthCode = Response.xAuthCode,
                    .xAuthAmount = If(Response.AmountInfo.ElementAtOrDefault(0).IsNullOrWhiteSpace, Request.xAmount.ToString("0.00"), FormatAmount(Response.AmountInfo(0))),
                    .xMaskedCardNumber = Response.AccountInfo.ElementAtOrDefault(0),
                    .xTransactionMode = GetCardEntryMode(Response.AccountInfo.ElementAtOrDefault(1)),
                    .xCardType = xPAX.GetCCType(Response.AccountInfo.ElementAtOrDefault(6)),
                    .CVM = xPAX.GetCVM(Response.AdditionalInfoDict.TryGetValue("CVM"))
                }
                Select Case CType(NzInt(Response.ResponseCode.ElementAtOrDefault(0), -1), ResponseCode)
                    Case ResponseCode.Ok
                        r.xResult = "A"
                        r.xStatus = xStatus_Approved
                        r.xBatch = TryGetCurrentBatch()
                    Case ResponseCode.Decline
                        r.xResult = "D"
                        r.xStatus = xStatus_Declined
                        r.xError = Nz(Response.xStatus, Response.ResponseMessage.ElementAtOrDefault(0))
                    Case Else
                        r.xResult = "E"
                        r.xStatus = xStatus_Error
                        r.xError = Nz(Response.ResponseMessage.ElementAtOrDefault(0), "Unknown Response")
                End Select

                Return New solvodexDictionary(r, solvodexDictionary.EnumListTypes.Properties).ToCopy(True)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "Transaction")
                Return ExceptionResponse(ex)
            Finally
                Logger.Log("Exit", "Transaction")
            End Try
        End Function

        ''' <summary>
        ''' The terminal's serial number, which the gateway records the terminal's transactions
        ''' under.
        ''' </summary>
        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            If MyIdentifier Is Nothing Then MyIdentifier = xPAX.GetVar(PinPad(MySettings), PaxVersion, xPAX.SerialNumberVariable)
            Return MyIdentifier
        End Function

        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            ValidateOOSIdentifier(MySettings, Identifier())
        End Sub

        ''' <summary>
        ''' Reads the serial number of the terminal at ipAddress over a link of its own, which is
        ''' closed again.
        ''' </summary>
        Public Function VerifySerialNumber(serialNumber As String, ipAddress As String) As Boolean Implements IDeviceIpVerifySerialNumber.VerifySerialNumber
            Dim Comm = GetPinPadConnectionDetails(MySettings.ForIpAddress(ipAddress))
            Try
                Return xPAX.GetVar(Comm, PaxVersion, xPAX.SerialNumberVariable) = serialNumber
            Finally
                TryCast(Comm, xComm_Core)?.Close()
            End Try
        End Function

        Public Sub Send(Data() As Byte) Implements IDevice_Passthrough.Send
            PinPad(MySettings).Send(Data)
        End Sub

        Public Function GetData(Data() As Byte) As Byte() Implements IDevice_Passthrough.GetData
            Return PinPad(MySettings).GetData(Data)
        End Function

        Public Sub CloseConnection() Implements IDevice_CloseConnection.CloseConnection
            TryCast(PinPad(MySettings), xComm_Core)?.Close()
        End Sub

        ''' <summary>
        ''' The terminal takes the PIN itself while it runs the transaction, so this gives no PIN
        ''' block; it makes the driver's next transaction a debit (PIN) one.
        ''' </summary>
        Public Function Pin(workerBee As BackgroundWorker, amount As Decimal, cardNumber As String, isCardNumberEncrypted As Boolean, command As String) As String Implements IDevice_Pin.Pin
            MyEnablePin = True
            Return ""
        End Function

        ''' <summary>
        ''' No reprint message for this terminal is known to the driver, so this reports Fail.
        ''' </summary>
        Public Function ReprintReceipt(request As xTransaction.Request) As String Implements IDevice_ReprintReceipt.ReprintReceipt
            Logger.Log("Reprint not available on this terminal", "ReprintReceipt")
            Return "Fail"
        End Function

        ''' <summary>
        ''' Has the terminal take a signature on its own screen (A20), reads its points back in
        ''' pieces (A08) and returns them drawn as a Base64 PNG. The points come as "x,y^x,y^...~",
        ''' with "0,65535" lifting the pen, the form solvodexCoreF.PointsToBitmap draws. The
        ''' terminal shows its own prompt, so Message is not sent. Points with no point but pen lifts
        ''' are no signature: "".
        ''' </summary>
        Protected Function Signature_Core(WorkerBee As BackgroundWorker, Message As String) As String
            Try
                Logger.Log("Enter", "Signature_Core")

                SignatureReply({"A20", PaxVersion.Description, "0", "", "", (MySettings.Device_Timeout \ 100).ToString}, MySettings.Device_Timeout)
                Dim Points As String = ""
                Do
                    Dim Reply = SignatureReply({"A08", PaxVersion.Description, Points.Length.ToString, "4000"}, 0)
                    Points &= Reply.ElementAtOrDefault(7)
                    If Nz(Reply.ElementAtOrDefault(7), "") = "" OrElse Points.Length >= NzInt(Reply.ElementAtOrDefault(5), 0) Then Exit Do
                Loop
                If Points.Replace("0,65535", "").Trim("^"c, "~"c) = "" Then Return ""
                Return ralroRex.Forms.solvodexCoreF.ImageToBase64(ralroRex.Forms.solvodexCoreF.PointsToBitmap(Points), System.Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Signature_Core")
            Finally
                Logger.Log("Exit", "Signature_Core")
            End Try
        End Function

        ''' <summary>
        ''' Sends a signature command and returns the reply's fields (status, command, version,
        ''' response code, message, then the command's own); a code other than OK throws.
        ''' </summary>
        Private Function SignatureReply(Command As String(), Timeout As Integer) As String()
            Dim Fields = PinPad(MySettings).GetData(Command.ToJoin(CharFS).ToBytes, Timeout).GetString(Nothing).Split(CharFS)
            If CType(NzInt(Fields.ElementAtOrDefault(3), -1), ResponseCode) <> ResponseCode.Ok Then Throw New PaxException($"{Command(0)}: {Fields.ElementAtOrDefault(4)}")
            Return Fields
        End Function

        ''' <summary>
        ''' The link the terminal is reached by (COM port, or IP address and port).
        ''' </summary>
        Private Function GetDeviceConnectionIdentifier() As String
            Return $"{MySettings.Device_COM_Port}{MySettings.Device_IP_Address}:{MySettings.Device_IP_Port}"
        End Function

        Private Function GetOriginalTransaction(RefNum As Long) As DataView
            Return modOOS.GetOriginalTransaction(MySettings, RefNum)
        End Function

        ''' <summary>
        ''' The terminal's open batch.
        ''' </summary>
        Private Function GetCurrentBatch() As Integer
            Return NzInt(xPAX.GetVar(PinPad(MySettings), PaxVersion, xPAX.BatchNumberVariable), 0)
        End Function

        ''' <summary>
        ''' The open batch an approved transaction went into, or "" when it cannot be read, so an
        ''' approval is never turned into an error by it.
        ''' </summary>
        Private Function TryGetCurrentBatch() As String
            Try
                Return GetCurrentBatch().ToString
            Catch ex As Exception
                Logger.LogIgnoredException(ex, "Batch left blank", "TryGetCurrentBatch")
                Return ""
            End Try
        End Function

    End Class

End Module
End Namespace
