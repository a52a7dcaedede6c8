Imports PaymentEngine

''' <summary>
''' One request per terminal family, made through the program's BaseRequest against a loopback
''' peer that answers in the family's own framing: the bytes the driver sent, and what it made of
''' the reply. The terminals that run the transaction themselves (PAX, OOS2, OOS10) are made without
''' the identifier check, which asks the gateway (oos:validate).
''' </summary>
Public Class DeviceTestsTerminals
    Implements IDisposable

    Private Const Address As String = "127.0.0.1"
    Private Const STX As Byte = &H2, ETX As Byte = &H3, ACK As Byte = &H6, Heartbeat As Byte = &H11
    Private Shared ReadOnly FS As String = ChrW(28)

    Public Sub New()
        LoopbackDevice.ForgetDeviceLinks()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LoopbackDevice.ForgetDeviceLinks()
    End Sub

    <Fact>
    Public Sub IngenicoRbaKeepsTheSerialNumberOnInitializationAndReadsCashbackInCents()
        Using peer = LoopbackDevice.Framed(Function(message) If(message = "07.", $"07.Maker{FS}Model{FS}12345678", If(message.StartsWith("21."), "21.0500", Nothing)))
            Dim settings = NewSettings("Ingenico_iSC250.6", peer)
            settings.SetDevice_Initialization_Required("Test")
            Using request As New BaseRequest(settings, True)
                Assert.Equal(5D, request.PromptForCashback(10D, ""))
            End Using
            Assert.Equal("3132333435363738", settings.Internal.xTag9F1E)
            AssertReceived(peer, Text(LoopbackDevice.Frame("10.1"), LoopbackDevice.Frame("07."), {ACK}, LoopbackDevice.Frame("21.Cashback Amount"), {ACK}))
        End Using
    End Sub

    <Fact>
    Public Sub IngenicoRbaGivesTheCardItsCashbackTheHostsEmvDataAndAPartialApprovalsAmount()
        Using peer = LoopbackDevice.Framed(
            Function(message)
                If message = "07." Then Return $"07.Maker{FS}Model{FS}12345678"
                If message.StartsWith("23.") Then Return "23.1"
                Return If(message.StartsWith("33.04"), $"33.05.0000{FS}T9F27:0001:h40{FS}T9F26:0008:h0102030405060708", Nothing)
            End Function)
            ' The card read gives the terminal the sale's cashback after its amount.
            Dim withCashback As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xAmount = 30D, .xCashbackAmount = 10D}
            Dim settings = NewSettings("Ingenico_iSC250.6", peer)
            settings.SetDevice_Initialization_Required("Test")
            DeviceTestsVerifone.RunToCompletion(New InsertSwipeTapRequest(settings, withCashback, 30D, False, True, Nothing))
            Assert.Contains("13.3000" & ChrW(&H1D) & "1000", peer.ReceivedText())
            ' The host's answer carries two issuer scripts under the same tag.
            Dim response As New ralroRex.xGateway.Transaction.Response With {.xEMVResponseData = "8A023030" & "720786050102030405" & "720786050A0B0C0D0E", .xAuthAmount = "12.50"}
            Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xAmount = 20D}
            Using request As New BaseRequest(NewSettings("Ingenico_iSC250.6", peer), False)
                Assert.Equal(ralroRex.xEMV.EnumCryptogram.TC, request.HostResponse(sale, response, ralroRex.xEMV.EnumHostDecision.HostAuthorized))
            End Using
            Dim sent = peer.ReceivedText()
            Assert.InRange(sent.IndexOf("13.1250"), 0, sent.IndexOf("33.04.0000" & FS & "T8A"))
            Assert.Contains(":h3030", sent)
            Assert.InRange(sent.IndexOf("86050102030405"), 0, sent.IndexOf("86050A0B0C0D0E"))
        End Using
    End Sub

    <Fact>
    Public Sub IngenicoRbaReadsACardsAnswerOfOneTag()
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("33.04"), $"33.05.0000{FS}T9F27:0001:h40", Nothing))
            Dim response As New ralroRex.xGateway.Transaction.Response With {.xEMVResponseData = "8A023030", .xAuthAmount = "20.00"}
            Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xAmount = 20D}
            Using request As New BaseRequest(NewSettings("Ingenico_iSC250.6", peer), False)
                Assert.Equal(ralroRex.xEMV.EnumCryptogram.TC, request.HostResponse(sale, response, ralroRex.xEMV.EnumHostDecision.HostAuthorized))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PaxV13ReadsTheSerialNumberVariable()
        Using peer = LoopbackDevice.Framed(Function(message) Fields("0", "A03", "1.47", "000000", "OK", "53012345"))
            Using request As New BaseRequest(NewSettings("Pax_A920.13", peer), False)
                Assert.Equal("53012345", request.Identifier())
            End Using
            AssertReceived(peer, Text(LoopbackDevice.Frame(Fields("A02", "1.47", "01", "SerialNumber", "", "", "", "")), {ACK}))
        End Using
        ' A reply cut short before its response code is a format error, not an empty number.
        LoopbackDevice.ForgetDeviceLinks()
        Using peer = LoopbackDevice.Framed(Function(message) Fields("0", "A03", "1.47"))
            Using request As New BaseRequest(NewSettings("Pax_A920.13", peer), False)
                Assert.Throws(Of PaymentEngine.PAX.PaxException)(Function() request.Identifier())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IngenicoRbaPinBlockComesFromThePinReplyAndACancelGivesNone()
        Using peer = LoopbackDevice.Framed(Function(message) If(message = "31.5454545454545454", "73.00000FFFF9876543210E00001" & "1234567890ABCDEF", If(message.StartsWith("31."), "31.1", Nothing)))
            Dim pin = DeviceTestsVerifone.RunToCompletion(New PinRequest(NewSettings("Ingenico_iSC250.6", peer), 12.5D, "5454545454545454", Nothing, False, "cc:sale", False))
            Assert.Equal("1234567890ABCDEF" & "FFFF9876543210E00001", pin)
            ' The engine's PIN request carries the card data; with no PIN block it comes back without
            ' xDUKPT, which the engine reads as a failed PIN entry (a thrown prompt came back empty).
            Dim data As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCardNum = "4111111111111111"}
            Dim result = DeviceTestsVerifone.RunToCompletion(New PinRequest(NewSettings("Ingenico_iSC250.6", peer), 12.5D, "4111111111111111", data, False, "cc:sale", False))
            Assert.Contains("xCardNum=4111111111111111", result)
            Assert.DoesNotContain("xDUKPT", result)
            data = New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCardNum = "5454545454545454"}
            result = DeviceTestsVerifone.RunToCompletion(New PinRequest(NewSettings("Ingenico_iSC250.6", peer), 12.5D, "5454545454545454", data, False, "cc:sale", False))
            Assert.Contains("xDUKPT=1234567890ABCDEFFFFF9876543210E00001", result)
            Assert.Single(peer.Received, Function(block) Unframe(block) = "31.4111111111111111")
        End Using
    End Sub

    <Fact>
    Public Sub IngenicoRbaSignatureIsTheTerminalsThreeByteAsciiOrItsDrawing()
        ' Two full points, (0,0) and (200,100), joined by one stroke.
        Dim points = "`   `9,$"
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("20."), "20.0" & points, Nothing))
            Dim signature = DeviceTestsVerifone.RunToCompletion(New SignatureRequest(NewSettings("Ingenico_iSC250.6", peer), "Sign", False, SignatureRequest.SignatureFormat.THREEBA))
            Assert.Equal(points, Text(Convert.FromBase64String(signature)))
            signature = DeviceTestsVerifone.RunToCompletion(New SignatureRequest(NewSettings("Ingenico_iSC250.6", peer), "Sign", False, SignatureRequest.SignatureFormat.PNG))
            Using image As New System.Drawing.Bitmap(New IO.MemoryStream(Convert.FromBase64String(signature)))
                ' Scaled to 210 by 140, the stroke crosses the middle of the image.
                Assert.Contains(Enumerable.Range(60, 20), Function(y) image.GetPixel(105, y).R < 128)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The signature waits for the device window's Done; the reply arrives also after a window on
    ''' a thread that has ended (a payment window) made the process's first control.
    ''' </summary>
    <Fact>
    Public Sub EpadSignatureWaitsForDoneAndAnUnsignedPadGivesNone()
        Dim window As New Threading.Thread(Sub() Call New Windows.Forms.Control().CreateControl())
        window.Start()
        window.Join()
        Dim settings As New PaymentEngineSettings(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.Device_Name = "ePad"}
        Dim result As String = Nothing
        Using request As New SignatureRequest(settings, "Sign", False, SignatureRequest.SignatureFormat.PNG)
            request.Request(Sub(data) result = data, False, "", True)
            ' Nothing comes back before Done.
            Threading.Thread.Sleep(1000)
            Assert.Null(result)
            ' The device window's Done button; no pad is attached here, so nothing was signed.
            request.EpadDone = True
            EngineTests.WaitWhile(Function() result Is Nothing)
        End Using
        Assert.Equal("", result)
    End Sub

    <Fact>
    Public Sub PaxFoodStampSaleIsAnEbtSaleOfFoodBenefits()
        Dim payload = PaymentEngine.PAX.xPAX.Payload(New PaymentEngine.PAX.xPAX.Request With {.CommandType = ralroRex.xGateway.EnumCommandType.Ebtfs_Sale, .Amount = 5D, .Invoice = "123"}, False, "", 0)
        Assert.Equal({"T04", "1.26", "01", "500" & ChrW(31), "F"}, payload.Take(5))
        ' A credit sale keeps its address apart from the tip prompt; a tip adjust sends its tip.
        payload = PaymentEngine.PAX.xPAX.Payload(New PaymentEngine.PAX.xPAX.Request With {.CommandType = ralroRex.xGateway.EnumCommandType.CC_Sale, .Amount = 5D, .Street = "1 Main St", .Zip = "10001", .EnableTipPrompt = True}, False, "", 0)
        Assert.Equal("10001" & ChrW(31) & "1 Main St" & FS & "1" & FS, payload(6))
        payload = PaymentEngine.PAX.xPAX.Payload(New PaymentEngine.PAX.xPAX.Request With {.CommandType = ralroRex.xGateway.EnumCommandType.CC_Adjust, .Amount = 5D, .Tip = 1.5D}, False, "", 0)
        Assert.Equal("500" & ChrW(31) & "150", payload(3))
    End Sub

    <Fact>
    Public Sub PaxSignatureIsReadInPiecesAndDrawnWithThePenLifted()
        Dim pieces = {"10,10^20,20^0,65535^", "30,10^40,40^~"}
        Dim total = pieces.Sum(Function(p) p.Length).ToString
        Using peer = LoopbackDevice.Framed(Function(message)
                                               Dim parts = message.Split(FS(0))
                                               If parts(0) = "A20" Then Return Fields("0", "A21", "1.26", "000000", "OK")
                                               Dim piece = pieces(If(parts(2) = "0", 0, 1))
                                               Return Fields("0", "A09", "1.26", "000000", "OK", total, piece.Length.ToString, piece)
                                           End Function)
            Dim signature = DeviceTestsVerifone.RunToCompletion(New SignatureRequest(NewSettings("Pax_A920.3", peer), "Sign", False, SignatureRequest.SignatureFormat.PNG))
            Using image As New System.Drawing.Bitmap(New IO.MemoryStream(Convert.FromBase64String(signature)))
                Assert.True(image.GetPixel(15, 15).R < 128, "first stroke")
                Assert.True(image.GetPixel(35, 25).R < 128, "second stroke")
                Assert.True(image.GetPixel(25, 15).R > 128, "no line while the pen is lifted")
            End Using
            AssertReceived(peer, Text(LoopbackDevice.Frame(Fields("A20", "1.26", "0", "", "", "30")), {ACK},
                                      LoopbackDevice.Frame(Fields("A08", "1.26", "0", "4000")), {ACK},
                                      LoopbackDevice.Frame(Fields("A08", "1.26", "20", "4000")), {ACK}))
        End Using

        ' Points with the pen lifted alone are no signature.
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("A20"), Fields("0", "A21", "1.26", "000000", "OK"),
                                                                Fields("0", "A09", "1.26", "000000", "OK", "9", "9", "0,65535^~")))
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Equal("", DeviceTestsVerifone.RunToCompletion(New SignatureRequest(NewSettings("Pax_A920.3", peer), "Sign", False, SignatureRequest.SignatureFormat.PNG)))
        End Using
    End Sub

    <Fact>
    Public Sub Oos2ReadsTheTerminalIdFromTheStoredResponse()
        Using peer As New LoopbackDevice(Function(block) {Heartbeat}.Concat(StoredResponse("00", "601TID00042", "1090000001250")).ToArray)
            Using request As New BaseRequest(NewSettings("Ingenico_iCT250.2", peer), False)
                Assert.Equal("TID00042", request.Identifier())
            End Using
            Assert.Equal("91", peer.ReceivedText())
        End Using
    End Sub

    ''' <summary>
    ''' After a sale the terminal's stored response is read back; a reply that is no stored
    ''' response is an error, even where it reads as an approval.
    ''' </summary>
    <Fact>
    Public Sub Oos2TakesOnlyAStoredResponseAsTheOutcome()
        Using peer As New LoopbackDevice(Function(block) Ascii($"00{FS}00{FS}0" & Fields("10000", "1091250", "110INV7")))
            Using request As New BaseRequest(NewSettings("Ingenico_iCT250.2", peer), False)
                Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCommand = "cc:sale", .xAmount = 12.5D, .xInvoice = "INV7"}
                Dim reply = DirectCast(request.MyDevice, IDevice_OOS).Transaction(Nothing, sale, False)
                Assert.Equal("E", reply("xResult"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Oos10PingsForTheSerialNumberAndMerchantId()
        Const ping = "transactiontype^ping^responsecode^00^terminalserialnumber^SN777^merchantid^M42^"
        ' The terminal answers the first request only after it gave up (the device timeout is 3 s),
        ' and with a sale's reply; the next request still reads its own answer.
        Const late = "transactiontype^sale^responsecode^00^"
        Dim answers = 0
        Using peer As New LoopbackDevice(
            Function(block)
                Dim first = Threading.Interlocked.Increment(answers) = 1
                Threading.Thread.Sleep(If(first, 3500, 300))
                Return Ascii(If(first, late.Length.ToString("00000") & late, ping.Length.ToString("00000") & ping))
            End Function)
            Using request As New BaseRequest(NewSettings("Ingenico_iCT250.10", peer), False)
                Assert.Throws(Of TimeoutException)(Function() request.Identifier())
            End Using
            Using request As New BaseRequest(NewSettings("Ingenico_iCT250.10", peer), False)
                Assert.Equal("SN777:M42", request.Identifier())
            End Using
            Assert.Equal("00021transactiontype^ping^00021transactiontype^ping^", peer.ReceivedText())
        End Using
    End Sub

    <Fact>
    Public Sub IdTechCardDataKeepsMaskedTagsApartAndPairsThePinBlockWithItsKsn()
        Dim card As New IDTechSDK.IDTTransactionData(Nothing) With {
            .emv_unencryptedTags = IDTechSDK.Common.getByteArray("9F4104000000015A03476173"),
            .emv_maskedTags = IDTechSDK.Common.getByteArray("5A03476173"),
            .emv_resultCode = IDTechSDK.EMV_RESULT_CODE.EMV_RESULT_CODE_MAGSTRIPE_FALLBACK_SUCCESS,
            .pin_pinblock = "0123456789ABCDEF", .pin_KSN = "FFFF9876543210E00001"}
        Dim tags = PaymentEngine.IDTech.Misc.ProcessCardData(card)
        Assert.Equal({"9F41=00000001", "5A=476173", "5A_=476173", "IDTechFallback=1", "99=0123456789ABCDEF", "DFEE51=FFFF9876543210E00001"},
                     tags.Select(Function(tag) $"{tag.Key}={tag.Value}"))
    End Sub

#Region "Settings and link"

    ''' <summary>Settings for a network device on the peer's port, kept in no file.</summary>
    Private Shared Function NewSettings(deviceName As String, peer As LoopbackDevice) As PaymentEngineSettings
        Return New PaymentEngineSettings(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {
            .Device_Name = deviceName, .Device_IP_Address = Address, .Device_IP_Port = peer.Port.ToString, .Device_Timeout = 3000}
    End Function



#End Region

#Region "Replies"

    ''' <summary>The message inside a frame; "" for anything else.</summary>
    Private Shared Function Unframe(block As Byte()) As String
        If block.Length < 4 OrElse block(0) <> STX Then Return ""
        Return Text(block.Skip(1).Take(block.Length - 3).ToArray)
    End Function

    Private Shared Function Fields(ParamArray values As String()) As String
        Return String.Join(FS, values)
    End Function

    ''' <summary>
    ''' An OOS2 stored response (91) as the driver reads it: the command in characters 1-2, the
    ''' result in 4-5, and from character 8 the FS-separated fields, each a three-digit tag and its
    ''' value.
    ''' </summary>
    Private Shared Function StoredResponse(result As String, ParamArray tagFields As String()) As Byte()
        Return Ascii($"91{FS}{result}{FS}0" & Fields(tagFields))
    End Function

    Private Shared Function Ascii(message As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(message)
    End Function

    Private Shared Function Text(ParamArray blocks As Byte()()) As String
        Return String.Concat(blocks.Select(Function(b) System.Text.Encoding.ASCII.GetString(b)))
    End Function

    ''' <summary>
    ''' Checks every byte the terminal received, once the acknowledgement of the last reply (which
    ''' may reach the terminal after the request has ended) has come.
    ''' </summary>
    Private Shared Sub AssertReceived(peer As LoopbackDevice, expected As String)
        EngineTests.WaitWhile(Function() peer.ReceivedText() <> expected)
        Assert.Equal(expected, peer.ReceivedText())
    End Sub

#End Region

End Class
