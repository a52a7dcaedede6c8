Option Compare Text

Imports ralroRex
Imports ralroRex.Forms
Imports ralroRex.xGateway

Namespace PaymentEngine
Partial Friend Class frmPaymentEngine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The border colour of an entry box at rest, as the designer draws it, and while the box has
    ''' the cursor (the blue of the submit button).
    ''' </summary>
    Private Shared ReadOnly EntryBorderColor As Color = Color.FromArgb(223, 227, 232)
    Private Shared ReadOnly EntryBorderFocusColor As Color = Color.FromArgb(55, 87, 208)

    ''' <summary>
    ''' True from StartedProcessing to EndedProcessing, while the engine processes a payment.
    ''' </summary>
    Private IsProcessing As Boolean

    ''' <summary>
    ''' The window was left idle for the request's Form_Timeout. While the engine is processing a
    ''' payment the window is not idle, and the next tick looks again.
    ''' </summary>
    Private Sub Timeout_Tick(sender As Object, e As EventArgs) Handles Timeout.Tick
        Try
            Logger.Log("Enter", NameOf(Timeout_Tick))
            If IsProcessing OrElse PE.PeStatus.SubStatus = PeSubStatus.Processing Then Return
            Timeout.Stop()
            CloseWithMessage("Transaction timed out")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Timeout_Tick))
        Finally
            Logger.Log("Exit", NameOf(Timeout_Tick))
        End Try
    End Sub

    ''' <summary>
    ''' Keys are dropped while input is held (during processing and once the payment is complete).
    ''' Any key counts as activity for the idle timeout.
    ''' </summary>
    Private Sub frmPaymentEngine_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If IgnoreKeyboardInput Then e.SuppressKeyPress = True
        If Timeout.Enabled Then RestartTimeout()
    End Sub

    Private Sub cmdAmountEdit_Click(sender As Object, e As EventArgs) Handles cmdAmountEdit.Click
        Try
            Logger.Log("Enter", NameOf(cmdAmountEdit_Click))
            txtAmount.Enabled = True
            txtAmount.Focus()
            txtAmount.SelectAll()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(cmdAmountEdit_Click))
        Finally
            Logger.Log("Exit", NameOf(cmdAmountEdit_Click))
        End Try
    End Sub

    ''' <summary>
    ''' The edited amount goes to the engine, which reformats the box through AmountChanged, and the
    ''' device entry starts over so the device shows the new amount. The box shows currency, such as
    ''' "$12.50", so the number is read out of it first. A rejected amount is reported and the box
    ''' shows the amount in force again. Under Mono, closing the window validates the box even when
    ''' it is disabled, which is not an edit.
    ''' </summary>
    Private Sub txtAmount_Validated(sender As Object, e As EventArgs) Handles txtAmount.Validated
        If Not txtAmount.Enabled Then Return
        Try
            Logger.Log("Enter", NameOf(txtAmount_Validated))
            Dim amount As Decimal
            Dim amountText As String = If(Decimal.TryParse(txtAmount.Text, Globalization.NumberStyles.Currency, Nothing, amount), amount.ToString, txtAmount.Text)
            PE.SetAmount(amountText, Nz(PE.MyRequest.xServiceFee, ""))
            PE.SetStatus(If(PE.MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(txtAmount_Validated))
            txtAmount.Text = FormatCurrency(PE.MyRequest.xAmount).Trim()
        Finally
            txtAmount.Enabled = False
            Logger.Log("Exit", NameOf(txtAmount_Validated))
        End Try
    End Sub

    ''' <summary>
    ''' Primary and Secondary carry their gateway host in Tag; Other asks for a host name. The
    ''' chosen host is checked and the gateway's status is read again.
    ''' </summary>
    Private Sub mnuConnection_Click(sender As Object, e As EventArgs) Handles mnuConnectionPrimary.Click, mnuConnectionSecondary.Click, mnuConnectionOther.Click
        Try
            Logger.Log("Enter", NameOf(mnuConnection_Click))
            Dim item = CType(sender, ToolStripMenuItem)
            Dim host As String = If(item.Tag IsNot Nothing, CStr(item.Tag), solvodexInputBox("Gateway Host", item.Text, PE.MyEngine.Settings.GatewayURL))
            If host = "" Then Return

            Dim webServer As eHost
            If Not TryHost_eHost(host, webServer) Then Throw New InvalidValueException($"Unknown Host: {host}")

            PE.MyEngine.Settings.GatewayURL = webServer.ToString
            mnuConnectionPrimary.Checked = item Is mnuConnectionPrimary
            mnuConnectionSecondary.Checked = item Is mnuConnectionSecondary
            CheckGatewayStatus()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuConnection_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuConnection_Click))
        End Try
    End Sub

    ''' <summary>
    ''' Marks the device for initialization and connects to it again in the background, which runs
    ''' the initialization; device entry then starts over on it. A failure shows as the device
    ''' status.
    ''' </summary>
    Private Sub mnuInitializeDevice_Click(sender As Object, e As EventArgs) Handles mnuInitializeDevice.Click
        Try
            Logger.Log("Enter", NameOf(mnuInitializeDevice_Click))
            Task.Run(Sub()
                         Try
                             PE.SetDeviceStatus("", PeMainStatus.InProgress, PeSubStatus.Initializing)
                             PE.MyEngine.Settings.SetDevice_Initialization_Required("Requested")
                             PE.MyDevice = New BaseRequest(PE.MyEngine.Settings, True)
                             PE.MyDevice.InstantiatePinpad()
                             PE.SetStatus(If(PE.MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.Idle, True, Nothing, False, Nothing)
                         Catch ex As Exception
                             Logger.LogException_LogOnly(ex, NameOf(mnuInitializeDevice_Click))
                             PE.SetDeviceStatus(ex.Message, PeMainStatus.Failed, PeSubStatus.None)
                         End Try
                     End Sub)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuInitializeDevice_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuInitializeDevice_Click))
        End Try
    End Sub

    ''' <summary>
    ''' Runs the device's OS or XPI (firmware) update behind the device's wait window
    ''' (UpdateOsRequest, UpdateFirmwareRequest), then starts device entry over.
    ''' </summary>
    Private Sub mnuDeviceUpdate_Click(sender As Object, e As EventArgs) Handles mnuDeviceUpdateOS.Click, mnuDeviceUpdateXPI.Click
        Try
            Logger.Log("Enter", NameOf(mnuDeviceUpdate_Click))
            If sender Is mnuDeviceUpdateOS Then
                Call New DeviceRequest().UpdateOs(PE.MyEngine.Settings)
            Else
                Call New DeviceRequest().UpdateFirmware(PE.MyEngine.Settings)
            End If
            PE.SetStatus(If(PE.MyEngine.Settings.Internal.Debug_EnableCancelButton, "&Cancel", ""), PeMainStatus.InProgress, PeSubStatus.None, True, Nothing, False, Nothing)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(mnuDeviceUpdate_Click))
        Finally
            Logger.Log("Exit", NameOf(mnuDeviceUpdate_Click))
        End Try
    End Sub

    ''' <summary>
    ''' The button switches between keyed entry and insert/tap/swipe on the device, as the Options
    ''' menu's Keyed Entry item does.
    ''' </summary>
    Private Sub cmdKeyedEntry_Click(sender As Object, e As EventArgs) Handles cmdKeyedEntry.Click
        Try
            Logger.Log("Enter", NameOf(cmdKeyedEntry_Click))
            mnuDeviceKeyedEntry.Checked = Not mnuDeviceKeyedEntry.Checked
            mnuKeyedEntry_Click(mnuDeviceKeyedEntry, e)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(cmdKeyedEntry_Click))
        Finally
            Logger.Log("Exit", NameOf(cmdKeyedEntry_Click))
        End Try
    End Sub

    Private Sub EmailSupportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmailSupportToolStripMenuItem.Click
        Try
            Logger.Log("Enter", NameOf(EmailSupportToolStripMenuItem_Click))
            Using form As New frmEmailSupport
                form.ShowDialog(Me)
            End Using
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(EmailSupportToolStripMenuItem_Click))
        Finally
            Logger.Log("Exit", NameOf(EmailSupportToolStripMenuItem_Click))
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Try
            Logger.Log("Enter", NameOf(AboutToolStripMenuItem_Click))
            Using form As New FrmAbout
                form.ShowDialog(Me)
            End Using
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(AboutToolStripMenuItem_Click))
        Finally
            Logger.Log("Exit", NameOf(AboutToolStripMenuItem_Click))
        End Try
    End Sub

    ''' <summary>
    ''' Each entry box sits in a white panel inside a grey border panel; the border turns blue while
    ''' the box has the cursor.
    ''' </summary>
    Private Sub EntryBox_Enter(sender As Object, e As EventArgs) Handles txtCardNumber.Enter, txtExpiration.Enter, txtCVV.Enter, txtName.Enter, txtStreet.Enter, txtZip.Enter
        Try
            CType(sender, Control).Parent.Parent.BackColor = EntryBorderFocusColor
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(EntryBox_Enter))
        End Try
    End Sub

    Private Sub EntryBox_Leave(sender As Object, e As EventArgs) Handles txtCardNumber.Leave, txtExpiration.Leave, txtCVV.Leave, txtName.Leave, txtStreet.Leave, txtZip.Leave
        Try
            CType(sender, Control).Parent.Parent.BackColor = EntryBorderColor
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(EntryBox_Leave))
        End Try
    End Sub

End Class
End Namespace
