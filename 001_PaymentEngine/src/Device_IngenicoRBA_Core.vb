Option Compare Text

Imports ralroRex
Imports ralroRex.xEMV

Namespace PaymentEngine
    Partial Friend MustInherit Class Device_IngenicoRBA_Core
        Implements IDevice
        Implements IDevice_Serial, IDevice_IP,
            IDevice_EMV,
            IDeviceEmvPinCvm,
            IDeviceEmvQuickChip,
            IDevice_Swipe,
            IDevice_Pin,
            IDevice_Cancel,
            IDevice_Welcome,
            IDevice_CloseConnection,
            IDevice_Passthrough,
            IDevice_Validate,
            IDevice_Download,
            IDevice_ShowMessage,
            IDevice_Cashback,
            IDeviceConfig_IsDefault

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

#Region "Connection"

        ''' <summary>
        ''' Registers the serial link for the terminal: messages framed with STX, ETX and LRC.
        ''' </summary>
        Public Sub InstantiateSerial() Implements IDevice_Serial.InstantiateSerial
            If MySettings.Internal.Debug_Comm_V2 Then
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort_v2(MySettings, True, False, Nothing))
            Else
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort(MySettings, True, False, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Registers the network link for the terminal, framed as on the serial link.
        ''' </summary>
        Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
            If MySettings.Internal.Debug_Comm_V2 Then
                TryAddOrUpdatePinPad(MySettings, New xIP.IP_v2(MySettings, True, False, False, Nothing))
            Else
                TryAddOrUpdatePinPad(MySettings, New xIP.IP(MySettings, True, False, False, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Closes the link; the next message opens it again.
        ''' </summary>
        Public Sub CloseConnection() Implements IDevice_CloseConnection.CloseConnection
            Try
                Logger.Log("Enter", "CloseConnection")

                TryCast(PinPad(MySettings), xComm_Core)?.Close()
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "CloseConnection")
            Finally
                Logger.Log("Exit", "CloseConnection")
            End Try
        End Sub

        Public Sub Send(Data() As Byte) Implements IDevice_Passthrough.Send
            PinPad(MySettings).Send(Data)
        End Sub

        Public Function GetData(Data() As Byte) As Byte() Implements IDevice_Passthrough.GetData
            Return PinPad(MySettings).GetData(Data)
        End Function

        ''' <summary>
        ''' Sends a message that the terminal only acknowledges.
        ''' </summary>
        Private Sub Send(Message As String)
            PinPad(MySettings).Send(Message)
        End Sub

        ''' <summary>
        ''' Waits, up to the device timeout, for the terminal's next message.
        ''' </summary>
        Private Function ReadReply() As String
            Return PinPad(MySettings).GetData("", MySettings.Device_Timeout)
        End Function

        ''' <summary>
        ''' Sends a request and returns the terminal's reply; a reply whose status is not "0"
        ''' throws.
        ''' </summary>
        Private Function Run(Message As String) As String
            Dim Reply As String = PinPad(MySettings).GetData(Message, MySettings.Device_Timeout)
            If ReplyStatus(Reply) <> "0" Then Throw New DeviceException($"Request {Message.xLeft(3)} Failed ({Reply.xLeft(5)})")
            Return Reply
        End Function

#End Region

#Region "Identifier"

        ''' <summary>
        ''' The terminal's serial number: the last field of its unit data.
        ''' </summary>
        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            Try
                Logger.Log("Enter", "Identifier")

                Return PinPad(MySettings).GetData(UnitData_07(), MySettings.Device_Timeout).xMid(4).Split(CharFS).Last
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Identifier")
            Finally
                Logger.Log("Exit", "Identifier")
            End Try
        End Function

        ''' <summary>
        ''' Checks the terminal's serial number against the one kept for it, in the form chip reads
        ''' carry it in tag 9F1E (its last eight characters, as hex). When initialization is
        ''' required, the terminal's serial number is kept first.
        ''' </summary>
        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            Dim terminalSerial = Identifier()
            Dim serialNumber = SerialNumberTag(terminalSerial)
            If MySettings.Internal.PE_Initialize = "Required" Then
                MySettings.Internal.Device_SerialNumber = terminalSerial
                MySettings.Internal.xTag9F1E = serialNumber
                MySettings.Internal.PE_Initialize = ""
                MySettings.Internal.Save()
            End If
            SetSerialNum(MySettings, serialNumber)
        End Sub

#End Region

#Region "Screens"

        ''' <summary>
        ''' Puts the terminal online, on its welcome screen.
        ''' </summary>
        Public Sub ShowWelcomeScreen() Implements IDevice_Welcome.ShowWelcomeScreen
            Send(Online_01())
        End Sub

        Public Sub ShowMessage(Line1 As String, Optional Line2 As String = "", Optional Line3 As String = "", Optional Line4 As String = "") Implements IDevice_ShowMessage.ShowMessage
            Send(Message_24({Line1, Line2, Line3, Line4}))
        End Sub

        ''' <summary>
        ''' Resets the terminal, which ends what it is doing. A failure returns False.
        ''' </summary>
        Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
            Try
                Logger.Log("Enter", "TryCancelRequest")

                Send(Reset_10())
                Return True
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "TryCancelRequest")
                Return False
            Finally
                Logger.Log("Exit", "TryCancelRequest")
            End Try
        End Function

        ''' <summary>
        ''' Asks for the cashback amount in cents and returns it in dollars.
        ''' </summary>
        Public Function PromptForCashback(Amount As Decimal, CardNumber As String) As Decimal Implements IDevice_Cashback.PromptForCashback
            Try
                Logger.Log("Enter", "PromptForCashback")

                Return NzDec(Run(NumericInput_21("Cashback Amount")).xMid(5), 0D) / 100
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "PromptForCashback")
            Finally
                Logger.Log("Exit", "PromptForCashback")
            End Try
        End Function

        ''' <summary>
        ''' Captures the signature (three-byte ASCII points after the status) and returns it in
        ''' Base64: the points themselves when three-byte ASCII is asked for, else drawn as a PNG.
        ''' An answer with no point (pen lifts, "p", at most) is no signature: "".
        ''' </summary>
        Protected Friend Function Signature_Core(WorkerBee As System.ComponentModel.BackgroundWorker, Message As String, Optional SignatureFormat As SignatureRequest.SignatureFormat = SignatureRequest.SignatureFormat.PNG) As String
            Try
                Logger.Log("Enter", "Signature_Core")

                Dim Points As Byte() = Run(Signature_20(Message)).xMid(5).ToBytes_UTF8
                If Points.All(Function(b) b = &H70) Then Return ""
                If SignatureFormat = SignatureRequest.SignatureFormat.THREEBA Then Return Convert.ToBase64String(Points)
                xThreeByteAscii.Load(Points, Points.Length, True)
                xThreeByteAscii.Resize(140, 210)
                Return ralroRex.Forms.solvodexCoreF.ImageToBase64(xThreeByteAscii.Draw, System.Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Signature_Core")
            Finally
                Logger.Log("Exit", "Signature_Core")
            End Try
        End Function

#End Region

#Region "Swipe/Pin"

        ''' <summary>
        ''' Asks for a swipe and returns the tracks read as a dictionary string (xMagstripe).
        ''' </summary>
        Public Function Swipe(WorkerBee As System.ComponentModel.BackgroundWorker, Amount As Decimal) As String Implements IDevice_Swipe.Swipe
            Try
                Logger.Log("Enter", "Swipe")

                Send(Reset_10())
                Return ParseCardRead(PinPad(MySettings).GetData(CardRead_23_87(False, "Please Swipe Card", ""), MySettings.Device_Timeout)).ToString
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Swipe")
            Finally
                Logger.Log("Exit", "Swipe")
            End Try
        End Function

        ''' <summary>
        ''' Shows the amount, asks for the PIN of cardNumber and returns the PIN block and KSN; "" when
        ''' the customer cancels or the prompt times out.
        ''' </summary>
        Public Function Pin(WorkerBee As System.ComponentModel.BackgroundWorker, Amount As Decimal, CardNumber As String, isCardNumberEncrypted As Boolean, Command As String) As String Implements IDevice_Pin.Pin
            Try
                Logger.Log("Enter", "Pin")

                Send(Amount_13(Amount))
                Dim Reply As String
                Try
                    Reply = PinPad(MySettings).GetData(PinEntry_31(CardNumber), MySettings.Device_Timeout)
                Catch ex As TimeoutException
                    Reply = ""
                End Try
                ' A cancel or timeout gives no PIN block, which the engine takes as a failed PIN entry.
                If ReplyStatus(Reply) <> "0" Then Return ""
                ' The PIN reader takes a 73. reply whole (it drops its zero padding itself).
                Return xSerial.ParsePin(If(Reply.StartsWith("73."), Reply, Reply.xMid(5)))
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Pin")
            Finally
                Logger.Log("Exit", "Pin")
            End Try
        End Function

        ''' <summary>
        ''' When the card asked for an online PIN (9F34, first byte, low six bits 2) and none was
        ''' taken yet, asks for it for the card number of the chip's track (tag 57) and adds it as
        ''' xDUKPT. A cancelled or timed-out PIN entry throws, as the card cannot go on without it.
        ''' </summary>
        Public Function PinCvm(WorkerBee As System.ComponentModel.BackgroundWorker, Amount As Decimal, IsNegativeAmount As Boolean, Data As solvodexDictionary, Command As String) As solvodexDictionary Implements IDeviceEmvPinCvm.PinCvm
            Dim Tag9F34 As String = Data.TryGetValue("xTag9F34")
            If Data.TryGetValue("xDUKPT") = "" AndAlso Tag9F34 <> "" AndAlso (Tag9F34.HexToBytes()(0) And &H3F) = 2 Then
                Data("xDUKPT") = Pin(WorkerBee, Amount, solvodexParse.solvodexParse.CreditCard(Data.TryGetValue("xMagstripe"), True).CardNumber, False, Command)
                If Data("xDUKPT") = "" Then Throw New Exception_Info("Pin Cancelled")
            End If
            Return Data
        End Function

#End Region

#Region "EMV"

        ''' <summary>
        ''' Starts a sale (a return for a negative amount) for Amount and waits for the card. A
        ''' chip card's tags (33.02, then 33.03, the authorization request) come back with its
        ''' serial number checked (the kept one when the reply has no 9F1E) and tag 57's track as
        ''' xMagstripe; a swipe comes back as xMagstripe.
        ''' </summary>
        Public Function Insert(WorkerBee As System.ComponentModel.BackgroundWorker, Request As xTransaction.Request, Amount As Decimal, IsNegativeAmount As Boolean, IsDebit As Boolean) As solvodexDictionary Implements IDevice_EMV.Insert
            Try
                Logger.Log("Enter", "Insert")

                Send(Reset_10())
                Send(CommandType_14(If(IsNegativeAmount, ".03", ".01")))
                Send(PaymentType_04(If(IsDebit, "A", "B"), Amount))
                Send(Amount_13(Amount, Request.xCashbackAmount))
                Send(CardRead_23_87(False, "Insert, Swipe or Tap Card", ""))

                Dim Data As New solvodexDictionary
                Do
                    If WorkerBee IsNot Nothing AndAlso WorkerBee.CancellationPending Then Throw New Exception_Info("Aborting")

                    Dim Reply As String = ReadReply()
                    Select Case Reply.xLeft(5)
                        Case "33.02"
                            Data.AddOrUpdateRange(New Response(Reply).TLVs)
                        Case "33.03"
                            Data.AddOrUpdateRange(New Response(Reply).TLVs)
                            Dim serialNumber = Data.TryGetValue("xTag9F1E")
                            SetSerialNum(MySettings, serialNumber)
                            Data("xTag9F1E") = serialNumber
                            Data("xMagstripe") = solvodexParse.solvodexParse.xTag57ToMagstripe(Data.TryGetValue("xTag57").ToUpper)
                            Return Data
                        Case Else
                            If Reply.StartsWith("23.") OrElse Reply.StartsWith("87.") Then Return ParseCardRead(Reply)
                    End Select
                Loop
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Insert")
            Finally
                Logger.Log("Exit", "Insert")
            End Try
        End Function

        ''' <summary>
        ''' Gives the card the host's answer (HostResponse_EMV).
        ''' </summary>
        Public Function HostResponse(Request As xTransaction.Request, ByRef Response As xGateway.Transaction.Response, HostDecision As EnumHostDecision) As EnumCryptogram Implements IDevice_EMV.HostResponse
            Return HostResponse_EMV(Me, Request, Response, HostDecision)
        End Function

        ''' <summary>
        ''' Sends the issuer script to the terminal as tag data for the authorization response.
        ''' </summary>
        Public Sub HostResponse_IssuerScript(ScriptTagName As String, ScriptTagData As String) Implements IDevice_EMV.HostResponse_IssuerScript
            Send(TagData_33_09("33.04", hTag(ScriptTagName, ScriptTagData)))
        End Sub

        Public Sub HostResponse_ChangeAuthAmount(AuthAmount As Decimal) Implements IDevice_EMV.HostResponse_ChangeAuthAmount
            Send(Amount_13(AuthAmount))
        End Sub

        ''' <summary>
        ''' Sends the authorization response (33.04) and returns the tags of the terminal's
        ''' confirmation (33.05).
        ''' </summary>
        Public Function HostResponse_2GAC(Tag8A As String, Tag91 As String, HostDecision As EnumHostDecision) As modPaymentEngine.HostResponse_2GAC Implements IDevice_EMV.HostResponse_2GAC
            Try
                Logger.Log("Enter", "HostResponse_2GAC")

                Send(Authorization_33_04(Tag8A, Tag91, HostDecision))
                Dim Reply As String
                Do
                    Reply = ReadReply()
                Loop Until Reply.StartsWith("33.05")
                Return New Response(Reply).TLVs.ToClass(New modPaymentEngine.HostResponse_2GAC, Nothing, solvodexDictionary.EnumListTypes.Fields)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "HostResponse_2GAC")
            Finally
                Logger.Log("Exit", "HostResponse_2GAC")
            End Try
        End Function

        ''' <summary>
        ''' Asks for the card to be removed (Line1 and Line2, or "Please Remove Card").
        ''' </summary>
        Public Sub RemoveCard(Optional Line1 As String = "", Optional Line2 As String = "", Optional ShowMessageIfCardRemoved As Boolean = False) Implements IDevice_EMV.RemoveCard
            ShowMessage(If(Line1 = "", "Please Remove Card", Line1), Line2)
        End Sub

#End Region

#Region "Download"

        Private Const DownloadBlockSize As Integer = 4000

        ''' <summary>
        ''' Writes the file to the terminal in blocks of DownloadBlockSize bytes, each 8-bit encoded
        ''' after its head (FileWrite_62); every block must be accepted.
        ''' </summary>
        Public Sub Download(SourceData() As Byte, Name_CaseSensitive As String, Timeout As Integer) Implements IDevice_Download.Download
            Try
                Logger.Log("Enter", "Download")

                Dim TotalNumberOfBlocks As Integer = Math.Max(1, CInt(Math.Ceiling(SourceData.Length / DownloadBlockSize)))
                For BlockNumber = 1 To TotalNumberOfBlocks
                    Dim BlockType As String = If(IsOnlyBlock(TotalNumberOfBlocks), "O", If(IsFirstBlock(BlockNumber), "F", If(IsLastBlock(BlockNumber, TotalNumberOfBlocks), "L", "N")))
                    Dim Block As Byte() = SourceData.Skip((BlockNumber - 1) * DownloadBlockSize).Take(DownloadBlockSize).ToArray
                    Dim Reply As String = PinPad(MySettings).GetData(FileWrite_62(BlockType, Name_CaseSensitive).ToBytes_UTF8.Concat(IngenicoEncode_8Bit(Block)).ToArray, Timeout).ToChrW
                    If ReplyStatus(Reply) <> "0" Then Throw New DeviceException($"File Write Failed (Block {BlockNumber} of {TotalNumberOfBlocks}: {Reply.xLeft(5)})")
                Next
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Download")
            Finally
                Logger.Log("Exit", "Download")
            End Try
        End Sub

#End Region

#Region "Utility"

        ''' <summary>
        ''' Checks if block is the first block.
        ''' </summary>
        ''' <returns>True if first block, false if no.</returns>
        Private Function IsFirstBlock(BlockNumber As Integer) As Boolean
            Return BlockNumber = 1
        End Function

        ''' <summary>
        ''' Checks if block is the only block.
        ''' </summary>
        ''' <returns>True if only block, false if no.</returns>
        Private Function IsOnlyBlock(TotalNumberOfBlocks As Integer) As Boolean
            Return TotalNumberOfBlocks = 1
        End Function

        ''' <summary>
        ''' Checks if block is the last block.
        ''' </summary>
        ''' <returns>True if last block, false if no.</returns>
        Private Function IsLastBlock(BlockNumber As Integer, TotalNumberOfBlocks As Integer) As Boolean
            Return BlockNumber = TotalNumberOfBlocks
        End Function

        'REFERENCE FILE: ingenico-rba_send_8_bit_requests_on_de30_de31_vp3300_vp5300_a930_v21g.pdf

        ''' <summary>
        ''' Send over TLV and other data using 8-bit code
        ''' </summary>
        ''' <remarks>
        ''' Send data as-is (without Base16 encoding).<br/>
        ''' If one of the encoded bytes is less than 0x20, then the byte shall be sent as the sequence [0xFF 0x20+byte].<br/>
        ''' If one of the encoded bytes is 0xFF then the byte shall be sent as the sequence [0xFF 0xFF].</remarks>
        Public Function IngenicoEncode_8Bit(MyBytes() As Byte) As List(Of Byte)
            Try
                Logger.Log("Enter", "IngenicoEncode_8Bit")

                Dim Data As New List(Of Byte)

                For Each MyByte As Byte In MyBytes
                    Select Case MyByte
                        Case Is < &H20
                            Data.Add(&HFF)
                            Data.Add(CByte(&H20 + MyByte))
                        Case &HFF
                            Data.Add(&HFF)
                            Data.Add(MyByte)
                        Case Else
                            Data.Add(MyByte)
                    End Select
                Next

                Return Data

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "IngenicoEncode_8Bit")
            Finally
                Logger.Log("Exit", "IngenicoEncode_8Bit")
            End Try
        End Function

        Public Overridable Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "12000"
        End Function

        Friend Sub Log(Load As String, Contact As Boolean)
        End Sub

        Friend Function IngenicoAIDFormat(MyValue() As Byte) As String
            Return ToHex(MyValue).Replace("-", " ")
        End Function

        Private Function Node_AID(Tag As String, Value As String) As String
            Return _
("            <node tag=""0x{T}""> {V} </node>" & vbCrLf) _
            .Replace("{T}", Tag) _
            .Replace("{V}", ToHex(HexToBytes(Value)).Replace("-", " "))
        End Function

        Private Function VisaSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            'Mobile
            List.Add(Node_AID("9F66", AID.TTQ))
            List.Add(Node_AID("9FA15D", ToHex(AID.GroupName)))
            List.Add(Node_AID("9F91831E", "01"))

            Return List
        End Function

        Private Function DiscoverSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            Select Case AID.AID
                Case "A0000001523010"
                    List.Add(Node_AID("9F66", AID.TTQ))
                    List.Add(Node_AID("9F09", AID.AVN_Primary))
                    List.Add(Node_AID("9F33", AID.CtlsTermCap))
                Case "A0000001524010", "A0000003241010"
                    List.Add(Node_AID("9FA15D", ToHex(AID.GroupName)))
                    List.Add(Node_AID("9F1A", AID.CurrCode.PadLeft(4, "0"c)))
            End Select

            Return List
        End Function

        Private Function AmexSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            List.Add(Node_AID("9F1B", AID.CtlsFloorLimit.xRight(8)))
            List.Add(Node_AID("9F918200", "00 3C"))
            List.Add(Node_AID("9F91820A", AID.AVN_Primary))
            List.Add(Node_AID("9F33", AID.CtlsTermCap))
            List.Add(Node_AID("9F6D", "C0"))

            Return List
        End Function

#End Region

    End Class
End Namespace
