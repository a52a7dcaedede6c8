Imports ralroRex.xGateway
Imports ralroRex.Ifields.SingleUseToken
Imports Parse = ralroRex.solvodexParse.solvodexParse

Public Class CardParsingTests
    ''' <summary>
    ''' Both tracks carry the expiry as YYMM (2512) followed by service code 101; track 1 also holds
    ''' the name surname first, SMITH/JOHN.
    ''' </summary>
    Private Const Track1 As String = "%B4111111111111111^SMITH/JOHN^2512101000000000?"
    Private Const Track2 As String = ";4111111111111111=2512101000000000?"

    <Fact>
    Public Sub SwipeGivesCardNumberExpiryNameAndBrand()
        ' Both tracks go in as one string; the YYMM 2512 comes back as MMYY "1225" and the name as
        ' "JOHN SMITH".
        Dim card = Parse.CreditCard(Track1 & Track2, True)
        Assert.Equal("4111111111111111", card.CardNumber)
        Assert.Equal("1225", card.Exp)
        Assert.Equal("JOHN SMITH", card.Name)
        Assert.Equal(CreditCards.EnumCardTypes.Visa, CreditCards.CreditCardType(card.CardNumber))
    End Sub

    <Fact>
    Public Sub ChipServiceCodeAndShortNumbersAreRecognised()
        ' The service code is the three digits after the expiry: 201 starts with 2, marking a chip
        ' card, while Track2's 101 does not.
        Assert.True(Parse.IsEMVServiceCode(";4111111111111111=2512201000000000?"))
        Assert.False(Parse.IsEMVServiceCode(Track2))
        ' A 12-digit number is refused with its length in the message.
        Dim ex = Assert.Throws(Of Exception)(Sub() Parse.CreditCard("411111111111", False))
        Assert.Equal("Invalid Card Length (12)", ex.Message)
    End Sub

    <Fact>
    Public Sub BrandsFollowTheBinRules()
        ' The brand follows the leading digits rather than the first digit alone: 3056... is
        ' Diners but 3096... is JCB, and 6799... is MasterCard while 507680... is EBT.
        Assert.Equal(CreditCards.EnumCardTypes.Amex, CreditCards.CreditCardType("378282246310005"))
        Assert.Equal(CreditCards.EnumCardTypes.Diners, CreditCards.CreditCardType("30569309025904"))
        Assert.Equal(CreditCards.EnumCardTypes.JCB, CreditCards.CreditCardType("3096000000000009"))
        Assert.Equal(CreditCards.EnumCardTypes.MasterCard, CreditCards.CreditCardType("6799990000000000"))
        Assert.Equal(CreditCards.EnumCardTypes.EBT, CreditCards.CreditCardType("5076800000000000"))
    End Sub

    <Fact>
    Public Sub PinBlockAndKsnAreSplitFromDukptData()
        ' The 36 characters split into the first 16 as the PIN block and the last 16 as the KSN;
        ' the four F's between them are in neither result.
        Dim dukpt = Parse.Pin("0123456789ABCDEF" & "FFFF" & "9876543210E00001")
        Assert.Equal("0123456789ABCDEF", dukpt.Pin())
        Assert.Equal("9876543210E00001", dukpt.KSN())
    End Sub
End Class

