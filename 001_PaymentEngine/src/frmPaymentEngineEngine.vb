Option Compare Text

Imports System.Threading
Imports ralroRex

Namespace PaymentEngine
Partial Friend Class frmPaymentEngine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the window for one payment: the engine that drives it is made here from the _Engine,
    ''' and every engine event is joined to its handler. Engine events can be raised on other
    ''' threads, so each handler marshals itself to the window's thread.
    ''' </summary>
    Friend Sub New(engine As _Engine)
        InitializeComponent()
        ' Cancel (and Escape) closes through its click handler alone: under Mono a dialog result on
        ' the button closes the window once more before the handler runs.
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.None

        TaskCancellationTokenSource = New CancellationTokenSource()
        Timeout = New System.Windows.Forms.Timer(components)

        PE = New clsPaymentEngine(engine, Me)
        AddHandler PE.StartedLoad, AddressOf clsPaymentEngine_StartedLoad
        AddHandler PE.FinishedLoad, AddressOf clsPaymentEngine_FinishedLoad
        AddHandler PE.StatusChanged, AddressOf clsPaymentEngine_StatusChanged
        AddHandler PE.RequestingSignature, AddressOf clsPaymentEngine_RequestingSignature
        AddHandler PE.ReceivedSignature, AddressOf clsPaymentEngine_ReceivedSignature
        AddHandler PE.CardNumberChanged, AddressOf clsPaymentEngine_CardNumberChanged
        AddHandler PE.DeviceStatusColorChanged, AddressOf clsPaymentEngine_DeviceStatusColorChanged
        AddHandler PE.GatewayStatusChanged, AddressOf clsPaymentEngine_GatewayStatusChanged
        AddHandler PE.DeviceStatusChanged, AddressOf clsPaymentEngine_DeviceStatusChanged
        AddHandler PE.StartedPaymentEngineInitialize, AddressOf clsPaymentEngine_StartedPaymentEngineInitialize
        AddHandler PE.FinishedPaymentEngineInitialize, AddressOf clsPaymentEngine_FinishedPaymentEngineInitialize
        AddHandler PE.StartedPaymentEngineValidate, AddressOf clsPaymentEngine_StartedPaymentEngineValidate
        AddHandler PE.StartedDeviceInitialize, AddressOf clsPaymentEngine_StartedDeviceInitialize
        AddHandler PE.StartedProcessing, AddressOf clsPaymentEngine_StartedProcessing
        AddHandler PE.EndedProcessing, AddressOf clsPaymentEngine_EndedProcessing
        AddHandler PE.TransactionApproved, AddressOf clsPaymentEngine_TransactionApproved
        AddHandler PE.AmountChanged, AddressOf clsPaymentEngine_AmountChanged
    End Sub

#Region " Load "

    ''' <summary>
    ''' Loads and checks the request first. Unless that already ended the payment or the window was
    ''' closed meanwhile, the engine is then initialized in the background and the gateway's status
    ''' is checked.
    ''' </summary>
    Private Async Sub frmPaymentEngine_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Logger.Log("Enter", NameOf(frmPaymentEngine_Load))
            Await PE.PaymentEngineLoadAsync()
            If PE.Done OrElse TaskCancellationTokenSource.IsCancellationRequested Then
                Return
            End If
            PaymentEngineInitializeBackgroundWorker.RunWorkerAsync()
            CheckGatewayStatus()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(frmPaymentEngine_Load))
        Finally
            Logger.Log("Exit", NameOf(frmPaymentEngine_Load))
        End Try
    End Sub

    Private Sub PaymentEngineInitializeBackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles PaymentEngineInitializeBackgroundWorker.DoWork
        Try
            Logger.Log("Enter", NameOf(PaymentEngineInitializeBackgroundWorker_DoWork))
            PE.PaymentEngine_Initialize()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(PaymentEngineInitializeBackgroundWorker_DoWork))
        Finally
            Logger.Log("Exit", NameOf(PaymentEngineInitializeBackgroundWorker_DoWork))
        End Try
    End Sub

    ''' <summary>
    ''' Asks the gateway for its status in the background. Started from the window's thread, the
    ''' completion, which raises GatewayStatusChanged, comes back on that thread.
    ''' </summary>
    Private Sub CheckGatewayStatus()
        Dim worker As New BackgroundWorker
        AddHandler worker.DoWork, Sub() PE.CheckStatus()
        AddHandler worker.RunWorkerCompleted, AddressOf PE.CheckStatus_Completed
        worker.RunWorkerAsync()
    End Sub

#End Region

