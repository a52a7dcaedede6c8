' Keeps the payment window in step with the events raised by clsPaymentEngine and turns button,
' menu, label and keypad input into calls on PE. Handlers raised off the UI thread post themselves
' back to it before touching controls. Most handlers end by passing a main and sub status to
' UpdateFormState. Card text flows from txtCardNumber into FormCardData, which cmdSubmit_Click and
' cmdRetry_Click pass to PE.Process as a secure string. Closing goes through CloseWithMessage,
' which stores MyDefaultMessage for the FormClosing handler to read. Option Compare Text makes the
' = string tests here, such as xRight(...) = "?", ignore case.
Option Compare Text

Imports System.Threading
Imports ralroRex
Imports ralroRex.xGateway
Imports ralroRex.xGateway.Response
Imports ralroRex.Forms

Namespace PaymentEngine
Partial Friend Class frmPaymentEngine
    Inherits System.Windows.Forms.Form

    Private Sub clsPaymentEngine_ReceivedSignature(sender As Object, e As ReceivedSignatureEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_ReceivedSignature))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.ReceivedSignatureHandler(AddressOf clsPaymentEngine_ReceivedSignature)
                ' BeginInvoke queues this same handler on the UI thread and returns at once, so
                ' the raising thread never waits. The queued call then sees InvokeRequired False
                ' and does the work, which is why Enter and Exit are logged twice for a marshalled
                ' call.
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If

            ' A response under three characters is ignored: no image is drawn and the form state
            ' is left unchanged.
            If e.SignatureResponse.Length < 3 Then
                Return
            End If

            Select Case e.SignatureFormat
                Case SignatureRequest.SignatureFormat.THREEBA
                    ' For the THREEBA format the Base64 text is decoded to bytes, loaded into
                    ' xThreeByteAscii, resized to 140 by 210 and drawn. Every other format is
                    ' decoded straight to an image.
                    Dim tempBuff = e.SignatureResponse.Base64ToBytes()
                    xThreeByteAscii.Load(tempBuff, tempBuff.Length, True)
                    xThreeByteAscii.Resize(140, 210)
                    lblStatus.Image = xThreeByteAscii.Draw()
                Case Else
                    lblStatus.Image = solvodexCoreF.Base64ToImage(e.SignatureResponse)
            End Select

            UpdateFormState(PeMainStatus.Complete, PeSubStatus.Idle)
        Catch ex As Exception
            ' When the handler was reached through BeginInvoke, this rethrow surfaces on the UI
            ' thread's message loop, not on the thread that raised the event.
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_ReceivedSignature))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_ReceivedSignature))
        End Try
    End Sub

    Private Sub clsPaymentEngine_CardNumberChanged(sender As Object, e As PropertyChangedEventArgs(Of String))
        If InvokeRequired Then
            Dim tempDelegate As New clsPaymentEngine.PropertyChangedHandler(Of String)(AddressOf clsPaymentEngine_CardNumberChanged)
            BeginInvoke(tempDelegate, sender, e)
            Return
        End If
        Try
            txtCardNumber.Text = e.NewValue
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_CardNumberChanged))
        End Try
    End Sub

    Private Sub clsPaymentEngine_DeviceStatusColorChanged(sender As Object, e As PropertyChangedEventArgs(Of Color))
        If InvokeRequired Then
            Dim tempDelegate As New clsPaymentEngine.PropertyChangedHandler(Of Color)(AddressOf clsPaymentEngine_DeviceStatusColorChanged)
            ' Unlike the other handlers, this one uses Invoke, so the raising thread blocks until
            ' the colour is applied. cmdSubmit_Click reads that colour, and this is the only place
            ' in the file that sets it.
            Invoke(tempDelegate, sender, e)
            Return
        End If
        Try
            lblDeviceStatus.BackColor = e.NewValue
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_DeviceStatusColorChanged))
        End Try
    End Sub

    Private Sub clsPaymentEngine_GatewayStatusChanged(sender As Object, e As GatewayStatusChangedEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_GatewayStatusChanged))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.GatewayStatusChangedHandler(AddressOf clsPaymentEngine_GatewayStatusChanged)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If

            lblGatewayStatus.Text = e.Status
            ToolTip1.SetToolTip(StatusStrip2, e.Status)

            ' Offline mode is entered only when the gateway reports offline and OfflineProcessor
            ' agrees. Otherwise only the status text and tooltip change.
            If e.Offline AndAlso CanPerformOfflineTransaction() Then
                SetAsOfflineTransaction()
            End If
        Catch ex As MissingRequiredValueException
            Logger.Log(ex.Message, NameOf(clsPaymentEngine_GatewayStatusChanged))
            MessageBox.Show(Me, ex.Message)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_GatewayStatusChanged))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_GatewayStatusChanged))
        End Try
    End Sub

    Private Function CanPerformOfflineTransaction() As Boolean
        ' Passes the current request, the engine settings and this form itself, so the check can
        ' see all three.
        Return OfflineProcessor.CanPerformOfflineTransaction(PE.MyRequest, PE.MyEngine.Settings, Me)
    End Function

    ''' <summary>
    ''' Callers check CanPerformOfflineTransaction first. The request is switched to
    ''' EnumCommandType.AVS_ONLY and PE is flagged as processing offline before anything is
    ''' resubmitted.
    ''' </summary>
    Private Sub SetAsOfflineTransaction()
        PE.MyRequest.xCommandType = EnumCommandType.AVS_ONLY
        PE.IsProcessingOffline = True
        lblStatus.Text = "Status: No Internet Connection: Performing offline transaction"
    End Sub

    Public Sub clsPaymentEngine_DeviceStatusChanged(sender As Object, e As DeviceStatusChangedEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_DeviceStatusChanged))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.DeviceStatusChangedHandler(AddressOf clsPaymentEngine_DeviceStatusChanged)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If

            lblDeviceStatus.Text = e.Message
            ToolTip1.SetToolTip(StatusStrip1, e.Message)
            lblDeviceStatus.ForeColor = e.Color
            ' The label and strip stay visible while a device exists. With no device, they show
            ' only when the colour is not black, so a black status with no device hides them.
            lblDeviceStatus.Visible = PE.MyDevice IsNot Nothing OrElse Not e.Color = Color.Black
            StatusStrip1.Visible = PE.MyDevice IsNot Nothing OrElse Not e.Color = Color.Black
            ' Retry is offered only when a device exists and the status is anything but Complete.
            cmdRetry.Visible = e.Status <> PeMainStatus.Complete AndAlso PE.MyDevice IsNot Nothing
            UpdateFormState(e.Status, e.SubStatus)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_DeviceStatusChanged))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_DeviceStatusChanged))
        End Try
    End Sub

    Private Sub clsPaymentEngine_StartedProcessing(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StartedProcessing))
            If InvokeRequired Then
                Dim tempDelegate As New EventHandler(AddressOf clsPaymentEngine_StartedProcessing)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            ' Keyboard input, submit and the stored-account button are shut off before
            ' IsProcessing is set and the state moves to InProgress/Processing.
            IgnoreKeyboardInput = True
            cmdSubmit.Enabled = False
            cmdStoredAccount.Enabled = False
            Logger.Log("cmdStoredAccount.Enabled = False", NameOf(clsPaymentEngine_StartedProcessing))
            IsProcessing = True
            UpdateFormState(PeMainStatus.InProgress, PeSubStatus.Processing)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StartedProcessing))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StartedProcessing))
        End Try
    End Sub

    Private Sub clsPaymentEngine_EndedProcessing(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_EndedProcessing))
            If InvokeRequired Then
                Dim tempDelegate As New EventHandler(AddressOf clsPaymentEngine_EndedProcessing)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            ' Pending window messages are handled while IsProcessing is still True. Input queued
            ' during processing is therefore seen as arriving mid-process.
            Application.DoEvents()
            IsProcessing = False
            UpdateFormState(PeMainStatus.InProgress, PeSubStatus.Idle)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_EndedProcessing))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_EndedProcessing))
        End Try
    End Sub

    Private Sub clsPaymentEngine_TransactionApproved(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_TransactionApproved))
            If InvokeRequired Then
                Dim tempDelegate As New EventHandler(AddressOf clsPaymentEngine_TransactionApproved)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            ' After approval the keypad is hidden, and the typed card details and FormCardData are
            ' cleared so nothing carries into another attempt.
            pnlKeyPad.Visible = False
            txtCVV.Text = ""
            txtExpiration.Text = ""
            txtName.Text = ""
            txtStreet.Text = ""
            txtZip.Text = ""
            FormCardData = ""
            UpdateFormState(PeMainStatus.Complete, PeSubStatus.None)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_TransactionApproved))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_TransactionApproved))
        End Try
    End Sub

    Private Sub clsPaymentEngine_AmountChanged(sender As Object, e As AmountChangedEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_AmountChanged))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.AmountChangedHandler(AddressOf clsPaymentEngine_AmountChanged)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            lblAmountNote.Visible = False
            ' A Static local is set once per form instance, on the first amount change, before any
            ' red is applied. It keeps the original colour so a later positive amount can undo the
            ' red.
            Static DefaultAmountForeColor As Color = txtAmount.ForeColor

            If Not e.IsBalanceInquiry Then
                If Not e.ShowAmountAsNegative Then
                    ' A service-fee note appears only for a positive fee. A zero or negative fee
                    ' leaves the note hidden after the reset above.
                    If e.Fee > 0 Then
                        Dim FeeMessage As String =
                            $"Service Fee: {FormatCurrency(e.Fee)}"
                        lblAmountNote.Text = FeeMessage.Trim()
                        lblAmountNote.Visible = True
                    End If
                    ' A blank message leaves AmountLbl's current text in place on the positive
                    ' path. The negative path assigns it even when it is blank.
                    If Not e.AmountMessage.Trim().Length = 0 Then
                        AmountLbl.Text = e.AmountMessage.Trim()
                    End If
                    txtAmount.Text = FormatCurrency(e.Amount).Trim()
                    txtAmount.ForeColor = DefaultAmountForeColor
                Else
                    AmountLbl.Text = e.AmountMessage.Trim()
                    ' The amount is flipped in sign before formatting. For example, 12.50 is shown
                    ' as the current culture's negative currency form of -12.50, in red.
                    txtAmount.Text = FormatCurrency(e.Amount * -1).Trim()
                    txtAmount.ForeColor = Color.Red
                End If
            Else
                ' A balance inquiry leaves txtAmount untouched, retitles the label and sets the
                ' submit caption with an ampersand access key.
                AmountLbl.Text = "Balance Inquiry"
                cmdSubmit.Text = "&Submit"
            End If

            ' For example, an amount of 0 that is not a balance inquiry hides the border. Any
            ' nonzero amount, including a negative one, shows it.
            pnlAmountBorder.Visible = (e.Amount <> 0) OrElse (e.IsBalanceInquiry)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_AmountChanged))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_AmountChanged))
        End Try
    End Sub

    Private Sub cmdRetry_Click(sender As Object, e As EventArgs) Handles cmdRetry.Click
        Try
            Logger.Log("Enter", NameOf(cmdRetry_Click))
            ' FormCardData is emptied before PE.ClearCardData and PE.Process run, so the retry
            ' submits an empty secure string. Errors are only logged here, with no message box and
            ' no rethrow.
            FormCardData = ""
            PE.ClearCardData()
            PE.Process(FormCardData.ToSecureString)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(cmdRetry_Click))
        Finally
            Logger.Log("Exit", NameOf(cmdRetry_Click))
        End Try
    End Sub

    Private Sub cmdSubmit_Click(sender As Object, e As EventArgs) Handles cmdSubmit.Click
        Try
            Logger.Log("Enter", NameOf(cmdSubmit_Click))
            ' An empty card number is refused only while the device colour is black. With any
            ' other colour, an empty submit goes through to PE.Process.
            If FormCardData = "" AndAlso lblDeviceStatus.BackColor = Color.Black Then
                Logger.Log("Card Number Required", NameOf(cmdSubmit_Click))
                Return
            End If
            ' The first submit after card text that meets the track test in
            ' txtCardNumber_TextChanged is dropped, and the flag is cleared so the next submit
            ' proceeds.
            If MySuppressEnterKey Then
                Logger.Log("SuppressEnterKey", NameOf(cmdSubmit_Click))
                MySuppressEnterKey = False
                Return
            End If
            PE.Process(FormCardData.ToSecureString)

            ' After a failed connection, and if offline processing is allowed, the same card data
            ' is submitted once more as an offline AVS_ONLY request. Each click makes at most one
            ' such retry.
            If PE.MyEngine.Response.xFailedToConnect AndAlso CanPerformOfflineTransaction() Then
                SetAsOfflineTransaction()
                PE.Process(FormCardData.ToSecureString)
            End If
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(cmdSubmit_Click))
        Finally
            Logger.Log("Exit", NameOf(cmdSubmit_Click))
        End Try
    End Sub
    ' FormCardData, the raw text of the card number box (cleared after approval and on retry),
    ' is declared in frmPaymentEngineCardData.vb, where it is kept in protected form.

    Private Sub txtCardNumber_TextChanged(sender As Object, e As EventArgs) Handles txtCardNumber.TextChanged
        Try
            ' Every edit copies the box text into FormCardData and clears the suppress flag, so
            ' only the latest text decides whether the next submit is dropped.
            FormCardData = txtCardNumber.Text
            MySuppressEnterKey = False
            If clsPaymentEngine.IsEmv(FormCardData) Then
                txtCardNumber.PasswordChar = "*"c
            ElseIf clsPaymentEngine.IsMagstripe(FormCardData) Then
                txtCardNumber.PasswordChar = "*"c
                ' Suppression needs the debug Enter-key setting off, a final "?", no ";", and
                ' either a valid Track 1 or a "9f39" prefix. ToLower is needed because StartsWith
                ' ignores Option Compare Text. For example, text ending in "?" that contains ";"
                ' is never suppressed.
                If Not PE.MyEngine.Settings.Internal.Debug_EnableEnterKey_Track1 AndAlso
                    xRight(FormCardData, 1) = "?" AndAlso Not FormCardData.Contains(";") AndAlso
                        (solvodexParse.solvodexParse.ValidTrack1(FormCardData) OrElse FormCardData.ToLower.StartsWith("9f39")) Then
                    MySuppressEnterKey = True
                End If
            Else
                ' Chr(0) turns masking off, so plain keyed digits are shown as typed.
                txtCardNumber.PasswordChar = Chr(0)
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(txtCardNumber_TextChanged))
        End Try
    End Sub

    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click
        ' Clicking the status label closes the window only when the debug cancel setting is on.
        ' Otherwise the click does nothing.
        If PE.MyEngine.Settings.Internal.Debug_EnableCancelButton Then
            CloseWithMessage("")
        End If
    End Sub

    Private Sub lblStatus_MouseDown(sender As Object, e As MouseEventArgs) Handles lblStatus.MouseDown
        Try
            Logger.Log("Enter", NameOf(lblStatus_MouseDown))
            If e.Button = MouseButtons.Right AndAlso Not PE.MyEngine.Response.xRefNum = "" Then
                ' The clipboard is written on a new STA thread because Clipboard.SetText fails on
                ' a thread that is not STA. xRefNum is read when that thread runs, not when the
                ' mouse was pressed, and the thread is never joined.
                Dim clipboardThread = New Thread(CType(Sub()
                                                           Try
                                                               Clipboard.SetText(PE.MyEngine.Response.xRefNum)
                                                           Catch ex As Exception
                                                               ' This catch runs on the clipboard thread, so its
                                                               ' message box comes from that thread, not the UI
                                                               ' thread.
                                                               Logger.LogException_MsgBox(ex, NameOf(lblStatus_MouseDown))
                                                           End Try
                                                       End Sub, ThreadStart))
                clipboardThread.SetApartmentState(ApartmentState.STA)
                clipboardThread.Start()
            End If
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(lblStatus_MouseDown))
        Finally
            Logger.Log("Exit", NameOf(lblStatus_MouseDown))
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Try
            Logger.Log("Enter", NameOf(cmdCancel_Click))
            CloseWithMessage("")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(cmdCancel_Click))
        Finally
            Logger.Log("Exit", NameOf(cmdCancel_Click))
        End Try
    End Sub

    Private Sub cmdCancel_MouseDown(sender As Object, e As MouseEventArgs) Handles cmdCancel.MouseDown
        Try
            Logger.Log("Enter", NameOf(cmdCancel_MouseDown))
            If e.Button = MouseButtons.Right AndAlso Not PE.MyEngine.Response.xRefNum = "" Then

                ' Right-clicking Cancel copies the reference number exactly as the status label
                ' does, on its own STA thread.
                Dim clipboardThread = New Thread(CType(Sub()
                                                           Try
                                                               Clipboard.SetText(PE.MyEngine.Response.xRefNum)
                                                           Catch ex As Exception
                                                               Logger.LogException_MsgBox(ex, NameOf(cmdCancel_MouseDown))
                                                           End Try
                                                       End Sub, ThreadStart))
                clipboardThread.SetApartmentState(ApartmentState.STA)
                clipboardThread.Start()
            End If
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(cmdCancel_MouseDown))
        Finally
            Logger.Log("Exit", NameOf(cmdCancel_MouseDown))
        End Try
    End Sub

    Friend Sub CloseWithMessage(DefaultMessage As String)
        Try
            Logger.Log("Enter", NameOf(CloseWithMessage))
            If InvokeRequired Then
                ' The lambda carries the message across the thread hop, so the UI-thread call
                ' closes with the same text.
                BeginInvoke(Sub(DefaultMessage1 As String) CloseWithMessage(DefaultMessage1), DefaultMessage)
                Return
            End If
            TaskCancellationTokenSource?.Cancel()
            ' MyDefaultMessage must be set before Close, because Close raises FormClosing
            ' synchronously and that handler reads it. It is reset once Close returns.
            MyDefaultMessage = DefaultMessage
            ' Under Mono, Close validates the amount box; an edit left open is not applied.
            txtAmount.Enabled = False
            Close()
            MyDefaultMessage = ""
        Catch ex As Exception
            Logger.LogException(ex, NameOf(CloseWithMessage))
            Throw
        Finally
            Logger.Log("Exit", NameOf(CloseWithMessage))
        End Try
    End Sub

    Private Sub frmPaymentEngine_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Logger.Log("Enter", NameOf(frmPaymentEngine_FormClosing))
            Cursor = Cursors.WaitCursor
            ' The token is cancelled here as well as in CloseWithMessage, so closing through the
            ' title bar or the system also cancels it. The ?. skips the call when no source
            ' exists.
            TaskCancellationTokenSource?.Cancel()
            ' CustomClose's result decides whether the close is cancelled. solvodexCore.Nz supplies
            ' "User Canceled" in place of the stored message.
            e.Cancel = PE.CustomClose(e.CloseReason, solvodexCore.Nz(MyDefaultMessage, "User Canceled"))
            Cursor = Cursors.Default
        Catch ex As CancelationException
            ' A payment in progress refuses the cancel: the window stays open.
            Logger.LogException_LogOnly(ex, NameOf(frmPaymentEngine_FormClosing))
            Cursor = Cursors.Default
            e.Cancel = True
        Catch ex As Exception
            ' Any other exception is logged and rethrown, which leaves the wait cursor set.
            Logger.LogException(ex, NameOf(frmPaymentEngine_FormClosing))
            Throw
        Finally
            Logger.Log("Exit", NameOf(frmPaymentEngine_FormClosing))
        End Try
    End Sub

    Private Sub mnuEBTCash_Click(sender As Object, e As EventArgs) Handles mnuEBTCash.Click
        Try
            Logger.Log("Enter", NameOf(mnuEBTCash_Click))
            ' Checking one EBT option unchecks the other. Unchecking never checks the other, so
            ' both can end up off.
            If mnuEBTCash.Checked Then
                mnuEBTFood.Checked = False
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(mnuEBTCash_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuEBTCash_Click))
        End Try
    End Sub

    Private Sub mnuEBTFood_Click(sender As Object, e As EventArgs) Handles mnuEBTFood.Click
        Try
            Logger.Log("Enter", NameOf(mnuEBTFood_Click))
            If mnuEBTFood.Checked Then
                mnuEBTCash.Checked = False
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(mnuEBTFood_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuEBTFood_Click))
        End Try
    End Sub

    Private Sub mnuDebit_Click(sender As Object, e As EventArgs) Handles mnuDebit.Click
        Try
            Logger.Log("Enter", NameOf(mnuDebit_Click))
            ' The status is refreshed with a Cancel caption only when the debug cancel setting is
            ' on; otherwise the caption is blank.
            PE.SetStatus(If(PE.MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(mnuDebit_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuDebit_Click))
        End Try
    End Sub

    Private Sub mnuKeyedEntry_Click(sender As Object, e As EventArgs) Handles mnuDeviceKeyedEntry.Click
        Try
            Logger.Log("Enter", NameOf(mnuKeyedEntry_Click))
            Dim MenuItem = CType(sender, ToolStripMenuItem)
            ' The two engine flags are always set opposite each other: a checked item means keyed
            ' entry only, and an unchecked one means insert, tap or swipe only.
            PE.MyEngine.EnableDeviceInsertTapSwipe = Not MenuItem.Checked
            PE.MyEngine.EnableDeviceKeyedEntry = MenuItem.Checked
            PE.SetStatus(If(PE.MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(mnuKeyedEntry_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuKeyedEntry_Click))
        End Try
    End Sub

    Private Sub lbl_MouseDown(sender As Object, e As EventArgs) Handles lbl1.MouseDown, lbl2.MouseDown, lbl3.MouseDown, lbl4.MouseDown, lbl5.MouseDown, lbl6.MouseDown, lbl7.MouseDown, lbl8.MouseDown, lbl9.MouseDown, lbl0.MouseDown
        Try
            ' The label's text is sent as keystrokes to the focused control, acting as an
            ' on-screen keypad. Labels cannot take focus, so the card box keeps it. Characters
            ' that SendKeys treats as special would need braces.
            SendKeys.SendWait(CType(sender, Label).Text)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(lbl_MouseDown))
        End Try
    End Sub

    Private Sub lblTab_MouseDown(sender As Object, e As EventArgs) Handles lblTab.MouseDown
        Try
            SendKeys.SendWait("{TAB}")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(lblTab_MouseDown))
        End Try
    End Sub

    Private Sub lblBksp_MouseDown(sender As Object, e As EventArgs) Handles lblBksp.MouseDown
        Try
            SendKeys.SendWait("{BACKSPACE}")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(lblBksp_MouseDown))
        End Try
    End Sub

    Private Sub mnuDeviceInitializeHost_Click(sender As Object, e As EventArgs) Handles mnuDeviceInitializeHost.Click
        Try
            Logger.Log("Enter", NameOf(mnuDeviceInitializeHost_Click))
            Logger.Log("Send Command: INITHOST", NameOf(mnuDeviceInitializeHost_Click))
            ' Whatever SendCommand returns is shown through SetDeviceStatus with main status
            ' Failed in every case. The two menu handlers below follow the same pattern.
            Dim RetVal = SendCommand(PE.MyDevice, "INITHOST")
            PE.SetDeviceStatus(RetVal, PeMainStatus.Failed, PeSubStatus.None)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuDeviceInitializeHost_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuDeviceInitializeHost_Click))
        End Try
    End Sub

    Private Sub mnuDeviceInitializePinPad_Click(sender As Object, e As EventArgs) Handles mnuDeviceInitializePinPad.Click
        Try
            Logger.Log("Enter", NameOf(mnuDeviceInitializePinPad_Click))
            Logger.Log("Send Command: INITPINPAD", NameOf(mnuDeviceInitializePinPad_Click))
            Dim RetVal = SendCommand(PE.MyDevice, "INITPINPAD")
            PE.SetDeviceStatus(RetVal, PeMainStatus.Failed, PeSubStatus.None)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuDeviceInitializePinPad_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuDeviceInitializePinPad_Click))
        End Try
    End Sub

    Private Sub mnuDeviceResetPinPad_Click(sender As Object, e As EventArgs) Handles mnuDeviceResetPinPad.Click
        Try
            Logger.Log("Enter", NameOf(mnuDeviceResetPinPad_Click))
            Logger.Log("Send Command: RESETPINPAD", NameOf(mnuDeviceResetPinPad_Click))
            Dim RetVal = SendCommand(PE.MyDevice, "RESETPINPAD")
            PE.SetDeviceStatus(RetVal, PeMainStatus.Failed, PeSubStatus.None)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuDeviceResetPinPad_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuDeviceResetPinPad_Click))
        End Try
    End Sub

    Private Sub cmdStoredAccount_Click(sender As Object, e As EventArgs) Handles cmdStoredAccount.Click
        Try
            Logger.Log("Enter", NameOf(cmdStoredAccount_Click))
            ' The button is disabled while the stored account is processed and re-enabled in
            ' Finally, even after an error, unless the payment is complete.
            cmdStoredAccount.Enabled = False
            Logger.Log("cmdStoredAccount.Enabled = False", NameOf(cmdStoredAccount_Click))
            ' The stored-account flag is set before any open device transaction is cancelled and
            ' the stored account is processed. That order lets both calls see it.
            PE.IsStoredAccount = True
            TryCancelTransaction(PE.MyDevice)
            PE.ProcessStoredAccount()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(cmdStoredAccount_Click))
        Finally
            cmdStoredAccount.Enabled = PE.PeStatus.Status <> PeMainStatus.Complete
            Logger.Log($"cmdStoredAccount.Enabled = {cmdStoredAccount.Enabled}", NameOf(cmdStoredAccount_Click))
            Logger.Log("Exit", NameOf(cmdStoredAccount_Click))
        End Try
    End Sub
End Class
End Namespace