Public Class MaskingTests
    <Fact>
    Public Sub CardNumberKeepsFirstSixAndLastFour()
        ' Sixteen digits keep their first six and last four with six x's between; MaskNumeric with
        ' True keeps only the last four.
        Assert.Equal("424242xxxxxx4242", xMask.MaskCreditCard("4242424242424242"))
        Assert.Equal("xxxxxxxxxxxx4242", xMask.MaskNumeric("4242424242424242", True))
    End Sub

    <Fact>
    Public Sub TrackDataHidesTheCardNumberButNotTheExpiry()
        ' Only the card number before "=" is hidden; the expiry 2512 after it stays readable.
        Dim masked = xMask.MaskTrackData(";4111111111111111=2512101000000000?", True)
        Assert.DoesNotContain("4111111111111111", masked)
        Assert.Contains("2512", masked)
    End Sub

    ''' <summary>
    ''' The local service logs each request as read: a merchant key that ends the query is followed
    ''' by the rest of the request line and the headers. An empty key (the service's settings file
    ''' gives it) has nothing to mask, and the request is logged whole.
    ''' </summary>
    <Fact>
    Public Sub MerchantKeyEndingARequestsQueryIsMasked()
        ' The 20-character key comes back as its first four and last four characters around eight
        ' asterisks, so it is logged shorter than it is; StartsWith is used because the Host
        ' header follows.
        Dim logged = PaymentEngine.PaymentEngineExt.MaskBelvilixKey($"GET /?xCommand=cc:sale&xKey=abcdefghijklmnop1234 HTTP/1.1{vbCrLf}Host: 127.0.0.1{vbCrLf}{vbCrLf}")
        Assert.StartsWith("GET /?xCommand=cc:sale&xKey=abcd********1234 HTTP/1.1", logged)
        Assert.Equal("GET /?xCommand=cc:sale&xKey=&xAmount=1.00 HTTP/1.1", PaymentEngine.PaymentEngineExt.MaskBelvilixKey("GET /?xCommand=cc:sale&xKey=&xAmount=1.00 HTTP/1.1"))
    End Sub
End Class

Public Class ValidationTests
    <Fact>
    Public Sub LuhnAndLengthDecideACard()
        ' An empty string means the card passes: 4111111111111111 satisfies Luhn and a last digit
        ' of 2 breaks it, while ten zeros sum to 0, pass Luhn and fail only on length.
        Assert.Equal("", solvodexValidate.CreditCard.Card("4111111111111111", "cc:sale"))
        Assert.Equal("Invalid Card", solvodexValidate.CreditCard.Card("4111111111111112", "cc:sale"))
        Assert.Equal("Invalid Card Length (10)", solvodexValidate.CreditCard.Card("0000000000", "cc:sale"))
    End Sub

    <Fact>
    Public Sub EbtCardsAreCheckedByBinAndLength()
        ' For EBT commands the BIN 507680 with 16 digits is accepted and 15 digits give the EBT
        ' length error; an eWIC command names the first six digits of a card it refuses.
        Assert.Equal("", solvodexValidate.CreditCard.Card("5076800000000000", "ebtfs:sale"))
        Assert.Equal("Invalid EBT Card Length (15)", solvodexValidate.CreditCard.Card("507680000000000", "ebtfs:sale"))
        Assert.Equal("Invalid eWIC Card (411111)", solvodexValidate.CreditCard.Card("4111111111111111", "ebtw:sale"))
    End Sub

    <Fact>
    Public Sub ExpiryInThePastIsExpired()
        ' Dates are MMYY: January 2020 has passed and December 2099 has not; Exp also takes
        ' "12/99" and drops the slash, and Exp_EBT answers with a message where Exp throws.
        Assert.True(solvodexValidate.CreditCard.Exp_Expired("0120"))
        Assert.False(solvodexValidate.CreditCard.Exp_Expired("1299"))
        Assert.Equal("1299", solvodexValidate.CreditCard.Exp("12/99"))
        Assert.Equal("Expired Card", solvodexValidate.CreditCard.Exp_EBT("0120"))
        Assert.Equal("", solvodexValidate.CreditCard.Exp_EBT("1230"))

        ' The month comes first also where the culture puts the day first.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-GB, 13 could pass as a day; both calls must still read it as month 13 and
        ' refuse it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal("Invalid Expiration Date", Assert.Throws(Of Exception)(Function() solvodexValidate.CreditCard.Exp("1330")).Message)
            Assert.Equal("Invalid Expiration Date", solvodexValidate.CreditCard.Exp_EBT("1330"))
        Finally
            ' The culture is restored in Finally so a failed assert doesn't leave later tests on
            ' this thread in en-GB.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class

Public Class SingleUseTokenTests
    ''' <summary>
    ''' Fixed guid and signature values fill the last two fields of every token built below.
    ''' </summary>
    Private Const Guid As String = "0123456789abcdef0123456789abcdef"
    Private Shared ReadOnly Signature As String = New String("a"c, 64)

    <Fact>
    Public Sub Version1CardTokenIsReadFromItsMetadata()
        ' Before ";" is the masked data; after it the underscore fields read as version 01, type
        ' cc with its data visa and mc, environment 01 (PRD), time 20261214T101010Z, time to live
        ' 0900 (900), region, guid and signature.
        Dim token = "4111xxxxxxxx1111;sut_01_cc_visa_mc_01_20261214T101010Z_0900_hf-rnfg-1_" & Guid & "_" & Signature
        Dim sut = SingleUseTokenParser.Create(token).Parse()
        Assert.Equal("4111xxxxxxxx1111", sut.MaskedData)
        Assert.Equal(TokenDataType.CreditCard, sut.TokenDataType)
        Assert.Equal({"visa", "mc"}, sut.TokenDataTypeSpecificData.ToArray)
        Assert.Equal(EnumDataEnvironment.PRD, sut.DataEnvironment)
        Assert.Equal(New DateTime(2026, 12, 14, 10, 10, 10), sut.CreatedDate)
        Assert.Equal(900, sut.TimeToLive)
        Assert.Equal("us-east-1", sut.AwsRegion)
        Assert.Equal(Guid, sut.Guid)
    End Sub

    <Fact>
    Public Sub Version2CarriesTheKeyIndexAndShiftsTheRest()
        ' Version 02 puts the key index 7 right after the version; cvv has no type data, so
        ' environment 03 (TST) comes next.
        Dim token = "xxx;sut_02_7_cvv_03_20261214T101010Z_0060_hf-jrfg-2_" & Guid & "_" & Signature
        Dim sut = SingleUseTokenParser.Create(token).Parse()
        Assert.Equal(7, sut.ClientSideEncryptionKeyIndex)
        Assert.Equal(TokenDataType.Cvv, sut.TokenDataType)
        Assert.Equal(EnumDataEnvironment.TST, sut.DataEnvironment)
        Assert.Equal("us-west-2", sut.AwsRegion)
    End Sub

    <Fact>
    Public Sub MalformedTokensAreRefused()
        ' Create alone throws, before any Parse, on each: a tok_ prefix, a short sut_09 token, and
        ' a full version 1 layout carrying environment 04 and region r.
        Assert.Throws(Of FormatException)(Sub() SingleUseTokenParser.Create("4111;tok_01"))
        Assert.Throws(Of FormatException)(Sub() SingleUseTokenParser.Create("x;sut_09_cc"))
        Assert.Throws(Of FormatException)(Sub() SingleUseTokenParser.Create("x;sut_01_cc_visa_mc_04_20261214T101010Z_0900_r_" & Guid & "_" & Signature))
    End Sub
