Imports PaymentEngine
Imports PaymentEngine.modPaymentEngine
Imports ralroRex.xGateway

''' <summary>The payment window's own controls, used as a cashier would.</summary>
Public Class WindowTests
    Implements IClassFixture(Of GatewayStandInFixture)

    ''' <summary>
    ''' The amount can be edited until the payment is approved; after that, with the window left
    ''' open, neither Edit Amount nor the stored card starts a second payment.
    ''' </summary>
    <Fact>
    Public Sub EditedAmountGoesToTheEngineUntilThePaymentIsApproved()
        ' Captured inside the window callback and asserted only after WithOpenForm returns; 12 is
        ' the request's starting amount, so 15 can only come from the edit.
        Dim amount As Decimal
        WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() EngineTests.NewRequest("cc:sale", 12D).ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                ' The amount box is expected to be disabled until Edit Amount is clicked, which is
                ' why Enabled is asserted before typing.
                form.cmdAmountEdit.PerformClick()
                Assert.True(form.txtAmount.Enabled)
                form.txtAmount.Text = "15.00"
                ' Moving focus to the card box takes it off the amount box, and the wait below
                ' holds until that box is disabled again before the engine's request is read.
                form.txtCardNumber.Focus()
                EngineTests.WaitWhile(Function() form.txtAmount.Enabled)
                ' Read from the engine's request rather than the text box, so the check is on the
                ' amount the engine would send, not on what was typed.
                amount = form.PE.MyRequest.xAmount
                form.Close()
            End Sub)
        Assert.Equal(15D, amount)

        ' Both start True, so the asserts at the end pass only if the callback ran and read
        ' disabled controls.
        Dim editable = True, storedAgain = True
        Dim stored = EngineTests.NewRequest("cc:sale", 12D)
        ' With a card number and expiry already on the request, the stored-account button can run
        ' the sale with nothing typed.
        stored.EnableStoredAccount = True
        stored.xCardNum = "4111111111111111"
        stored.xExp = "1230"
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() stored.ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                form.cmdStoredAccount.PerformClick()
                ' Waits on the engine's status instead of the window closing, because the window
                ' has to stay open to probe its controls afterwards.
                EngineTests.WaitWhile(Function() form.PE.PeStatus.Status <> PeMainStatus.Complete)
                ' Pumps pending window messages so control updates queued around completion are
                ' applied before Enabled is read.
                System.Windows.Forms.Application.DoEvents()
                storedAgain = form.cmdStoredAccount.Enabled
                ' Edit Amount is clicked after approval; the amount box must stay disabled, which
                ' editable records.
                form.cmdAmountEdit.PerformClick()
                editable = form.txtAmount.Enabled
                form.Close()
            End Sub)
        ' FormattedResponse is the failure message, so a decline shows the gateway's answer.
        Assert.True(response.Approved, response.FormattedResponse)
        Assert.False(storedAgain)
        Assert.False(editable)
    End Sub

    ''' <summary>
    ''' The street and zip the caller sent start in the window, so a payment that requires the
    ''' address goes through without typing them again.
    ''' </summary>
    <Fact>
    Public Sub CallersAddressIsInTheWindowForTheAddressCheck()
        Dim request = EngineTests.NewRequest("cc:sale", 12D)
        With request
            ' RequireAVS makes the address mandatory while street and zip are preset, so only card
            ' and expiry are typed; ExitFormIfApproved lets the window close itself after
            ' approval.
            .RequireAVS = True : .ExitFormIfApproved = True : .xStreet = "1 Main St" : .xZip = "10001"
        End With
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                form.txtCardNumber.Text = "4111111111111111"
                form.txtExpiration.Text = "1230"
                form.cmdSubmit.PerformClick()
                ' Stops when the window hides itself or the engine completes, whichever happens
                ' first.
                EngineTests.WaitWhile(Function() form.Visible AndAlso form.PE.PeStatus.Status <> PeMainStatus.Complete)
                ' An approved sale may already have closed the window, so Close is only called if
                ' it is still visible.
                If form.Visible Then form.Close()
            End Sub)
        Assert.True(response.Approved, response.FormattedResponse)
    End Sub

    <Fact>
    Public Sub ConnectionMenuChoosesTheGatewayHost()
        ' Start values are the opposite of the expected ones, so each assert depends on a value
        ' actually read in the callback.
        Dim host = "", primaryChecked = True, secondaryChecked = True
        WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() EngineTests.NewRequest("cc:sale", 12D).ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                ' Choosing Secondary is expected to change the engine's GatewayURL to "B1" and
                ' uncheck Primary.
                form.mnuConnectionSecondary.PerformClick()
                host = form.PE.MyEngine.Settings.GatewayURL
                primaryChecked = form.mnuConnectionPrimary.Checked
                ' Clicking Primary afterwards must uncheck Secondary, so the two items act as a
                ' single choice.
                form.mnuConnectionPrimary.PerformClick()
                secondaryChecked = form.mnuConnectionSecondary.Checked
                form.Close()
            End Sub)
        Assert.Equal("B1", host)
        Assert.False(primaryChecked)
        Assert.False(secondaryChecked)
    End Sub

    <Fact>
    Public Sub SupportEmailFromTheHelpMenuAsksForTheNameFirst()
        Dim status = ""
        WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() EngineTests.NewRequest("cc:sale", 12D).ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                ' The handler is armed before the menu click that opens the support window; it
                ' submits with no name entered, reads the status and closes the window, and the
                ' watcher is disposed only after the click returns.
                Dim timer = WhenShown(Of frmEmailSupport)(
                    Sub(support)
                        ' The support window's button and label are found by name instead of
                        ' through form fields.
                        Find(Of Windows.Forms.Button)(support, "btnSubmit").PerformClick()
                        Dim label = Find(Of Windows.Forms.Label)(support, "lblStatus")
                        ' A hidden label counts as no status, so the assert needs the message to
                        ' be shown, not merely set.
                        status = If(label.Visible, label.Text, "")
                        support.Close()
                    End Sub)
                form.EmailSupportToolStripMenuItem.PerformClick()
                timer.Dispose()
                form.Close()
            End Sub)
        Assert.Equal("Name Required", status)
    End Sub

    <Fact>
    Public Sub WithoutKeyedEntryTheCardBoxesAreHidden()
        ' Start values are the opposite of those asserted, so a callback that never ran fails both
        ' checks.
        Dim entryShown = True, submitShown = False
        Dim request = EngineTests.NewRequest("cc:sale", 12D)
        ' With keyed entry off, the card box is expected to be hidden while Submit stays visible.
        request.EnableKeyedEntry = False
        WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                entryShown = form.txtCardNumber.Visible
                submitShown = form.cmdSubmit.Visible
                form.Close()
            End Sub)
        Assert.False(entryShown)
        Assert.True(submitShown)
    End Sub

    <Fact>
    Public Sub TheLastInstallmentCountCheckedIsTheOneSent()
        Dim installments = 0
        WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() EngineTests.NewRequest("cc:sale", 12D).ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                ' Two installment counts are chosen in turn; the request must carry the later one,
                ' 6, not the first, 3.
                form.mnuInstallments_03.PerformClick()
                form.mnuInstallments_06.PerformClick()
                ' A card is keyed before the request is read, so the chosen count has to survive
                ' card entry.
                EngineTests.KeyCard(form, "4111111111111111")
                installments = form.PE.MyRequest.xInstallments
                form.Close()
            End Sub)
        Assert.Equal(6, installments)
    End Sub

    <Fact>
    Public Sub FsaEligibilityCountsOnlyListedProducts()
        Dim request = EngineTests.NewRequest("cc:sale", 14D)
        ' Each tuple is (line number, UPC, quantity, unit price), stored as x1upc, x1qty,
        ' x1unitprice, then x2 and so on.
        For Each item In {("1", "030000000019", "2", "4.50"), ("2", "099999999999", "1", "5.00")}
            request.AdditionalParameters($"x{item.Item1}upc") = item.Item2
            request.AdditionalParameters($"x{item.Item1}qty") = item.Item3
            request.AdditionalParameters($"x{item.Item1}unitprice") = item.Item4
        Next
        Dim total = "", priceHeader = ""
        ' ShowFsaEligibility opens the window itself; the lambda returns True only to give
        ' WithOpenForm a result.
        WithOpenForm(Of FsaEligibilityForm, Boolean)(
            Function()
                request.ShowFsaEligibility()
                Return True
            End Function,
            Sub(form)
                total = form.EligibleFsaAmountLabel.Text
                priceHeader = form.ItemsDataGridView.Columns("UnitPrice").HeaderText
                form.Close()
            End Sub)
        ' 9 is 2 × 4.50 from the first line alone; the request's 14 is 9 plus the second line's
        ' 5.00, which must not be counted.
        Assert.Equal(9D.ToString("c"), total)
        Assert.Equal("Unit Price", priceHeader)
    End Sub

    <Fact>
    Public Sub EwicEligibilityShowsOnlyTheColumnsItNames()
        ' A single item with every field set, including EligibleQuantity, so each named column has
        ' a value.
        Dim items = {New Ewic.EwicLineItem With {.Upc = "041000000017", .Description = "Whole Milk 1 Gal", .Qty = 2, .Unit = "GAL", .UnitPrice = 3.49D, .EligibleQuantity = 1}}
        Dim headers = ""
        WithOpenForm(Of EwicEligibilityForm, Boolean)(
            Function()
                Using form As New EwicEligibilityForm(items, 3.49D)
                    form.ShowDialog()
                End Using
                Return True
            End Function,
            Sub(form)
                ' Visible columns in collection order, joined with ", ".
                headers = String.Join(", ", From column In form.ItemsDataGridView.Columns.Cast(Of Windows.Forms.DataGridViewColumn) Where column.Visible Select column.HeaderText)
                form.Close()
            End Sub)
        Assert.Equal("Description, UPC, Qty, Unit, Unit Price, Eligible Quantity", headers)
    End Sub

    ''' <summary>
    ''' The eWIC balance window, opened by the caller with the gateway's balance answer and the
    ''' store's eWIC items: each category with a balance is listed under the window's headers, its
    ''' drill-down lists the store's items of that category under the items window's headers, and
    ''' Print Balance hands the answer to the caller's handler.
    ''' </summary>
    <Fact>
    Public Sub EwicBalanceListsEachCategoryAndPrintsThroughTheCaller()
        Dim request = EngineTests.NewRequest("ebtw:balance", 0D)
        ' Merchant state is set on the request before the balance window is built from it.
        request.Settings.Internal.Merchant_State = "OH"
        ' Two balances, category 01/001 with 200 and 02/000 with 150; the expected rows are Milk
        ' then Cheese in that order.
        Dim balance = "[{""CategoryCode"":""01"",""SubCategoryCode"":""001"",""RemainingBalance"":200},{""CategoryCode"":""02"",""SubCategoryCode"":""000"",""RemainingBalance"":150}]"
        ' The JSON is URL-encoded so it stays one value in the &-separated name=value list the
        ' answer is built from.
        Dim answer As New xTransaction.Response(New solvodexDictionary("xResult=A&xStatus=Approved&xRemainingBalanceEBTW=" & Web.HttpUtility.UrlEncode(balance)))
        Dim storeItems = {New Ewic.EwicLineItem With {.Upc = "041000000017", .Description = "Whole Milk 1 Gal", .Qty = 6, .Unit = "GAL", .UnitPrice = 3.49D}}
        ' printed stays Nothing unless the print handler runs, so Assert.Same also proves it ran.
        Dim printed As xTransaction.Response = Nothing, shown = "", drilled = ""
        WithOpenForm(Of EwicBalanceForm, Boolean)(
            Function()
                ' The lambda is the print handler, and it keeps whatever response the window
                ' passes to it.
                Using form As New EwicBalanceForm(request, storeItems, answer, Sub(response) printed = response)
                    form.ShowDialog()
                End Using
                Return True
            End Function,
            Sub(form)
                Dim grid = form.EwicBalanceDataGridView
                ' Visible headers in DisplayIndex order, then " / ", then each row's
                ' CategoryDescription.
                shown = String.Join(", ", From column In grid.Columns.Cast(Of Windows.Forms.DataGridViewColumn) Where column.Visible Order By column.DisplayIndex Select column.HeaderText) &
                        " / " & String.Join(", ", From row In grid.Rows.Cast(Of Windows.Forms.DataGridViewRow) Select row.Cells("CategoryDescription").Value)
                ' Armed before the click that opens the items window. The click goes through
                ' DataGridView's protected OnCellClick by reflection, on the DrillDown column of
                ' row 0, the Milk row.
                Dim drill = WhenShown(Of EwicItemsForm)(
                    Sub(items)
                        drilled = String.Join(", ", From column In items.ItemsDataGridView.Columns.Cast(Of Windows.Forms.DataGridViewColumn) Where column.Visible Order By column.DisplayIndex Select column.HeaderText) &
                                  " / " & items.CategoryLabel.Text & ": " & String.Join(", ", From row In items.ItemsDataGridView.Rows.Cast(Of Windows.Forms.DataGridViewRow) Select row.Cells("Description").Value)
                        items.Close()
                    End Sub)
                ' A click on the Milk row's "..." cell.
                GetType(Windows.Forms.DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New Windows.Forms.DataGridViewCellEventArgs(grid.Columns("DrillDown").Index, 0)})
                drill.Dispose()
                ' Print Balance is expected to pass the answer to the handler given to the
                ' constructor.
                form.PrintBalanceButton.PerformClick()
                form.Close()
            End Sub)
        ' The two spaces before the slash come from a visible column whose header text is empty,
        ' last in display order.
        Assert.Equal("Category Code, Category, Sub Category Code, Sub Category, Description, Remaining Quantity, Unit,  / Milk, Cheese", shown)
        ' Only the store item in the Milk category is listed, and the category label reads Milk.
        Assert.Equal("Item Lookup Code, Description, Qty. On Hand, Unit of Measure, Price / Milk: Whole Milk 1 Gal", drilled)
        ' Checks reference identity: the very answer object handed to the window, not a copy.
        Assert.Same(answer, printed)
    End Sub

    <Fact>
    Public Sub CancelFromTheCallerClosesTheWindowWithItsMessage()
        Dim request = EngineTests.NewRequest("cc:sale", 12D)
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(),
            Sub(form)
                EngineTests.WaitForEntry(form)
                ' The callback cancels through the request and does not close the form, so the
                ' window has to close on its own and report the message in xError.
                request.Cancel("Cancelled at the register")
            End Sub)
        Assert.False(response.Approved)
        Assert.Contains("Cancelled at the register", response.xError)
    End Sub

    <Fact>
    Public Sub IdleWindowClosesAfterTheRequestsTimeout()
        Dim request = EngineTests.NewRequest("cc:sale", 12D)
        ' With Form_Timeout set to 1 and the callback only waiting for entry, only the timeout can
        ' end the window.
        request.Form_Timeout = 1
        Dim response = WithOpenForm(Of frmPaymentEngine, Transaction.Response)(
            Function() request.ProcessOutOfScope(), Sub(form) EngineTests.WaitForEntry(form))
        Assert.False(response.Approved)
        Assert.Contains("Transaction timed out", response.xError)
    End Sub

    ''' <summary>
    ''' The local service opens each payment window from a thread that is not STA: every window,
    ''' not only the process's first, hears back from its background work (the gateway's status).
    ''' </summary>
    <Fact>
    Public Sub EveryWindowTheServiceOpensShowsTheGatewayStatus()
        ' Two payments in a row, so the second window is checked as well as the first.
        For Each amount In {1D, 2D}
            ' Task.Run puts the payment on a thread-pool thread, which is MTA, as the summary
            ' describes.
            Dim payment = Task.Run(AddressOf EngineTests.NewRequest("cc:sale", amount).ProcessOutOfScope)
            Dim status = ""
            ' The predicate is polled against the opened window until the gateway status label has
            ' text.
            Dim form = EngineTests.OpenedWindow(
                Function(window)
                    ' Invoke needs a window handle, so the label is read only once it exists; it
                    ' is read through Invoke because the window belongs to the payment's thread.
                    If window.IsHandleCreated Then status = CStr(window.Invoke(Function() window.lblGatewayStatus.Text))
                    Return status <> ""
                End Function)
            ' Close runs on the window's own thread, and the wait lets ProcessOutOfScope finish
            ' before the next amount starts.
            form.Invoke(Sub() form.Close())
            payment.Wait()
            Assert.Equal("Status: Online", status)
        Next
    End Sub
    ''' <summary>
    ''' A keyed sale's window, opened the service's way, lays out as its designer sets out: the
    ''' expiry, CVV and ZIP boxes and the Process button lie inside the window.
    ''' </summary>
    <Fact>
    Public Sub KeyedEntryBoxesAndTheProcessButtonLieInsideTheWindow()
        Dim payment = Task.Run(AddressOf EngineTests.NewRequest("cc:sale", 1D).ProcessOutOfScope)
        Dim outside = "not looked at"
        ' The window is used only once its handle exists, so the Invoke below can be marshalled to
        ' it.
        Dim form = EngineTests.OpenedWindow(Function(window) window.IsHandleCreated)
        form.Invoke(
            Sub()
                ' Runs inside Invoke, so the wait for entry and the layout reads happen on the
                ' window's thread.
                EngineTests.WaitForEntry(form)
                ' Each control's client area goes to screen coordinates and then to the window's
                ' client coordinates; the names of controls not wholly inside the window's client
                ' rectangle are joined, and "" means all four fit.
                outside = String.Join(", ", From box In New Windows.Forms.Control() {form.txtExpiration, form.txtCVV, form.txtZip, form.cmdSubmit}
                                            Where Not form.ClientRectangle.Contains(form.RectangleToClient(box.RectangleToScreen(box.ClientRectangle)))
                                            Select box.Name)
                form.Close()
            End Sub)
        payment.Wait()
        Assert.Equal("", outside)
    End Sub

    ''' <summary>The host's store of saved cards, holding the cards it is given.</summary>
    Private Class SavedCards
        Implements ITokenHelper
        ''' <summary>
        ''' Kept in insertion order; GetTokens returns this same list.
        ''' </summary>
        Public ReadOnly Cards As New List(Of Token)
        Public Property SelectedToken As Token Implements ITokenHelper.SelectedToken
        ''' <summary>
        ''' Never assigned, so it reads 0.
        ''' </summary>
        Public ReadOnly Property CustomerId As Integer Implements ITokenHelper.CustomerId
        Public Function HasTokens() As Boolean Implements ITokenHelper.HasTokens
            Return Cards.Count > 0
        End Function
        Public Function GetTokens() As IEnumerable(Of Token) Implements ITokenHelper.GetTokens
            Return Cards
        End Function
        Public Sub DeleteCard(maskedCardNumber As String) Implements ITokenHelper.DeleteCard
            ' Removes every card with that masked number; with no match the list is unchanged.
            Cards.RemoveAll(Function(card) card.MaskedCardNumber = maskedCardNumber)
        End Sub
        Public Sub SaveCard(token As Token) Implements ITokenHelper.SaveCard
            Cards.Add(token)
        End Sub
    End Class

    <Fact>
    Public Sub ChargingASavedCardGivesThePrimaryCardsToken()
        Dim store As New SavedCards
        store.Cards.Add(New Token With {.Token = "t-visa", .Description = "Visa", .MaskedCardNumber = "411111xxxxxx1111", .CardType = "Visa", .Exp = "1230"})
        ' The second card is the primary one; expecting t-mc although Visa is listed first shows
        ' the charge uses the primary card, not the first row.
        store.Cards.Add(New Token With {.Token = "t-mc", .Description = "Work card", .MaskedCardNumber = "555555xxxxxx4444", .CardType = "MasterCard", .Exp = "1230", .IsPrimary = True})
        Dim blank = "not looked at"
        Dim token = WithOpenForm(Of frmTokenSelector, String)(
            Function() New TokenProcessor(store).OpenDialogToApplyToken(),
            Sub(form)
                ' The headers and the other card's row, drawn in the window's text colour.
                Dim grid = form.TokensGridView
                ' The grid is rendered to a bitmap to check that its text is actually drawn,
                ' judged by dark pixels.
                Using picture As New Drawing.Bitmap(grid.Width, grid.Height)
                    grid.DrawToBitmap(picture, New Drawing.Rectangle(Drawing.Point.Empty, grid.Size))
                    Dim drawn = Function(area As Drawing.Rectangle)
                                    ' Shrinks each side by 2 pixels so border and grid lines at
                                    ' the edges are not counted as text.
                                    area.Inflate(-2, -2)
                                    ' An area counts as drawn if any pixel has brightness under
                                    ' 0.3; Any stops at the first one found.
                                    Return Enumerable.Range(area.Left, area.Width).Any(Function(x) Enumerable.Range(area.Top, area.Height).Any(Function(y) picture.GetPixel(x, y).GetBrightness < 0.3))
                                End Function
                    ' Names each area with no dark pixels, "headers " and/or "Visa" for row 0, so
                    ' "" means both were drawn.
                    blank = If(drawn(New Drawing.Rectangle(0, 0, grid.Width, grid.ColumnHeadersHeight)), "", "headers ") & If(drawn(grid.GetRowDisplayRectangle(0, False)), "", "Visa")
                End Using
                ' The charge button ends the dialog, and OpenDialogToApplyToken returns the chosen
                ' card's token string.
                form.BtnChargeCard1.PerformClick()
            End Sub)
        Assert.Equal("t-mc", token)
        Assert.Equal("", blank)
    End Sub
End Class
