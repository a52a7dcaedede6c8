Imports System.Windows.Forms
Imports PaymentEngine
Imports PaymentEngine.modPaymentEngine
Imports ralroRex.xGateway

''' <summary>The engine's jobs through xTransaction.Request, against the gateway stand-in.</summary>
Public Class EngineTests
    Implements IClassFixture(Of GatewayStandInFixture)

    Friend Shared Function NewRequest(command As String, amount As Decimal) As PaymentEngine.xTransaction.Request
        Return New PaymentEngine.xTransaction.Request With {
            .xKey = "key", .xVersion = "5.0.0", .xSoftwareName = "Tests", .xSoftwareVersion = "1.0",
            .xCommand = command, .xAmount = amount, .EnableKeyedEntry = True}
    End Function

    ''' <summary>Waits, keeping the window responsive, while the condition holds (at most 20 s).</summary>
    Friend Shared Sub WaitWhile(condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(20)
        While condition() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>The payment window the local service's way of opening it made, once it is ready (at most 20 s).</summary>
    Friend Shared Function OpenedWindow(ready As Func(Of frmPaymentEngine, Boolean)) As frmPaymentEngine
        Dim form As frmPaymentEngine = Nothing
        WaitWhile(Function()
                      form = System.Windows.Forms.Application.OpenForms.OfType(Of frmPaymentEngine).FirstOrDefault
                      Return form Is Nothing OrElse Not ready(form)
                  End Function)
        Return form
    End Function

    ''' <summary>Runs the request silently (or in the payment window) with the card taken by the device at the peer (over TCP).</summary>
    Friend Shared Function SilentDeviceSale(request As PaymentEngine.xTransaction.Request, deviceName As String, peer As LoopbackDevice, Optional inWindow As Boolean = False) As PaymentEngine.xTransaction.Response
        LoopbackDevice.ForgetDeviceLinks()
        request.EnableDeviceInsertSwipeTap = True
        With request.Settings
            .EnableSilentMode = Not inWindow : .Device_Name = deviceName
            .Device_IP_Address = "127.0.0.1" : .Device_IP_Port = peer.Port.ToString : .Device_Timeout = 10000
        End With
        Dim response = request.ProcessOutOfScope()
        LoopbackDevice.ForgetDeviceLinks()
        Return response
    End Function

    ''' <summary>Waits until the engine takes keyed entry.</summary>
    Friend Shared Sub WaitForEntry(form As frmPaymentEngine)
        WaitWhile(Function() form.PE.PeStatus.SubStatus <> PeSubStatus.Idle OrElse Not form.cmdSubmit.Enabled)
    End Sub

    ''' <summary>Types a card into the window and presses Process Payment.</summary>
    Friend Shared Sub KeyCard(form As frmPaymentEngine, cardNumber As String)
        WaitForEntry(form)
        form.txtCardNumber.Text = cardNumber
        form.txtExpiration.Text = "1230"
        form.txtCVV.Text = "123"
        form.txtName.Text = "Pat Doe"
        form.txtStreet.Text = "1 Main St"
        form.txtZip.Text = "10001"
        form.cmdSubmit.PerformClick()
    End Sub

    ''' <summary>Runs the request's payment window, keys the card, and returns what the window showed.</summary>
    Private Shared Function KeyedInWindow(request As PaymentEngine.xTransaction.Request, cardNumber As String, showing As Func(Of frmPaymentEngine, Boolean), ByRef shown As String) As Transaction.Response
        Dim status = ""
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                ' Process Payment is clicked with the mouse, which takes the focus.
                WaitForEntry(form)
                form.cmdSubmit.Select()
                KeyCard(form, cardNumber)
                WaitWhile(Function() Not showing(form))
                status = form.lblStatus.Text
                form.Close()
            End Sub)
        shown = status
        Return response
    End Function

    ''' <summary>
    ''' A sale on a terminal that runs the transaction itself (OOS10 over TCP), made silently: the
    ''' engine checks the terminal with the gateway under the request's key, the terminal approves,
    ''' and the result is reported to the gateway.
    ''' </summary>
    <Fact>
    Public Sub SilentSaleOnATerminalIsApprovedByTheTerminal()
        Dim sent As New List(Of String)
        Using peer = Oos10Terminal(sent)
            Dim response = SilentDeviceSale(NewRequest("cc:sale", 12.5D), "Ingenico_iCT250.10", peer)
            Assert.True(response.Approved, response.FormattedResponse)
            Assert.Equal("A77", response.xAuthCode)
            Assert.Contains("transactiontype^sale^amount^12.50^", sent.Last)

            ' A void names the sale by the gateway's reference number; the terminal is sent its own (88).
            Dim void = NewRequest("cc:void", 12.5D)
            void.xRefNum = CLng(response.xRefNum)
            Assert.True(SilentDeviceSale(void, "Ingenico_iCT250.10", peer).Approved)
            Assert.Contains("transactiontype^void^", sent.Last)
            Assert.Contains("referencenumber^88^", sent.Last)
        End Using
    End Sub

    ''' <summary>
    ''' The same sale in the payment window, which closes once the terminal approves: the terminal
    ''' is sent the sale once, not again as the window closes.
    ''' </summary>
    <Fact>
    Public Sub TerminalSaleInTheWindowIsSentOnce()
        Dim sent As New List(Of String)
        Using peer = Oos10Terminal(sent)
            Dim request = NewRequest("cc:sale", 4.55D)
            request.ExitFormIfApproved = True
            Dim response = SilentDeviceSale(request, "Ingenico_iCT250.10", peer, inWindow:=True)
            Threading.Thread.Sleep(1500)
            Assert.True(response.Approved, response.FormattedResponse)
            Assert.Single(sent, Function(m) m.StartsWith("transactiontype^sale^"))
        End Using
    End Sub

    ''' <summary>An OOS10 terminal over TCP that approves every sale it is sent.</summary>
    Private Shared Function Oos10Terminal(sent As List(Of String)) As LoopbackDevice
        Return New LoopbackDevice(
            Function(block)
                Dim message = Text.Encoding.ASCII.GetString(block).Substring(5)
                SyncLock sent
                    sent.Add(message)
                End SyncLock
                Dim reply = If(message.StartsWith("transactiontype^ping^"),
                    "transactiontype^ping^responsecode^00^terminalserialnumber^SN777^merchantid^M42^",
                    "transactiontype^sale^responsecode^00^referencenumber^88^approvalcode^A77^")
                Return Text.Encoding.ASCII.GetBytes(reply.Length.ToString("00000") & reply)
            End Function)
    End Function

    ''' <summary>
    ''' The same on a PAX terminal: its serial (A02) is checked with the gateway, the sale goes out
    ''' as T00 and the terminal's approval fields become the engine's response.
    ''' </summary>
    <Fact>
    Public Sub SilentSaleOnAPaxTerminalReadsItsApproval()
        Dim FS = ChrW(28), US = ChrW(31)
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(
            Function(message) If(message.StartsWith("A02"), PaxA02Reply(message), PaxApproval("1250")), sent)
            Dim sale = NewRequest("cc:sale", 12.5D)
            sale.xStreet = "1 O’Brien St"
            Dim response = SilentDeviceSale(sale, "Pax_A920.3", peer)
            Assert.True(response.Approved, response.FormattedResponse)
            Assert.Equal("A12345", response.xAuthCode)
            Assert.Equal("Visa", response.xCardType)
            Assert.StartsWith(String.Join(FS, "T00", "1.26", "01", "1250" & US), sent.First(Function(m) m.StartsWith("T00")))
            ' The terminal takes single-byte text: the curly apostrophe goes as "?", not as a control byte.
            Assert.Contains("1 O?Brien St", sent.First(Function(m) m.StartsWith("T00")))

            ' A post-auth or a void names the sale by the gateway's reference number; the terminal is
            ' sent its own (99).
            For Each commandName In {"cc:postauth", "cc:void"}
                Dim followUp = NewRequest(commandName, 12.5D)
                followUp.xRefNum = CLng(response.xRefNum)
                Dim answer = SilentDeviceSale(followUp, "Pax_A920.3", peer)
                Assert.True(answer.Approved, answer.FormattedResponse)
                Assert.Equal("99", sent.Last(Function(m) m.StartsWith("T00")).Split(FS)(5).Split(US)(3))
            Next
        End Using
    End Sub

    ''' <summary>A card swiped into the window whose PIN the customer cancels ends as a PIN pad error.</summary>
    <Fact>
    Public Sub SwipeTypedInTheWindowWhosePinIsCancelledIsAPinError()
        Dim FS = ChrW(28)
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(
            Function(message)
                If message = "07." Then Return $"07.Maker{FS}Model{FS}12345678"
                Return If(message.StartsWith("31."), "31.1", Nothing)
            End Function, sent)
            Dim request As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {
                .xKey = "key", .xVersion = "5.0.0", .xSoftwareName = "Tests", .xSoftwareVersion = "1.0", .xCommand = "cc:sale", .xAmount = 12.5D,
                .EnableKeyedEntry = True, .EnableDevicePin = True}
            request.Settings.SetDevice_Initialization_Required("Test")
            Dim payment = Task.Run(Function() SilentDeviceSale(request, "Ingenico_iSC250.6", peer, inWindow:=True))
            WaitWhile(Function() Not sent.ToArray.Any(Function(m) m.StartsWith("23.")))
            Dim form = Application.OpenForms.OfType(Of frmPaymentEngine).Single
            Dim shown As New List(Of String)
            form.Invoke(Sub()
                            AddHandler form.lblStatus.TextChanged, Sub() shown.Add(form.lblStatus.Text)
                            form.txtCardNumber.Text = "%B4111111111111111^DOE/PAT^30121010000000000000?;4111111111111111=30121010000000000?"
                            form.cmdSubmit.PerformClick()
                        End Sub)
            WaitWhile(Function() Not shown.ToArray.Any(Function(t) t.Contains("Error") OrElse t.Contains("Required")))
            form.Invoke(Sub() form.Close())
            payment.Wait(30000)
            Assert.Contains(sent, Function(m) m = "31.4111111111111111")
            Assert.Contains("Pinpad Error", String.Join(vbLf, shown))
        End Using
    End Sub

    <Fact>
    Public Sub PaxPartialApprovalsReceiptPrintsTheApprovedAmount()
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("A02"), PaxA02Reply(message), PaxApproval("1000")))
            Dim sale = NewRequest("cc:sale", 12.5D)
            Dim receipt As String = Nothing
            sale.OnTransactionComplete = Sub(request, response) receipt = String.Join(vbLf, response._ReceiptBody1.Values)
            Dim result = SilentDeviceSale(sale, "Pax_A920.3", peer)
            Assert.Equal("10.00", result.xAuthAmount)
            Assert.Contains("10.00", receipt)
            Assert.DoesNotContain("12.50", receipt)
        End Using
    End Sub

    ''' <summary>
    ''' Edit Amount while a PAX terminal runs the sale in the window starts the run over at the new
    ''' amount; the run it replaces, cut off, is not shown or taken as the terminal's answer.
    ''' </summary>
    <Fact>
    Public Sub EditedAmountStartsTheTerminalsRunOverWithoutAnError()
        Dim FS = ChrW(28)
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(
            Function(message)
                If message.StartsWith("A02") Then Return PaxA02Reply(message)
                If Not message.StartsWith(String.Join(FS, "T00", "1.26", "01", "1500")) Then Return Nothing
                Return PaxApproval("1500")
            End Function, sent)
            Dim request = NewRequest("cc:sale", 12.5D)
            request.ExitFormIfApproved = True
            Dim payment As Task(Of PaymentEngine.xTransaction.Response) = Nothing
            Dim form = PaxSaleInWindow(request, peer, sent, payment)
            Dim shown As New List(Of String)
            form.Invoke(Sub()
                            AddHandler form.lblStatus.TextChanged, Sub() shown.Add(form.lblStatus.Text)
                            form.cmdAmountEdit.PerformClick()
                            form.txtAmount.Text = "15.00"
                            form.cmdAmountEdit.Focus()
                        End Sub)
            If Not payment.Wait(30000) Then form.Invoke(Sub() form.Close())
            Dim response = payment.Result
            Assert.True(response.Approved, response.FormattedResponse)
            Assert.DoesNotContain(shown, Function(text) text.Contains("Aborting"))
        End Using
    End Sub

    ''' <summary>
    ''' A window closed while a PAX terminal runs the sale cancels the run once and starts no new
    ''' one: closed by the caller with the amount box open for an edit, or asked to close by one
    ''' click on Cancel, which the terminal first refuses.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheWindowWhileTheTerminalRunsCancelsItOnce()
        Dim FS = ChrW(28), refuse = False
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(
            Function(message)
                If message.StartsWith("A02") Then Return PaxA02Reply(message)
                If message.StartsWith("A14") Then Return String.Join(FS, "0", "A15", "1.26", If(refuse, "000000", "100002"), "ABORTED")
                Return Nothing
            End Function, sent)
            For Each byCancelButton In {False, True}
                Dim request = NewRequest("cc:sale", 12.5D)
                Dim payment As Task(Of PaymentEngine.xTransaction.Response) = Nothing
                Dim form = PaxSaleInWindow(request, peer, sent, payment)
                If byCancelButton Then
                    refuse = True
                    form.Invoke(Sub() form.cmdCancel.PerformClick())
                    Assert.Single(sent, Function(m) m.StartsWith("A14"))
                    refuse = False
                    form.Invoke(Sub() form.cmdCancel.PerformClick())
                Else
                    form.Invoke(Sub() form.cmdAmountEdit.PerformClick())
                    request.Cancel("Cancelled at the register")
                End If
                Assert.True(payment.Wait(30000))
                Threading.Thread.Sleep(1000)
                Assert.Single(sent, Function(m) m.StartsWith("T00"))
                sent.Clear()
            Next
        End Using
    End Sub

    ''' <summary>A PAX terminal's answer to A02: its serial number, or else its batch number.</summary>
    Private Shared Function PaxA02Reply(message As String) As String
        Return String.Join(ChrW(28), "0", "A03", "1.26", "000000", "OK", If(message.Contains("SerialNumber"), "53012345", "7"))
    End Function

    ''' <summary>A PAX terminal's approval (T01) of a Visa card for the amount in cents.</summary>
    Private Shared Function PaxApproval(cents As String) As String
        Dim US = ChrW(31)
        Return String.Join(ChrW(28), "0", "T01", "1.26", "000000", "OK", String.Join(US, "0", "APPROVED", "A12345", "99"), "01", cents, String.Join(US, "1111", "4", "", "", "", "", "01"))
    End Function

    ''' <summary>
    ''' Starts the request's sale in the payment window, opened as the local service opens it (off
    ''' an STA thread), on the PAX terminal at the peer; returns the window once the terminal has
    ''' been sent the sale.
    ''' </summary>
    Private Shared Function PaxSaleInWindow(request As PaymentEngine.xTransaction.Request, peer As LoopbackDevice, sent As List(Of String), ByRef payment As Task(Of PaymentEngine.xTransaction.Response)) As frmPaymentEngine
        payment = Task.Run(Function() SilentDeviceSale(request, "Pax_A920.3", peer, inWindow:=True))
        WaitWhile(Function() Not sent.ToArray.Any(Function(m) m.StartsWith("T00")))
        Return System.Windows.Forms.Application.OpenForms.OfType(Of frmPaymentEngine).Single
    End Function

    ''' <summary>
    ''' A chip sale (Ingenico RBA, quick chip off) that the gateway approves and the card then
    ''' declines (AAC in its second cryptogram) is voided, and the caller gets the card's decline.
    ''' </summary>
    <Fact>
    Public Sub ChipSaleTheCardDeclinesAfterApprovalIsVoided()
        Dim FS = ChrW(28), refused = False, cardRemoved = False
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(
            Function(message)
                Dim reply As String = Nothing
                If message = "07." Then reply = $"07.Maker{FS}Model{FS}12345678"
                If message.StartsWith("23.") AndAlso refused Then Return "23.1"
                If message.StartsWith("23.") Then reply = String.Join(FS, "33.03.0000", "T9F1E:0008:h3132333435363738", "T57:0011:h4111111111111111d30121010000000000",
                                                                      "T5A:0008:h4111111111111111", "T9F39:0001:h05", "T9F34:0003:h1E0300", "T9F27:0001:h80")
                If message.StartsWith("33.04") Then reply = If(cardRemoved, "33.05.0000", $"33.05.0000{FS}T9F27:0001:h00{FS}T9F26:0008:h0102030405060708")
                Return reply
            End Function, sent)
            Dim request As New PaymentEngine.xTransaction.Request(AddressOf LoopbackDevice.NoSettingsFile.Factory) With {
                .xKey = "key", .xVersion = "5.0.0", .xSoftwareName = "Tests", .xSoftwareVersion = "1.0", .xCommand = "cc:sale", .xAmount = 12.5D}
            request.Settings.SetDevice_Initialization_Required("Test")
            request.Settings.Internal.Device_DisableQuickChip = True
            Dim response = SilentDeviceSale(request, "Ingenico_iSC250.6", peer)
            Assert.False(response.Approved)
            Assert.Equal("Terminal Decline (RA 2GAC)", response.xError)
            Assert.Contains(sent, Function(m) m.StartsWith("33.04"))

            ' A card that gives no second cryptogram (removed) is taken as declining: the sale is voided.
            cardRemoved = True
            request.xAmount = 12.5D
            Assert.Equal("Terminal Decline (RA 2GAC)", SilentDeviceSale(request, "Ingenico_iSC250.6", peer).xError)

            ' A card read the terminal refuses reaches the caller with the terminal's status.
            refused = True
            request.xAmount = 12.5D
            Assert.Contains("Card Read Failed (1)", SilentDeviceSale(request, "Ingenico_iSC250.6", peer).xError)
        End Using
    End Sub

    <Fact>
    Public Sub KeyedAndStoredCardsInTheWindowAreApprovedAndCloseIt()
        ' A credit card sale, and a gift card shorter than a credit card.
        For Each keyed In {(Command:="cc:sale", Card:="4111111111111111"), (Command:="gift:issue", Card:="601234567890")}
            Dim request = NewRequest(keyed.Command, 12D)
            request.ExitFormIfApproved = True
            Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
                Function() request.ProcessOutOfScope(), Sub(form) KeyCard(form, keyed.Card))
            Assert.True(response.Approved, response.FormattedResponse)
            Assert.True(response.xRefNum > 0)
            Assert.Equal("", Nz(response.xRemainingBalanceEBTW, ""))
        Next
        ' A stored card is offered by its number and charged from its button.
        Dim stored = NewRequest("cc:sale", 9D)
        stored.ExitFormIfApproved = True
        stored.EnableStoredAccount = True
        stored.xCardNum = "4111111111111111"
        stored.xExp = "1230"
        Dim offered = ""
        Dim storedResponse = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() stored.ProcessOutOfScope(),
            Sub(form)
                WaitForEntry(form)
                offered = form.cmdStoredAccount.Text
                form.cmdStoredAccount.PerformClick()
            End Sub)
        Assert.True(storedResponse.Approved, storedResponse.FormattedResponse)
        Assert.Equal("Use 4xxxxxxxxxxx1111 (ALT + &S)", offered)
    End Sub

    <Fact>
    Public Sub DeclineShowsInTheWindowAndReachesTheCaller()
        Dim shown = "", cardBoxFocused = False
        Dim response = KeyedInWindow(NewRequest("cc:sale", 10.13D), "4111111111111111",
            Function(form)
                cardBoxFocused = form.ActiveControl Is form.txtCardNumber
                Return form.lblStatus.Text.Contains("Insufficient Funds") AndAlso cardBoxFocused
            End Function, shown)
        Assert.Contains("Insufficient Funds", shown)
        ' The next card typed or swiped goes to the card box, where a letter of it would otherwise
        ' press the Retry button and send the declined card again.
        Assert.True(cardBoxFocused)
        Assert.Equal("D", response.xResult)
    End Sub

    <Fact>
    Public Sub EwicEligibilityCountsTheWholeItemsTheBalanceCovers()
        Dim request = NewRequest("ebtw:sale", 12D)
        request.AdditionalParameters.Add("x001upc", "041000000017")
        request.AdditionalParameters.Add("x001qty", "3")
        request.AdditionalParameters.Add("x001unitprice", "4.00")
        Dim apl As New PaymentEngine.Ewic.Apl("PA") With {.Products = New List(Of PaymentEngine.Ewic.AplProduct) From {
            New PaymentEngine.Ewic.AplProduct With {.UPC_PLU = "041000000017", .CategoryCode = "05", .SubCategoryCode = "001", .BenefitQuantity = "100", .BenefitUnitDescription = "CTR", .UnitOfMeasure = "EA"}}}
        Dim balance = PaymentEngine.Ewic.EwicPos.GetBalance("[{""CategoryCode"":""05"",""SubCategoryCode"":""001"",""RemainingBalance"":100}]")
        Assert.Equal(1D, PaymentEngine.Ewic.EwicPos.GetLineItemsWithEwicEligibility(request, apl, balance).Single.EligibleQuantity)
        Assert.Equal(0D, balance("05001").RemainingBalance)

        ' In a state that dates its products (TX), a product still counts on its last effective day.
        Dim product = apl.Products.Single
        product.DateEffective = Date.Today.AddDays(-30).ToString("yyyyMMdd") : product.DateEnd = Date.Today.ToString("yyyyMMdd")
        Dim dated As New PaymentEngine.Ewic.Apl("TX") With {.Products = apl.Products}
        balance = PaymentEngine.Ewic.EwicPos.GetBalance("[{""CategoryCode"":""05"",""SubCategoryCode"":""001"",""RemainingBalance"":100}]")
        Assert.Equal(1D, PaymentEngine.Ewic.EwicPos.GetLineItemsWithEwicEligibility(request, dated, balance).Single.EligibleQuantity)

        ' A product of the generic subcategory itself (000) draws on that one balance once.
        product.SubCategoryCode = "000" : product.PurchaseIndicator = "1"
        balance = PaymentEngine.Ewic.EwicPos.GetBalance("[{""CategoryCode"":""05"",""SubCategoryCode"":""000"",""UnitOfMeasure"":""EA"",""RemainingBalance"":100}]")
        Assert.Equal(1D, PaymentEngine.Ewic.EwicPos.GetLineItemsWithEwicEligibility(request, dated, balance).Single.EligibleQuantity)
        Assert.Equal(0D, balance("05000").RemainingBalance)

        ' A weighed line that both balances cover spends the specific one, then the rest of the
        ' generic one.
        product.SubCategoryCode = "001"
        request.AdditionalParameters("x001qty") = "1.5"
        Dim bothBalances = "[{""CategoryCode"":""05"",""SubCategoryCode"":""001"",""RemainingBalance"":100},{""CategoryCode"":""05"",""SubCategoryCode"":""000"",""UnitOfMeasure"":""EA"",""RemainingBalance"":100}]"
        balance = PaymentEngine.Ewic.EwicPos.GetBalance(bothBalances)
        Assert.Equal(1.5D, PaymentEngine.Ewic.EwicPos.GetLineItemsWithEwicEligibility(request, dated, balance).Single.EligibleQuantity)
        Assert.Equal(50D, balance("05000").RemainingBalance)

        ' A line with no item code, such as a bag, counts for nothing, and the others still count.
        request.AdditionalParameters.Add("x002description", "Bag")
        balance = PaymentEngine.Ewic.EwicPos.GetBalance(bothBalances)
        Assert.Equal({1.5D, 0D}, PaymentEngine.Ewic.EwicPos.GetLineItemsWithEwicEligibility(request, dated, balance).Select(Function(item) item.EligibleQuantity))

        ' A weighed quantity keeps two decimal places, so the item stays ten characters long.
        Assert.Equal("0500100112", New PaymentEngine.Ewic.WicItem("05", "001", 1.125D).ToString())
    End Sub

    <Fact>
    Public Sub SwipedCardIsEncryptedUnderTheMerchantsKeyWithItsBrand()
        Dim request = NewRequest("cc:encrypt", 0D)
        request.ExitFormIfApproved = True
        request.Settings.Merchant_Key = request.xKey
        ' The key is kept in the settings file; this stand-in made its own at start.
        request.Settings.Internal.Merchant_Load4 = ""
        request.Settings.Internal.GetMerchantLoad4()
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                WaitForEntry(form)
                form.txtCardNumber.Text = "%B4111111111111111^DOE/PAT^30121010000000000000?;4111111111111111=30121010000000000?"
                form.cmdSubmit.PerformClick()
            End Sub)
        Assert.True(response.Approved, response.FormattedResponse)
        Assert.Equal("Visa", response.xCardType)
        Assert.Contains("RSAv2:", response.xEncryptedPayload)
        ' The gateway opens it with the merchant's key, as an offline payment is posted later.
        Dim sale As New Transaction.Request(New RequestSettings("key", "5.0.0", "Tests", "1.0")) With {.xCommandType = EnumCommandType.CC_Sale, .xAmount = 1D, .xCardNum = response.xEncryptedPayload}
        Dim posted = sale.Process()
        Assert.True(posted.Approved, posted.FormattedResponse)
        Assert.EndsWith("1111", posted.xMaskedCardNumber)
    End Sub

    <Fact>
    Public Sub KeyboardReadersTapTakesItsTrackFromFfee14WhenTag57IsZeroFilled()
        Dim track2 = "4761739001010010=3012201"
        Dim request = NewRequest("cc:sale", 1D)
        request.ExitFormIfApproved = True
        request.Settings.Merchant_Key = request.xKey
        request.Settings.Internal.Merchant_Load4 = ""
        request.Settings.Internal.GetMerchantLoad4()
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                WaitForEntry(form)
                form.txtCardNumber.Text = "9F39019157124761739001010010D000000000000000000F" &
                    "FFEE14" & track2.Length.ToString("X2") & String.Concat(track2.Select(Function(c) AscW(c).ToString("X2"))) & "9F3704A1B2C3D4"
                form.cmdSubmit.PerformClick()
            End Sub)
        Assert.True(response.Approved, response.FormattedResponse)
        Assert.EndsWith("0010", response.xMaskedCardNumber)
    End Sub

    <Fact>
    Public Sub SettingsFromTheServiceAreCachedAndTheCacheServesWhenItIsDown()
        Dim cache = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim options As New PaymentEngine.modCloudSettings.LoadSettingsOptions With {.CacheDirectory = cache, .ReloadCache = True}
        Dim request = NewRequest("cc:sale", 1D)
        request.Settings_Load(options)
        Dim cached = Assert.Single(IO.Directory.GetFiles(cache))
        IO.File.WriteAllText(cached, "{""Device_Name"":""Pax_A920.3"",""EnableSilentMode"":true}")

        Dim service = modGateway.BaseUrlOverride
        modGateway.BaseUrlOverride = "http://127.0.0.1:1"
        Try
            request.Settings_Load(options)
            Assert.Equal("Pax_A920.3", request.Settings.Device_Name)
            Assert.True(request.EnableSilentMode)
            request.xSoftwareName = "Other"
            Assert.StartsWith("Settings not loaded: ", Assert.ThrowsAny(Of Exception)(Sub() request.Settings_Load(options)).Message)
        Finally
            modGateway.BaseUrlOverride = service
            IO.Directory.Delete(cache, True)
        End Try
    End Sub

    <Fact>
    Public Sub ShortCardNumberIsCaughtBeforeTheGateway()
        Dim shown = ""
        Dim response = KeyedInWindow(NewRequest("cc:sale", 5D), "411111", Function(form) form.lblStatus.Text.Contains("Invalid Card #"), shown)
        Assert.Contains("Invalid Card # (Length = 6)", shown)
        Assert.False(response.Approved)
    End Sub
    ''' <summary>Keeps what the offline processor reports, as the host's store of offline payments would.</summary>
    Private Class StoredPayments
        Inherits OfflineProcessingInteractorBase
        Public ReadOnly Results As New List(Of modOfflineTransaction.OnlineResponse)
        Public Overrides Function GetTransactionListDataView() As DataView
            Return Nothing
        End Function
        Public Overrides Function DeleteTransactionEntry(offlineId As Integer) As Integer
            Return 0
        End Function
        Public Overrides Sub OnTransactionProcessingFinished(response As modOfflineTransaction.OnlineResponse)
            Results.Add(response)
        End Sub
    End Class

    <Fact>
    Public Sub StoredOfflinePaymentsArePostedAndADeclineIsReportedAsAnError()
        Dim save As New Transaction.Request(New RequestSettings("key", "5.0.0", "Tests", "1.0")) With {.xCommandType = EnumCommandType.CC_Save, .xCardNum = "4111111111111111", .xExp = "1230"}
        Dim token = save.Process().xToken
        Dim store As New StoredPayments
        Dim processor As New OfflineProcessor(NewRequest("cc:sale", 0D), store)
        For Each entry In {(Id:=1, Amount:="5.00"), (Id:=2, Amount:="5.13")}
            Dim stored = $"<Transaction><xCommand>cc:sale</xCommand><xAmount>{entry.Amount}</xAmount><xToken>{token}</xToken></Transaction>"
            processor.ProcessOnline(New KeyValuePair(Of Integer, (Id As Integer, Xml As String))(entry.Id, (entry.Id, stored)), Threading.CancellationToken.None)
        Next
        Assert.Equal("Approved Error", String.Join(" ", store.Results.Select(Function(r) r.Status)))
    End Sub

    ''' <summary>
    ''' With the gateway down and offline allowed, a keyed sale is answered at once with its card
    ''' encrypted under the merchant's key, its command and amount; kept by the caller, it is posted
    ''' and approved once the gateway is back.
    ''' </summary>
    <Fact>
    Public Sub KeyedSaleTakenOfflineIsAnsweredForTheCallerToPostLater()
        Dim request = NewRequest("cc:sale", 12D)
        request.ExitFormIfApproved = True
        With request.Settings
            .EnableOfflineTransactions = True : .OfflineTransactionAllowedCommands = "cc:sale"
            .Merchant_Key = request.xKey : .Internal.Merchant_Load4 = "" : .Internal.GetMerchantLoad4()
        End With
        Dim service = modGateway.BaseUrlOverride
        modGateway.BaseUrlOverride = "http://127.0.0.1:1"
        Dim response As Transaction.Response
        Try
            ' Opened as the local service opens it: the gateway's status, which takes the payment
            ' offline, comes back to the window.
            Dim payment = Task.Run(AddressOf request.ProcessOutOfScope)
            Dim form = OpenedWindow(Function(window) window.PE.IsProcessingOffline)
            form.BeginInvoke(Sub() KeyCard(form, "4111111111111111"))
            If Not payment.Wait(20000) Then form.Invoke(Sub() form.Close())
            response = payment.Result
        Finally
            modGateway.BaseUrlOverride = service
        End Try
        Assert.True(response.Approved, response.FormattedResponse)
        Assert.Equal("cc:sale", response.xCommand)
        Assert.Contains("RSAv2:", response.xEncryptedPayload)
        Assert.DoesNotContain("4111111111111111", response.ToDictionary.ToString)

        Dim store As New StoredPayments
        Dim stored = <Transaction><xCommand><%= response.xCommand %></xCommand><xAmount><%= response.xAuthAmount %></xAmount>
                         <xEncryptedPayload><%= response.xEncryptedPayload %></xEncryptedPayload></Transaction>
        Call New OfflineProcessor(NewRequest("cc:sale", 0D), store).ProcessOnline(
            New KeyValuePair(Of Integer, (Id As Integer, Xml As String))(1, (1, stored.ToString)), Threading.CancellationToken.None)
        Assert.Equal(modOfflineTransaction.OnlineStatus.Approved, store.Results.Single.Status)
    End Sub
End Class