#Region " Members the engine calls "

    ''' <summary>
    ''' Sets the engine's status on the window's thread. Off that thread the call is queued and
    ''' this returns at once.
    ''' </summary>
    Friend Sub InvokeSetStatus(message As String, status As PeMainStatus, subStatus As PeSubStatus, initializeEntry As Boolean, data As ralroRex.xGateway.Transaction.Request, isEmv As Boolean, Optional submitButtonText As String = Nothing)
        Try
            Logger.Log("Enter", NameOf(InvokeSetStatus))
            If InvokeRequired Then
                BeginInvoke(Sub() PE.SetStatus(message, status, subStatus, initializeEntry, data, isEmv, submitButtonText))
            Else
                PE.SetStatus(message, status, subStatus, initializeEntry, data, isEmv, submitButtonText)
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(InvokeSetStatus))
        Finally
            Logger.Log("Exit", NameOf(InvokeSetStatus))
        End Try
    End Sub

    ''' <summary>
    ''' CloseWithMessage already marshals itself to the window's thread.
    ''' </summary>
    Friend Sub InvokeCloseWithMessage(defaultMessage As String)
        CloseWithMessage(defaultMessage)
    End Sub

    ''' <summary>
    ''' Puts the cursor in the entry box the engine names, with its text selected so that new input
    ''' replaces it.
    ''' </summary>
    Friend Sub SetFocus(focusTextBox As Control)
        Try
            Logger.Log("Enter", NameOf(SetFocus))
            If InvokeRequired Then
                BeginInvoke(Sub() SetFocus(focusTextBox))
                Return
            End If
            focusTextBox.Focus()
            TryCast(focusTextBox, TextBoxBase)?.SelectAll()
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(SetFocus))
        Finally
            Logger.Log("Exit", NameOf(SetFocus))
        End Try
    End Sub

    ''' <summary>
    ''' Copies the cardholder entries onto the request. Only boxes that hold a value are copied, so
    ''' what the caller sent stays when a box is left empty. The expiry and CVV go with the keyed
    ''' card's own data, so they are not kept for a later card. Allow Duplicate, when checked,
    ''' allows a duplicate.
    ''' </summary>
    Friend Sub PopulateRequest(myRequest As xTransaction.Request)
        If txtName.Text.Trim <> "" Then myRequest.xName = txtName.Text.Trim
        If txtStreet.Text.Trim <> "" Then myRequest.xStreet = txtStreet.Text.Trim
        If txtZip.Text.Trim <> "" Then myRequest.xZip = txtZip.Text.Trim
        If mnuAllowDuplicate.Checked Then myRequest.xAllowDuplicate = True
    End Sub

    ''' <summary>
    ''' The number of installments checked in the Installments menu (each item's text is its
    ''' number), or, when none is checked, what the caller's request gave.
    ''' </summary>
    Friend Function GetInstallments() As Integer
        Dim checkedItem = mnuInstallments.DropDownItems.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(item) item.Checked)
        Return If(checkedItem Is Nothing, NzInt(PE.MyEngine.Request.TryGetValue("xInstallments"), 0), NzInt(checkedItem.Text))
    End Function

    ''' <summary>
    ''' One installment count is checked at a time: checking one unchecks the others, as the EBT
    ''' items do.
    ''' </summary>
    Private Sub mnuInstallments_Click(sender As Object, e As EventArgs) Handles mnuInstallments_02.Click, mnuInstallments_03.Click, mnuInstallments_04.Click, mnuInstallments_05.Click, mnuInstallments_06.Click, mnuInstallments_07.Click, mnuInstallments_08.Click, mnuInstallments_09.Click, mnuInstallments_10.Click, mnuInstallments_11.Click, mnuInstallments_12.Click
        For Each item In mnuInstallments.DropDownItems.OfType(Of ToolStripMenuItem)()
            If item IsNot sender Then item.Checked = False
        Next
    End Sub

    Friend Function mnuDebit_Checked() As Boolean
        Return mnuDebit.Checked
    End Function

    Friend Function mnuEBTCash_Checked() As Boolean
        Return mnuEBTCash.Checked
    End Function

#End Region

#Region " Window state "

    ''' <summary>
    ''' Shows the engine's state on the window. A completed payment takes no more input, even when
    ''' a later event reports the window idle (EndedProcessing follows the approval), and nothing
    ''' that starts entry again (Edit Amount, the Options menu, Initialize Device). When the
    ''' window is idle again, the input that StartedProcessing held is given back. Every change of
    ''' state counts as activity for the idle timeout.
    ''' </summary>
    Private Sub UpdateFormState(status As PeMainStatus, subStatus As PeSubStatus)
        Dim isComplete As Boolean = status = PeMainStatus.Complete OrElse PE.PeStatus.Status = PeMainStatus.Complete
        If isComplete OrElse subStatus = PeSubStatus.Idle Then
            IgnoreKeyboardInput = isComplete
            cmdSubmit.Enabled = Not isComplete
            cmdStoredAccount.Enabled = Not isComplete
            cmdAmountEdit.Enabled = Not isComplete
            cmdKeyedEntry.Enabled = Not isComplete
            OptionsToolStripMenuItem.Enabled = Not isComplete
            mnuInitializeDevice.Enabled = Not isComplete
        End If
        RestartTimeout()
    End Sub

    ''' <summary>
    ''' Starts the idle timeout over, once FinishedPaymentEngineInitialize has armed it. A timer
    ''' ticks on the thread that starts it, so it is always started on the window's thread.
    ''' </summary>
    Private Sub RestartTimeout()
        If Not EnableTimeout Then Return
        BeginInvoke(Sub()
                        Timeout.Stop()
                        Timeout.Start()
                    End Sub)
    End Sub