End Class

Public Class GatewayRequestTests
    Private Shared Function NewRequest() As Transaction.Request
        ' The settings fill the key, version, software name and software version, the four fields
        ' set by hand on bare below.
        Return New Transaction.Request(New RequestSettings("key", "5.0.0", "Tests", "1.0"))
    End Function

    <Fact>
    Public Sub InvalidRequestIsAnsweredWithoutPosting()
        Dim request = NewRequest()
        request.xCommand = "cc:sale"
        request.xCardNum = "4111111111111111"
        request.xExp = "1230"
        Dim completed As Transaction.Response = Nothing
        ' The callback runs even for a request refused locally, and it gets the very response that
        ' Process returns.
        request.OnTransactionComplete = Sub(req, resp) completed = resp

        Dim response = request.Process()

        Assert.Equal("E", response.xResult)
        Assert.Equal("Error", response.xStatus)
        Assert.Equal("Amount must be greater than 0", response.xError)
        Assert.False(response.Approved)
        Assert.Same(response, completed)

        ' The credentials are checked before the command, and the command before its fields.
        Dim bare = New Transaction.Request()
        Assert.Equal("Required: xKey", bare.Process().xError)
        bare.xKey = "key" : bare.xVersion = "5.0.0" : bare.xSoftwareName = "Tests" : bare.xSoftwareVersion = "1"
        Assert.Equal("xCommand required", bare.Process().xError)
    End Sub

    <Fact>
    Public Sub JsonIsFlattenedToOneKeyForEachPath()
        ' Nested objects join their keys with a dot, so the inner xId becomes "xCustomer.xId"
        ' beside the outer "xId".
        Dim flat = "{""xId"":""1"",""xCustomer"":{""xId"":""2""}}".DeserializeAndFlatten()
        Assert.Equal({"1", "2"}, {flat("xId"), flat("xCustomer.xId")})
    End Sub

    <Fact>
    Public Sub QuickCallsRefuseAPreparedRequest()
        Dim request = NewRequest()
        request.xCommand = "cc:sale"
        ' A quick call sets its own fields and refuses a request where one is already set:
        ' QuickSale refuses a set command, QuickVoid a set reference number.
        Assert.Equal("Property Already Set: Command", Assert.Throws(Of Exception)(Sub() request.QuickSale(1D, "tok")).Message)
        request = NewRequest()
        request.xRefNum = 5
        Assert.Equal("Property Already Set: Refnum", Assert.Throws(Of Exception)(Sub() request.QuickVoid(6)).Message)
    End Sub

