Imports System.Text
Imports System.Xml.Linq
Imports PaymentEngine

''' <summary>
''' The XPI and PVM drivers through the program's own BaseRequest, each against a loopback peer
''' that answers in the family's protocol as the driver reads it. Device_Verifone1000 opens only a
''' serial port (it has no IP link), so it has no test here. The offline eWIC sale takes the
''' approved product list from the gateway stand-in.
''' </summary>
Public Class DeviceTestsVerifone
    Implements IDisposable
    Implements IClassFixture(Of GatewayStandInFixture)

    Private Const STX As Byte = &H2
    Private Const ETX As Byte = &H3
    Private Const ACK As Byte = &H6
    Private Shared ReadOnly FS As String = ChrW(28)
    ''' <summary>The XPI serial number the settings remember: its last eight characters as hex (tag 9F1E).</summary>
    Private Const XpiSerialTag As String = "3132333435363738"

    Private peer As LoopbackDevice

    Public Sub New()
        LoopbackDevice.ForgetDeviceLinks()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LoopbackDevice.ForgetDeviceLinks()
        peer?.Dispose()
    End Sub

    ''' <summary>
    ''' An Mx model over TCP: every message goes out as a two-byte length, STX, the command, ETX and
    ''' LRC and is acknowledged. Building the request cancels ("72") and checks the serial number
    ''' (S95, a short one padded in its field, which comes back without the padding); the PIN
    ''' request then asks for online PIN with S23 and returns PIN block and KSN; keyed entry that
    ''' the customer cancels is an error result, and a cashback prompt the customer skips is none.
    ''' </summary>
    <Fact>
    Public Sub XpiMxPinRequestSendsFramedS23AndReturnsPinBlockAndKsn()
        Const serial = "12345678"
        Dim frames As New List(Of String)
        peer = XpiPeer(serial, frames,
            Function(command) If(command.StartsWith($"S230{FS}1{FS}04"), "S2304", If(command.StartsWith("S23"), $"S2300{FS}1{FS}03{FS}12.50{FS}{FS}{FS}{FS}{FS}FFFF9876543210E000011234567890ABCDEF", If(command.StartsWith("S16"), "03", Nothing))))
        Dim settings = DeviceSettings("Verifone_Mx915.4", XpiSerialTag)

        Dim request As New PinRequest(settings, 12.50D, "4111111111111111", Nothing, True, "cc:sale", False)
        Dim pin = RunToCompletion(request)

        Assert.Equal(New Byte() {0, 5, STX, &H37, &H32, ETX, &H6}, peer.Received(0))
        Assert.Equal({"72", "S95", $"S230{FS}1{FS}03{FS}12.50{FS}4111111111111111{FS}0{FS}0{FS}1{FS}0"}, frames)
        Assert.Equal("1234567890ABCDEF" & "FFFF9876543210E00001", pin)
        Assert.Equal(serial, request.Identifier())
        ' Keyed entry on the reader that the customer cancels (S16 status 03) comes back as an
        ' error result with the reader's status.
        Dim keyed = RunToCompletion(New KeyedEntryRequest(settings, New PaymentEngine.xTransaction.Request))
        Assert.Equal("Command: S16, Error Code: 03", New ralroRex.solvodexDictionary(keyed).TryGetValue("xError"))
        Assert.Equal("0", RunToCompletion(New CashBackRequest(settings, 20D)))
    End Sub

    ''' <summary>
    ''' The PVM terminal over TCP takes plain XML requests (Command and its fields) and answers in
    ''' XML. Building the request cancels and reads the serial number; the sale goes out as CCSALE
    ''' with the amount and comes back as the gateway fields.
    ''' </summary>
    <Fact>
    Public Sub PvmSaleSendsXmlCommandAndReturnsGatewayFields()
        Const serial = "SN-0042-87654321"
        Dim requests As New List(Of XElement)
        peer = New LoopbackDevice(
            Function(block)
                Dim xml As XElement
                Try
                    xml = XElement.Parse(Encoding.UTF8.GetString(block))
                Catch ex As Exception
                    Return Nothing
                End Try
                SyncLock requests
                    requests.Add(xml)
                End SyncLock
                Select Case xml.Element("Command")?.Value
                    Case "CANCEL" : Return PvmReply(New XElement("Result", "OK"), New XElement("ResultText", "CANCELLED"))
                    Case "SERIALNUMBER" : Return PvmReply(New XElement("Result", "OK"), New XElement("ResultText", serial))
                    Case "INITHOST" : Return PvmReply(New XElement("Result", "OK"), New XElement("ResultText", "HOST INITIALIZED"))
                    Case "CCSALE"
                        Return PvmReply(New XElement("Result", "APPROVED"), New XElement("ResultText", "APPROVAL"),
                                        New XElement("ErrorCode", "000"), New XElement("Authorization", "A12345"),
                                        New XElement("AuthAmt", "12.34"), New XElement("CardNumber", "xxxxxxxxxxxx1111"),
                                        New XElement("CardType", "Visa"), New XElement("RecNum", "17"))
                    Case Else : Return Nothing
                End Select
            End Function)
        Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCommand = "cc:sale", .xAmount = 12.34D}
        ConfigureDevice(sale.Settings, "Verifone_Vx820.1", serial)

        Dim request As New TransactionRequest(sale.Settings, sale, False)
        Dim reply = Web.HttpUtility.ParseQueryString(RunToCompletion(request))

        Assert.Equal({"CANCEL", "SERIALNUMBER", "CCSALE"}, requests.Select(Function(x) x.Element("Command").Value))
        Assert.Equal("Request", requests(2).Name.LocalName)
        Assert.Equal("12.34", requests(2).Element("Amount")?.Value)
        Assert.Equal("Approved", reply("xStatus"))
        Assert.Equal("A", reply("xResult"))
        Assert.Equal("", reply("xError"))
        Assert.Equal("A12345", reply("xAuthCode"))
        Assert.Equal("12.34", reply("xAuthAmount"))
        Assert.Equal("xxxxxxxxxxxx1111", reply("xMaskedCardNumber"))
        Assert.Equal("Visa", reply("xCardType"))
        Assert.Equal("17", reply("xRefNum"))

        ' The device menu's maintenance commands go out by name, and the terminal's text is shown.
        Using device As New BaseRequest(sale.Settings, False)
            Assert.Equal("HOST INITIALIZED", PaymentEngine.modDevice.SendCommand(device, "INITHOST"))
        End Using
        Assert.Equal("INITHOST", requests.Last.Element("Command").Value)
    End Sub

    <Fact>
    Public Sub XpiMxOfflineEwicCardIsReadForItsBenefitsAndARefusedCardIsAnError()
        Dim frames As New List(Of String)
        peer = XpiPeer("2610080112345678", frames, AddressOf EwicCard)
        Dim balance As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCommand = "ebtw:balance"}
        ConfigureDevice(balance.Settings, "Verifone_Mx915.4", XpiSerialTag)
        balance.Settings.Internal.Merchant_State = "OH"
        Dim result = Web.HttpUtility.ParseQueryString(RunToCompletion(New OfflineEwicBalanceRequest(balance.Settings, balance)))
        Assert.Contains(frames, Function(f) Text.RegularExpressions.Regex.IsMatch(f, "^_10\d{14}00$"))
        Assert.Contains(frames, Function(f) Text.RegularExpressions.Regex.IsMatch(f, "^_20OH\d{14}$"))
        Assert.Equal("6104000012345678", result("xCardNum"))
        Assert.Equal("20260601", result("xFirstBenefitDate"))
        Assert.Equal("20260630", result("xLastBenefitDate"))
        Assert.Equal("OHWIC0000000001", result("xBenefitsIssuingIdentity"))

        peer.Dispose()
        LoopbackDevice.ForgetDeviceLinks()
        peer = XpiPeer("2610080112345678", New List(Of String), Function(command) If(command.StartsWith("_10"), "_110001", Nothing))
        Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCommand = "ebtw:sale"}
        ConfigureDevice(sale.Settings, "Verifone_Mx915.4", XpiSerialTag)
        result = Web.HttpUtility.ParseQueryString(RunToCompletion(New OfflineEwicSaleRequest(sale.Settings, sale, Nothing)))
        Assert.Equal("E", result("xResult"))
        Assert.NotEmpty(result("xError"))
    End Sub

    <Fact>
    Public Sub XpiMxPromptGivesTheChosenOptionOrErrorWhenItTimesOut()
        Dim answers As New Queue(Of String)({"11", "02"})
        peer = XpiPeer("2610080112345678", New List(Of String), Function(command) If(command.StartsWith("S13"), answers.Dequeue(), Nothing))
        Using request As New BaseRequest(DeviceSettings("Verifone_Mx915.4", XpiSerialTag), True)
            Assert.Equal("CASH", request.PromptForEbtType())
            ' The engine reads "Error" as a failed EBT type prompt.
            Assert.Equal("Error", request.PromptForEbtType())
        End Using
    End Sub

    ''' <summary>
    ''' An Engage reader (STX/ETX frames, no length prefix, S95 in numbered fields): an S13 answer past
    ''' the options sent is a failed prompt, tried again, and then "Error", as the engine reads it.
    ''' </summary>
    <Fact>
    Public Sub XpiEngagePromptGivesTheChosenOptionOrErrorForAnAnswerPastItsOptions()
        Dim answers As New Queue(Of String)({"11", "13", "13", "13"})
        peer = LoopbackDevice.Framed(Function(command) If(command = "S95", $"S9500{FS}11P400{FS}15SN0012345678", If(command.StartsWith("S13"), answers.Dequeue(), Nothing)))
        Using request As New BaseRequest(DeviceSettings("Verifone_P400.4", XpiSerialTag), True)
            Assert.Equal("CASH", request.PromptForEbtType())
            Assert.Equal("Error", request.PromptForEbtType())
        End Using
    End Sub

    <Fact>
    Public Sub XpiEstRecordOfAnAidWithoutPartialMatchingHasAZeroFlag()
        Dim aid As New ralroRex.xEMV.clsAID("A000000003", "1010", "VISA", "VISA CREDIT", True, True, False)
        ' The command's name, the record and AID numbers and the AID in 32 characters, all as hex.
        Assert.Equal("00", XPI_D.D13_UpdateAIDInEST(aid, 1, 1, XPI_D.EnumXpi.XPI_Mx900).Replace("-", "").Substring((3 + 2 + 2 + 32) * 2, 2))
    End Sub

    <Fact>
    Public Sub XpiReplyWithAnEtxInsideIsReadWhole()
        Dim reply = "T01" & ChrW(3) & ChrW(1) & "Z"
        peer = XpiPeer("2610080112345678", New List(Of String), Function(command) If(command = "T01", reply, Nothing))
        Using request As New BaseRequest(DeviceSettings("Verifone_Mx915.4", XpiSerialTag), True)
            Assert.Equal(reply, Encoding.ASCII.GetString(request.GetData(Encoding.ASCII.GetBytes("T01"))))
            ' A length that arrives ahead of its acknowledgement is waited on.
            peer.SplitAfter = 2
            Assert.Equal(reply, Encoding.ASCII.GetString(request.GetData(Encoding.ASCII.GetBytes("T01"))))
        End Using
    End Sub

    <Fact>
    Public Sub TransactionOnAReaderThatRunsNoneIsAnErrorResult()
        peer = XpiPeer("2610080112345678", New List(Of String), Function(command) Nothing)
        Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xCommand = "cc:sale", .xAmount = 1D}
        ConfigureDevice(sale.Settings, "Verifone_Mx915.4", XpiSerialTag)
        Dim reply = Web.HttpUtility.ParseQueryString(RunToCompletion(New TransactionRequest(sale.Settings, sale, False)))
        Assert.Equal("E", reply("xResult"))
        Assert.Equal("Device not supported", reply("xError"))
    End Sub

    <Fact>
    Public Sub XpiDamagedReplyIsPassedOverForTheOneSentAgain()
        Dim good = LoopbackDevice.Frame("T02OK")
        Dim damaged = good.Take(good.Length - 1).Concat({CByte(good.Last Xor &HFF)}).ToArray
        peer = New LoopbackDevice(
            Function(block)
                Dim command = XpiUnframe(block)
                If command Is Nothing Then Return Nothing
                Dim reply = LengthPrefixed({ACK})
                If command = "S95" Then reply = reply.Concat(LengthPrefixed(LoopbackDevice.Frame(XpiS95Reply("2610080112345678")))).ToArray
                If command = "T02" Then reply = reply.Concat(LengthPrefixed(damaged)).Concat(LengthPrefixed(good)).ToArray
                Return reply
            End Function)
        Using request As New BaseRequest(DeviceSettings("Verifone_Mx915.4", XpiSerialTag), True)
            Assert.Equal("T02OK", Encoding.ASCII.GetString(request.GetData(Encoding.ASCII.GetBytes("T02"))))
        End Using
    End Sub

    ''' <summary>
    ''' Items shown on an Mx reader: a list longer than the text area's 1024 bytes is cut there and
    ''' still ends with the total.
    ''' </summary>
    <Fact>
    Public Sub XpiMxItemListEndsWithItsTotal()
        Dim frames As New List(Of String)
        peer = XpiPeer("2610080112345678", frames, Function(command) If(command.StartsWith("XCLS"), "XCLS" & ChrW(28) & "1", Nothing))
        Dim items As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {.xAmount = 40.4D}
        For i = 1 To 40
            items.AdditionalParameters($"x{i}qty") = "1"
            items.AdditionalParameters($"x{i}description") = $"Item {i} Cream brulee"
            items.AdditionalParameters($"x{i}unitprice") = "1.01"
        Next
        ' The reader in the test takes ASCII alone, so the total is written with a dollar sign.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Using request As New BaseRequest(DeviceSettings("Verifone_Mx915.4", XpiSerialTag), True)
                request.ShowItems(items)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim text = frames.Single(Function(f) f.StartsWith("XDTX"))
        Assert.Contains("Item 1 Cream brulee", text)
        Assert.Contains("Total $40.40" & ChrW(28), text)
    End Sub

    <Fact>
    Public Sub XpiFileUploadGivesTheFileNameLengthInHex()
        Dim command = PaymentEngine.XPI_D.D50_UploadINICommand(0, "ContactAIDs.INI", 1, 1, {&H41}, "")
        Assert.Contains("DFE0010F" & String.Concat("ContactAIDs.INI".Select(Function(c) AscW(c).ToString("X2"))) & "DFE0020101", command.ToUpper)
    End Sub

    ''' <summary>
    ''' An offline eWIC sale on an Mx model, made silently through the engine: the reader's WSPI
    ''' messages go out in the XPI framing. The card (_10) and its one benefit block (_20) are read;
    ''' the items, placed in categories by the gateway's approved product list, go out as one _30
    ''' record per category and subcategory (the two milk lines as one), in benefit units (two
    ''' 12 oz cereals are 24 oz); the sale, with what remains of the card's benefits, is approved
    ''' by the gateway.
    ''' </summary>
    <Fact>
    Public Sub SilentOfflineEwicSaleIsApprovedWithTheCardsBalances()
        Dim frames As New List(Of String)
        peer = XpiPeer("2610080112345678", frames, AddressOf EwicCard)
        Dim sale As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {
            .xCommand = "ebtw:sale", .xAmount = 21.05D, .xKey = "key", .xVersion = "5.0.0", .xSoftwareName = "Tests", .xSoftwareVersion = "1.0", .EnableDeviceInsertSwipeTap = True}
        sale.UpdateItems("json", "[{""xupc"":""041000000017"",""xdescription"":""Milk"",""xqty"":1,""xunitprice"":3.49}," &
                                 "{""xupc"":""041000000024"",""xdescription"":""Cheese"",""xqty"":1.5,""xunitprice"":4.99}," &
                                 "{""xupc"":""041000000017"",""xdescription"":""Milk"",""xqty"":1,""xunitprice"":3.49}," &
                                 "{""xupc"":""041000000031"",""xdescription"":""Cereal"",""xqty"":2,""xunitprice"":3.29}]")
        ConfigureDevice(sale.Settings, "Verifone_Mx915.4", XpiSerialTag)
        sale.Settings.EnableSilentMode = True
        With sale.Settings.Internal
            .Merchant_State = "OH" : .Merchant_Ewic_Type = "offline" : .Merchant_Enable_Ewic = True
        End With

        Dim response = sale.ProcessOutOfScope()

        Assert.True(response.Approved, response.FormattedResponse)
        Assert.Contains(frames, Function(f) f.StartsWith("_10"))
        Assert.Contains("_30OH0000303" & "0100100200" & "0200000150" & "0500002400", frames)
        Dim balances = response.xRemainingBalanceEBTW.DeserializeJSON(Of List(Of EwicBalance))()
        Assert.Equal({"01001", "02000"}, balances.Select(Function(b) b.CategoryCode & b.SubCategoryCode))
        Assert.Equal({200D, 150D}, balances.Select(Function(b) b.RemainingBalance))
    End Sub

    Private Shared Function EwicCard(command As String) As String
        If command.StartsWith("_10") Then Return "_110000OH166104000012345678"
        If command.StartsWith("_20") Then Return "_210000OH02026063020260601OHWIC0000000001010202" & "0100100400" & "0200000300"
        If command.StartsWith("_30") Then Return "_310000OH08A1B2C3D4"
        If command = "I050" Then Return "I050"
        If command.StartsWith("X") Then Return command.Split(FS(0))(0) & FS & "1"
        Return Nothing
    End Function

#Region "Helpers"
    ''' <summary>
    ''' An XPI reader over TCP: it records each command it takes, acknowledges it, and answers S95
    ''' with the serial number and the other commands with what answer gives (Nothing: the ACK
    ''' alone), each reply length-prefixed and framed.
    ''' </summary>
    Private Shared Function XpiPeer(serial As String, frames As List(Of String), answer As Func(Of String, String)) As LoopbackDevice
        Return New LoopbackDevice(
            Function(block)
                Dim command = XpiUnframe(block)
                If command Is Nothing Then Return Nothing
                SyncLock frames
                    frames.Add(command)
                End SyncLock
                Dim text = If(command = "S95", XpiS95Reply(serial), answer(command))
                Dim reply = LengthPrefixed({ACK})
                If text IsNot Nothing Then reply = reply.Concat(LengthPrefixed(LoopbackDevice.Frame(text))).ToArray
                Return reply
            End Function)
    End Function

    ''' <summary>
    ''' Settings for a network device at the peer, remembered (as after its initialization) with
    ''' the serial number in the form the driver keeps it, kept in memory only.
    ''' </summary>
    Private Function DeviceSettings(deviceName As String, rememberedSerial As String) As PaymentEngineSettings
        Dim settings As New PaymentEngineSettings(AddressOf LoopbackDevice.NoSettingsFile.Factory)
        ConfigureDevice(settings, deviceName, rememberedSerial)
        Return settings
    End Function

    Private Sub ConfigureDevice(settings As PaymentEngineSettings, deviceName As String, rememberedSerial As String)
        settings.Device_Name = deviceName
        settings.Device_IP_Address = "127.0.0.1"
        settings.Device_IP_Port = CStr(peer.Port)
        settings.Device_Timeout = 5000
        settings.Internal.xTag9F1E = rememberedSerial
    End Sub

    ''' <summary>
    ''' Runs the request's worker without the cancel window and returns what it hands the caller.
    ''' </summary>
    Friend Shared Function RunToCompletion(request As BaseRequest) As String
        Dim result As String = Nothing
        Dim done As New Threading.ManualResetEventSlim
        request.Request(Sub(data)
                            result = data
                            done.Set()
                        End Sub, False, "", True)
        Assert.True(done.Wait(15000), "The request did not complete")
        Return result
    End Function



    Private Shared Function LengthPrefixed(data As Byte()) As Byte()
        Return New Byte() {CByte(data.Length \ 256), CByte(data.Length Mod 256)}.Concat(data).ToArray
    End Function

    ''' <summary>
    ''' The command in a length-prefixed STX/ETX/LRC block, or Nothing when the block is not one.
    ''' </summary>
    Private Shared Function XpiUnframe(block As Byte()) As String
        If block.Length < 6 OrElse block(0) * 256 + block(1) <> block.Length - 2 Then Return Nothing
        Dim framed = block.Skip(2).ToArray
        Dim text = Encoding.ASCII.GetString(framed, 1, framed.Length - 3)
        If Not LoopbackDevice.Frame(text).SequenceEqual(framed) Then Return Nothing
        Return text
    End Function

    ''' <summary>
    ''' S95 status "00", then in fixed columns: terminal name (2, 16 wide), application version
    ''' (19, 8), library and kernel versions (28 and 37, 9 each), serial number (46, 16), OS (63, 9)
    ''' and contactless firmware (72, 20), with one-space gaps at 18, 27 and 62.
    ''' </summary>
    Private Shared Function XpiS95Reply(serial As String) As String
        Return $"00{"MX915",-16} XPI53.0a CORE1.00 KRNL7.01 {serial,-16} RFS30251 {"CTLS4.011609",-20}"
    End Function

    Private Shared Function PvmReply(ParamArray fields As XElement()) As Byte()
        Return Encoding.UTF8.GetBytes(New XElement("Response", fields).ToString)
    End Function

#End Region
End Class