#End Region

#Region " Engine events "

    ''' <summary>
    ''' Applies the request's window options before the window is shown.
    ''' </summary>
    Private Sub clsPaymentEngine_StartedLoad(sender As Object, e As StartedLoadEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StartedLoad))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.StartedLoadHandler(AddressOf clsPaymentEngine_StartedLoad)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If

            TopMost = e.Engine.KeepTopMost
            BackColor = e.Engine.Form_BackColor
            If e.Engine.ShowCenterScreen Then CenterToScreen()

            mnuMain.Visible = e.Engine.ShowMenu
            mnuAllowDuplicate.Visible = e.Engine.ShowMenu_AllowDuplicate
            mnuDebit.Visible = e.Engine.ShowMenu_Debit
            mnuEBT.Visible = e.Engine.ShowMenu_EBT
            mnuInstallments.Visible = e.Engine.ShowMenu_Installments
            mnuDeviceKeyedEntry.Visible = e.Engine.ShowMenu_DeviceKeyedEntry
            mnuDeviceKeyedEntry.Checked = e.Engine.EnableDeviceKeyedEntry

            pnlKeyPad.Visible = e.Engine.ShowKeyPad
            cmdAmountEdit.Visible = e.Engine.ShowEditAmount
            cmdKeyedEntry.Visible = e.Engine.ShowDeviceKeyedEntry
            cmdSubmit.Text = e.Engine.ProcessPaymentText

            ' The stored card is offered only when the request carries one. Its text, built from
            ' StoredAccount_Message, names the card.
            cmdStoredAccount.Visible = PE.IsStoredAccountAvailable()
            If e.StoredAccountText <> "" Then cmdStoredAccount.Text = e.StoredAccountText
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StartedLoad))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StartedLoad))
        End Try
    End Sub

    ''' <summary>
    ''' Checks the Connection item whose host the payment goes to, and starts the cardholder boxes
    ''' with the name, street and zip the caller sent, which the address check reads.
    ''' </summary>
    Private Sub clsPaymentEngine_FinishedLoad(sender As Object, e As FinishedLoadEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_FinishedLoad))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.FinishedLoadHandler(AddressOf clsPaymentEngine_FinishedLoad)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            mnuConnectionPrimary.Checked = e.GatewayURL.ToString = CStr(mnuConnectionPrimary.Tag)
            mnuConnectionSecondary.Checked = e.GatewayURL.ToString = CStr(mnuConnectionSecondary.Tag)
            txtName.Text = e.Request.xName
            txtStreet.Text = e.Request.xStreet
            txtZip.Text = e.Request.xZip
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_FinishedLoad))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_FinishedLoad))
        End Try
    End Sub

    ''' <summary>
    ''' Shows the status line in its colour. A submit text that comes with the status replaces the
    ''' button's caption; when entry starts over without one, the caption goes back to the request's
    ''' own. When entry starts over and the card box is empty, or a button holds the focus (as after
    ''' a decline, where a letter typed or swiped would press "&Retry"), the cursor goes there with
    ''' its text selected, ready for a keyed or swiped card; otherwise a card box that still holds a
    ''' keyed number keeps the focus where the engine put it, so the entry can be corrected.
    ''' </summary>
    Private Sub clsPaymentEngine_StatusChanged(sender As Object, e As StatusChangedEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StatusChanged))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.StatusChangedHandler(AddressOf clsPaymentEngine_StatusChanged)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If

            lblStatus.Text = e.Message
            lblStatus.ForeColor = e.Color

            If e.SubmitButtonText IsNot Nothing Then
                cmdSubmit.Text = e.SubmitButtonText
            ElseIf e.Initialize Then
                cmdSubmit.Text = If(PE.MyEngine.IsBalanceInquiry, "&Submit", PE.MyEngine.ProcessPaymentText)
            End If

            ' Without keyed entry, or with a terminal that takes the card itself, only the device
            ' takes the card: the entry boxes, their labels and the keypad are hidden, the buttons
            ' stay.
            If e.ShowOnlyDeviceMenu Then
                For Each entry As Control In {Panel2, Panel4, pnlCvvBorder, pnlNameBorder, pnlStreetBorder, pnlZipBorder, lblCCNum, lblExp, lblCVV, lblName, lblStreet, lblZip, pnlKeyPad}
                    entry.Visible = False
                Next
            End If
            If e.Initialize AndAlso (txtCardNumber.Text = "" OrElse TypeOf ActiveControl Is ButtonBase) Then SetFocus(txtCardNumber)

            UpdateFormState(e.Status, e.SubStatus)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StatusChanged))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StatusChanged))
        End Try
    End Sub

    ''' <summary>
    ''' Clears any earlier signature image from the status line; the new one is drawn there when it
    ''' arrives.
    ''' </summary>
    Private Sub clsPaymentEngine_RequestingSignature(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_RequestingSignature))
            If InvokeRequired Then
                Dim tempDelegate As New EventHandler(AddressOf clsPaymentEngine_RequestingSignature)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            lblStatus.Image = Nothing
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_RequestingSignature))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_RequestingSignature))
        End Try
    End Sub

    ''' <summary>
    ''' Offers the device menu items that the connected device supports.
    ''' </summary>
    Private Sub clsPaymentEngine_StartedPaymentEngineInitialize(sender As Object, e As StartedPaymentEngineInitializeEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StartedPaymentEngineInitialize))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.StartedPaymentEngineInitializeHandler(AddressOf clsPaymentEngine_StartedPaymentEngineInitialize)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            mnuInitializeDevice.Visible = e.ShowDeviceInitializeOption
            mnuDeviceInitializeHost.Visible = e.ShowDevicePvmMenuOptions
            mnuDeviceInitializePinPad.Visible = e.ShowDevicePvmMenuOptions
            mnuDeviceResetPinPad.Visible = e.ShowDevicePvmMenuOptions
            mnuDeviceUpdateOS.Visible = e.ShowDeviceUpdateOsOption
            mnuDeviceUpdateXPI.Visible = e.ShowDeviceUpdateXpiOption
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StartedPaymentEngineInitialize))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StartedPaymentEngineInitialize))
        End Try
    End Sub

    ''' <summary>
    ''' The window now waits for a card, so the idle timeout starts counting when the request set
    ''' one (Form_Timeout, in seconds).
    ''' </summary>
    Private Sub clsPaymentEngine_FinishedPaymentEngineInitialize(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_FinishedPaymentEngineInitialize))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.FinishedPaymentEngineInitializeHandler(AddressOf clsPaymentEngine_FinishedPaymentEngineInitialize)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            EnableTimeout = PE.MyEngine.Form_Timeout > 0
            If EnableTimeout Then
                Timeout.Interval = PE.MyEngine.Form_Timeout * 1000
                RestartTimeout()
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_FinishedPaymentEngineInitialize))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_FinishedPaymentEngineInitialize))
        End Try
    End Sub

    ''' <summary>
    ''' The Device menu is offered only when the payment uses an external device.
    ''' </summary>
    Private Sub clsPaymentEngine_StartedPaymentEngineValidate(sender As Object, e As StartedPaymentEngineValidateEventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StartedPaymentEngineValidate))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.StartedPaymentEngineValidateHandler(AddressOf clsPaymentEngine_StartedPaymentEngineValidate)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            mnuDevice.Visible = e.UseExternalDevice
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StartedPaymentEngineValidate))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StartedPaymentEngineValidate))
        End Try
    End Sub

    ''' <summary>
    ''' A device:initialize request only initializes the device, so the card entry is hidden.
    ''' </summary>
    Private Sub clsPaymentEngine_StartedDeviceInitialize(sender As Object, e As EventArgs)
        Try
            Logger.Log("Enter", NameOf(clsPaymentEngine_StartedDeviceInitialize))
            If InvokeRequired Then
                Dim tempDelegate As New clsPaymentEngine.StartedDeviceInitializeHandler(AddressOf clsPaymentEngine_StartedDeviceInitialize)
                BeginInvoke(tempDelegate, sender, e)
                Return
            End If
            pnlMiddle.Visible = False
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(clsPaymentEngine_StartedDeviceInitialize))
        Finally
            Logger.Log("Exit", NameOf(clsPaymentEngine_StartedDeviceInitialize))
        End Try
    End Sub

#End Region

End Class
End Namespace