End Class

Public Class NotificationAndDownloadTests
    ''' <summary>
    ''' Answers one HTTP request on a loopback port with reply, keeping its method, path, user agent,
    ''' cache control and body in received; returns the base address.
    ''' </summary>
    Private Shared Function ServeOnce(reply As String, received As List(Of String)) As String
        Dim url = $"http://127.0.0.1:{LoopbackDevice.FreePort()}/"
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        ' The callback runs for the first request only: it records and answers it, then stops the
        ' listener, so each call serves one request.
        listener.BeginGetContext(
            Sub(result)
                Dim context = listener.EndGetContext(result)
                Using reader As New IO.StreamReader(context.Request.InputStream)
                    ' Each request gives one space-separated line; a GET's empty body leaves the
                    ' trailing space expected below.
                    received.Add($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath} {context.Request.UserAgent} {context.Request.Headers("Cache-Control")} {reader.ReadToEnd()}")
                End Using
                Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                context.Response.Close()
                listener.Stop()
            End Sub, Nothing)
        Return url
    End Function

    <Fact>
    Public Sub UpdateVersionsKeepTheirOsMarkerOutOfTheirParts()
        ' The OS marker (linux or osx) is dropped in both positions shown; the rest is read as
        ' OsVersion x64, DotNetVersion v48, and a ReleaseType after "-" that is empty when absent.
        Dim version As New ProgramVersion("2.40.1_linux_x64_v48")
        Assert.Equal({"x64", "v48", ""}, {version.OsVersion, version.DotNetVersion, version.ReleaseType})
        version = New ProgramVersion("2.40.1_x64_v48-rc_osx")
        Assert.Equal({"rc", "True"}, {version.ReleaseType, version.IsOsx.ToString})
    End Sub

    <Fact>
    Public Sub CdnFileIsDownloadedFromTheCdnHostWithItsOptions()
        Dim received As New List(Of String)
        ' Pointing BaseUrlOverride at the listener sends the CDN download there; Finally clears it
        ' so later tests don't reach the stopped listener.
        modGateway.BaseUrlOverride = ServeOnce("welcome", received)
        Try
            Dim options As New xCDN.CdnOptions With {.UserAgent = "Tests", .CacheControl = "no-cache"}
            Dim bytes = New xCDN.CdnClient(eHost.CDN, options).DownloadBytes("pe/images/welcome.png")
            Assert.Equal("welcome", Text.Encoding.ASCII.GetString(bytes))
            Assert.Equal({"GET /pe/images/welcome.png Tests no-cache "}, received)
        Finally
            modGateway.BaseUrlOverride = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub SlackMessageReachesItsHookMaskedWithItsColourAndUsers()
        Dim received As New List(Of String)
        Dim hook As New xSlack.SlackHook(ServeOnce("ok", received) & "hook")
        ' The message reaches the hook with the card number masked, the refnum tag turned into a
        ' link ending "|42>", red as #FF0000, and the user mentioned as <@U1> before the text.
        Assert.True(xSlack.TrySendMessage(hook, "Alert", "Card 4111111111111111 <refnum>42</refnum>", Drawing.Color.Red, {New xSlack.SlackUser("U1")}))
        Dim posted = Assert.Single(received)
        Assert.StartsWith("POST /hook", posted)
        Assert.Contains("""username"":""Alert""", posted)
        Assert.Contains("""color"":""#FF0000""", posted)
        Assert.Contains("<@U1> Card", posted)
        Assert.Contains("|42>", posted)
        Assert.DoesNotContain("4111111111111111", posted)
        ' With no hook the call returns False instead of throwing.
        Assert.False(xSlack.TrySendMessage(Nothing, "Alert", "no hook"))
    End Sub

    <Fact>
    Public Sub EmailGoesToThePrimaryHostAndToTheFailoverWhenThePrimaryIsDown()
        ' The SMTP peer answers each block: inside DATA it collects text, returning Nothing until
        ' CRLF.CRLF arrives, and then replies 250.
        Dim data As New Text.StringBuilder, inData = False
        Dim mail As New LoopbackDevice(
            Function(block)
                Dim line = Text.Encoding.ASCII.GetString(block)
                If inData Then
                    data.Append(line)
                    If Not data.ToString.EndsWith(vbCrLf & "." & vbCrLf) Then Return Nothing
                    inData = False
                    Return Text.Encoding.ASCII.GetBytes("250 queued" & vbCrLf)
                End If
                If line.StartsWith("DATA") Then inData = True
                ' DATA gets 354, QUIT gets 221 and every other command 250, after the peer's
                ' opening 220.
                Return Text.Encoding.ASCII.GetBytes(If(inData, "354 go on", If(line.StartsWith("QUIT"), "221 bye", "250 ok")) & vbCrLf)
            End Function, "220 mail" & vbCrLf)
        Using mail
            solvodexEmail.solvodexEmailSettings("127.0.0.1", mail.Port.ToString, "user", "secret", "shop@mail.example", "Shop", "errors@mail.example", "", "")
            xEmail.SendEmail("owner@mail.example", "Daily total", "All well")
            Dim sent = mail.ReceivedText()
            Assert.Contains("MAIL FROM:<shop@mail.example>", sent)
            Assert.Contains("RCPT TO:<owner@mail.example>", sent)
            Assert.Contains("Subject: Daily total", sent)

            ' The primary port is a free one with nothing listening, so sending falls over to the
            ' provider on mail's port, and the errors address gets a notice that the primary
            ' failed.
            solvodexEmail.solvodexEmailSettings("127.0.0.1", LoopbackDevice.FreePort().ToString, "user", "secret", "shop@mail.example", "Shop", "errors@mail.example", "", "",
                                                New solvodexEmail.Email_Provider("127.0.0.1", mail.Port.ToString, "user", "secret"))
            xEmail.SendEmail("owner@mail.example", "Second total", "All well")
            sent = mail.ReceivedText()
            Assert.Contains("Subject: Second total", sent)
            Assert.Contains("RCPT TO:<errors@mail.example>", sent)
            Assert.Contains("Subject: Primary Email Server - Connection Failed", sent)

            ' With no address for errors, the mail still goes through the failover without a notice.
            solvodexEmail.solvodexEmailSettings("127.0.0.1", LoopbackDevice.FreePort().ToString, "user", "secret", "shop@mail.example", "Shop", "", "", "",
                                                New solvodexEmail.Email_Provider("127.0.0.1", mail.Port.ToString, "user", "secret"))
            xEmail.SendEmail("owner@mail.example", "Third total", "All well")
            Assert.Contains("Subject: Third total", mail.ReceivedText())
        End Using
    End Sub
End Class
