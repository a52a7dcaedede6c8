Namespace PaymentEngine
Partial Class frmPaymentEngine
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        txtName = New System.Windows.Forms.TextBox()
        txtCVV = New System.Windows.Forms.TextBox()
        txtCardNumber = New System.Windows.Forms.TextBox()
        cmdSubmit = New System.Windows.Forms.Button()
        lblName = New System.Windows.Forms.Label()
        lblCVV = New System.Windows.Forms.Label()
        lblExp = New System.Windows.Forms.Label()
        lblCCNum = New System.Windows.Forms.Label()
        pnlStatus = New System.Windows.Forms.Panel()
        lblStatus = New System.Windows.Forms.Label()
        txtExpiration = New System.Windows.Forms.MaskedTextBox()
        lblAmount = New System.Windows.Forms.Label()
        mnuMain = New System.Windows.Forms.MenuStrip()
        OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        mnuAllowDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        mnuDebit = New System.Windows.Forms.ToolStripMenuItem()
        mnuEBT = New System.Windows.Forms.ToolStripMenuItem()
        mnuEBTCash = New System.Windows.Forms.ToolStripMenuItem()
        mnuEBTFood = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_02 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_03 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_04 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_05 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_06 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_07 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_08 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_09 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_10 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_11 = New System.Windows.Forms.ToolStripMenuItem()
        mnuInstallments_12 = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceKeyedEntry = New System.Windows.Forms.ToolStripMenuItem()
        mnuDevice = New System.Windows.Forms.ToolStripMenuItem()
        mnuInitializeDevice = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceInitializeHost = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceInitializePinPad = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceResetPinPad = New System.Windows.Forms.ToolStripMenuItem()
        mnuDevicePingDevice = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceUpdateOS = New System.Windows.Forms.ToolStripMenuItem()
        mnuDeviceUpdateXPI = New System.Windows.Forms.ToolStripMenuItem()
        mnuConnection = New System.Windows.Forms.ToolStripMenuItem()
        mnuConnectionPrimary = New System.Windows.Forms.ToolStripMenuItem()
        mnuConnectionSecondary = New System.Windows.Forms.ToolStripMenuItem()
        mnuConnectionOther = New System.Windows.Forms.ToolStripMenuItem()
        HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        EmailSupportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        txtStreet = New System.Windows.Forms.TextBox()
        txtZip = New System.Windows.Forms.TextBox()
        lblZip = New System.Windows.Forms.Label()
        lblStreet = New System.Windows.Forms.Label()
        lbl1 = New System.Windows.Forms.Label()
        lbl2 = New System.Windows.Forms.Label()
        lblTab = New System.Windows.Forms.Label()
        lblBksp = New System.Windows.Forms.Label()
        lbl0 = New System.Windows.Forms.Label()
        lbl9 = New System.Windows.Forms.Label()
        lbl8 = New System.Windows.Forms.Label()
        lbl7 = New System.Windows.Forms.Label()
        lbl6 = New System.Windows.Forms.Label()
        lbl5 = New System.Windows.Forms.Label()
        lbl4 = New System.Windows.Forms.Label()
        lbl3 = New System.Windows.Forms.Label()
        StatusStrip1 = New System.Windows.Forms.StatusStrip()
        cmdRetry = New System.Windows.Forms.ToolStripDropDownButton()
        lblDeviceStatus = New System.Windows.Forms.ToolStripStatusLabel()
        StatusStrip2 = New System.Windows.Forms.StatusStrip()
        lblCustomStatus = New System.Windows.Forms.ToolStripStatusLabel()
        lblGatewayStatus = New System.Windows.Forms.ToolStripStatusLabel()
        cmdStoredAccount = New System.Windows.Forms.Button()
        tpnlMain = New System.Windows.Forms.TableLayoutPanel()
        Panel2 = New System.Windows.Forms.Panel()
        Panel3 = New System.Windows.Forms.Panel()
        Panel4 = New System.Windows.Forms.Panel()
        Panel5 = New System.Windows.Forms.Panel()
        pnlCvvBorder = New System.Windows.Forms.Panel()
        Panel7 = New System.Windows.Forms.Panel()
        pnlNameBorder = New System.Windows.Forms.Panel()
        Panel9 = New System.Windows.Forms.Panel()
        pnlStreetBorder = New System.Windows.Forms.Panel()
        Panel11 = New System.Windows.Forms.Panel()
        pnlZipBorder = New System.Windows.Forms.Panel()
        Panel13 = New System.Windows.Forms.Panel()
        Panel1 = New System.Windows.Forms.Panel()
        pnlKeyPad = New System.Windows.Forms.TableLayoutPanel()
        pnlMiddle = New System.Windows.Forms.Panel()
        pnlLoader = New System.Windows.Forms.Panel()
        pbLoader = New System.Windows.Forms.PictureBox()
        cmdKeyedEntry = New System.Windows.Forms.Button()
        cmdAmountEdit = New System.Windows.Forms.Button()
        cmdCancel = New System.Windows.Forms.Button()
        MenuBorder = New System.Windows.Forms.Panel()
        MainMenuPanel = New System.Windows.Forms.Panel()
        pnlTopBar = New System.Windows.Forms.Panel()
        pnlAmountBorder = New System.Windows.Forms.Panel()
        lblAmountNote = New System.Windows.Forms.Label()
        pnlAmount = New System.Windows.Forms.Panel()
        pnlAmountPadding = New System.Windows.Forms.Panel()
        txtAmount = New System.Windows.Forms.TextBox()
        AmountLbl = New System.Windows.Forms.Label()
        pnlTopButton = New System.Windows.Forms.FlowLayoutPanel()
        ToolTip1 = New System.Windows.Forms.ToolTip(components)
        ToolTip2 = New System.Windows.Forms.ToolTip(components)
        PaymentEngineInitializeBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        pnlStatus.SuspendLayout()
        mnuMain.SuspendLayout()
        StatusStrip1.SuspendLayout()
        StatusStrip2.SuspendLayout()
        tpnlMain.SuspendLayout()
        Panel2.SuspendLayout()
        Panel3.SuspendLayout()
        Panel4.SuspendLayout()
        Panel5.SuspendLayout()
        pnlCvvBorder.SuspendLayout()
        Panel7.SuspendLayout()
        pnlNameBorder.SuspendLayout()
        Panel9.SuspendLayout()
        pnlStreetBorder.SuspendLayout()
        Panel11.SuspendLayout()
        pnlZipBorder.SuspendLayout()
        Panel13.SuspendLayout()
        pnlKeyPad.SuspendLayout()
        pnlMiddle.SuspendLayout()
        MainMenuPanel.SuspendLayout()
        pnlTopBar.SuspendLayout()
        pnlAmountBorder.SuspendLayout()
        pnlAmount.SuspendLayout()
        pnlAmountPadding.SuspendLayout()
        pnlTopButton.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtName
        ' 
        txtName.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtName.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtName.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtName.Location = New System.Drawing.Point(3, 2)
        txtName.Name = "txtName"
        txtName.Size = New System.Drawing.Size(287, 22)
        txtName.TabIndex = 3
        ' 
        ' txtCVV
        ' 
        txtCVV.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtCVV.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtCVV.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtCVV.Location = New System.Drawing.Point(3, 2)
        txtCVV.Name = "txtCVV"
        txtCVV.Size = New System.Drawing.Size(62, 22)
        txtCVV.TabIndex = 1
        ' 
        ' txtCardNumber
        ' 
        txtCardNumber.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtCardNumber.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtCardNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        txtCardNumber.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtCardNumber.Location = New System.Drawing.Point(3, 2)
        txtCardNumber.Name = "txtCardNumber"
        txtCardNumber.Size = New System.Drawing.Size(136, 22)
        txtCardNumber.TabIndex = 0
        ' 
        ' cmdSubmit
        ' 
        cmdSubmit.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        cmdSubmit.BackColor = System.Drawing.Color.FromArgb(CByte(55), CByte(87), CByte(208))
        tpnlMain.SetColumnSpan(cmdSubmit, 3)
        cmdSubmit.FlatAppearance.BorderSize = 0
        cmdSubmit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        cmdSubmit.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        cmdSubmit.ForeColor = System.Drawing.Color.White
        cmdSubmit.Location = New System.Drawing.Point(3, 225)
        cmdSubmit.Name = "cmdSubmit"
        cmdSubmit.Size = New System.Drawing.Size(294, 40)
        cmdSubmit.TabIndex = 6
        cmdSubmit.Text = "&Process Payment"
        cmdSubmit.UseVisualStyleBackColor = True
        ' 
        ' lblName
        ' 
        lblName.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblName.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblName.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblName.Location = New System.Drawing.Point(3, 74)
        lblName.Name = "lblName"
        lblName.Size = New System.Drawing.Size(144, 19)
        lblName.TabIndex = 102
        lblName.Text = "Name"
        lblName.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' lblCVV
        ' 
        lblCVV.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblCVV.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblCVV.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblCVV.Location = New System.Drawing.Point(228, 0)
        lblCVV.Name = "lblCVV"
        lblCVV.Size = New System.Drawing.Size(69, 19)
        lblCVV.TabIndex = 103
        lblCVV.Text = "CVV"
        lblCVV.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' lblExp
        ' 
        lblExp.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblExp.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblExp.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblExp.Location = New System.Drawing.Point(153, 0)
        lblExp.Name = "lblExp"
        lblExp.Size = New System.Drawing.Size(69, 19)
        lblExp.TabIndex = 101
        lblExp.Text = "Exp"
        lblExp.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' lblCCNum
        ' 
        lblCCNum.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblCCNum.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblCCNum.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblCCNum.Location = New System.Drawing.Point(3, 0)
        lblCCNum.Name = "lblCCNum"
        lblCCNum.Size = New System.Drawing.Size(144, 19)
        lblCCNum.TabIndex = 100
        lblCCNum.Text = "Card Number"
        lblCCNum.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' pnlStatus
        ' 
        pnlStatus.Controls.Add(lblStatus)
        pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        pnlStatus.Location = New System.Drawing.Point(0, 651)
        pnlStatus.Name = "pnlStatus"
        pnlStatus.Padding = New System.Windows.Forms.Padding(10, 10, 10, 0)
        pnlStatus.Size = New System.Drawing.Size(650, 90)
        pnlStatus.TabIndex = 30
        ' 
        ' lblStatus
        ' 
        lblStatus.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        lblStatus.Cursor = System.Windows.Forms.Cursors.Hand
        lblStatus.Font = New System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblStatus.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        lblStatus.Location = New System.Drawing.Point(10, 0)
        lblStatus.Margin = New System.Windows.Forms.Padding(0)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New System.Drawing.Size(630, 90)
        lblStatus.TabIndex = 1
        lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' txtExpiration
        ' 
        txtExpiration.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtExpiration.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtExpiration.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtExpiration.Location = New System.Drawing.Point(3, 2)
        txtExpiration.Mask = "00/00"
        txtExpiration.Name = "txtExpiration"
        txtExpiration.PromptChar = "0"c
        txtExpiration.Size = New System.Drawing.Size(62, 22)
        txtExpiration.TabIndex = 2
        txtExpiration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        txtExpiration.TextMaskFormat = System.Windows.Forms.MaskFormat.IncludePrompt
        ' 
        ' lblAmount
        ' 
        lblAmount.Location = New System.Drawing.Point(0, 0)
        lblAmount.Name = "lblAmount"
        lblAmount.Size = New System.Drawing.Size(100, 23)
        lblAmount.TabIndex = 0
        ' 
        ' mnuMain
        ' 
        mnuMain.AutoSize = False
        mnuMain.BackColor = System.Drawing.Color.White
        mnuMain.ImageScalingSize = New System.Drawing.Size(20, 20)
        mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {OptionsToolStripMenuItem, mnuDevice, mnuConnection, HelpToolStripMenuItem})
        mnuMain.Location = New System.Drawing.Point(0, 0)
        mnuMain.Name = "mnuMain"
        mnuMain.Size = New System.Drawing.Size(650, 52)
        mnuMain.TabIndex = 2
        mnuMain.Text = "MenuStrip1"
        ' 
        ' OptionsToolStripMenuItem
        ' 
        OptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuAllowDuplicate, mnuDebit, mnuEBT, mnuInstallments, mnuDeviceKeyedEntry})
        OptionsToolStripMenuItem.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        OptionsToolStripMenuItem.ForeColor = System.Drawing.Color.FromArgb(CByte(154), CByte(162), CByte(176))
        OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        OptionsToolStripMenuItem.Size = New System.Drawing.Size(90, 48)
        OptionsToolStripMenuItem.Text = "Options"
        ' 
        ' mnuAllowDuplicate
        ' 
        mnuAllowDuplicate.CheckOnClick = True
        mnuAllowDuplicate.Name = "mnuAllowDuplicate"
        mnuAllowDuplicate.Size = New System.Drawing.Size(223, 26)
        mnuAllowDuplicate.Text = "Allow Duplicate"
        ' 
        ' mnuDebit
        ' 
        mnuDebit.CheckOnClick = True
        mnuDebit.Name = "mnuDebit"
        mnuDebit.Size = New System.Drawing.Size(223, 26)
        mnuDebit.Text = "Debit"
        ' 
        ' mnuEBT
        ' 
        mnuEBT.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuEBTCash, mnuEBTFood})
        mnuEBT.Name = "mnuEBT"
        mnuEBT.Size = New System.Drawing.Size(223, 26)
        mnuEBT.Text = "EBT"
        ' 
        ' mnuEBTCash
        ' 
        mnuEBTCash.CheckOnClick = True
        mnuEBTCash.Name = "mnuEBTCash"
        mnuEBTCash.Size = New System.Drawing.Size(139, 26)
        mnuEBTCash.Text = "Cash"
        ' 
        ' mnuEBTFood
        ' 
        mnuEBTFood.Checked = True
        mnuEBTFood.CheckOnClick = True
        mnuEBTFood.CheckState = System.Windows.Forms.CheckState.Checked
        mnuEBTFood.Name = "mnuEBTFood"
        mnuEBTFood.Size = New System.Drawing.Size(139, 26)
        mnuEBTFood.Text = "Food"
        ' 
        ' mnuInstallments
        ' 
        mnuInstallments.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuInstallments_02, mnuInstallments_03, mnuInstallments_04, mnuInstallments_05, mnuInstallments_06, mnuInstallments_07, mnuInstallments_08, mnuInstallments_09, mnuInstallments_10, mnuInstallments_11, mnuInstallments_12})
        mnuInstallments.Name = "mnuInstallments"
        mnuInstallments.Size = New System.Drawing.Size(223, 26)
        mnuInstallments.Text = "Installments"
        ' 
        ' mnuInstallments_02
        ' 
        mnuInstallments_02.CheckOnClick = True
        mnuInstallments_02.Name = "mnuInstallments_02"
        mnuInstallments_02.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_02.Text = "2"
        ' 
        ' mnuInstallments_03
        ' 
        mnuInstallments_03.CheckOnClick = True
        mnuInstallments_03.Name = "mnuInstallments_03"
        mnuInstallments_03.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_03.Text = "3"
        ' 
        ' mnuInstallments_04
        ' 
        mnuInstallments_04.CheckOnClick = True
        mnuInstallments_04.Name = "mnuInstallments_04"
        mnuInstallments_04.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_04.Text = "4"
        ' 
        ' mnuInstallments_05
        ' 
        mnuInstallments_05.CheckOnClick = True
        mnuInstallments_05.Name = "mnuInstallments_05"
        mnuInstallments_05.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_05.Text = "5"
        ' 
        ' mnuInstallments_06
        ' 
        mnuInstallments_06.CheckOnClick = True
        mnuInstallments_06.Name = "mnuInstallments_06"
        mnuInstallments_06.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_06.Text = "6"
        ' 
        ' mnuInstallments_07
        ' 
        mnuInstallments_07.CheckOnClick = True
        mnuInstallments_07.Name = "mnuInstallments_07"
        mnuInstallments_07.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_07.Text = "7"
        ' 
        ' mnuInstallments_08
        ' 
        mnuInstallments_08.CheckOnClick = True
        mnuInstallments_08.Name = "mnuInstallments_08"
        mnuInstallments_08.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_08.Text = "8"
        ' 
        ' mnuInstallments_09
        ' 
        mnuInstallments_09.CheckOnClick = True
        mnuInstallments_09.Name = "mnuInstallments_09"
        mnuInstallments_09.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_09.Text = "9"
        ' 
        ' mnuInstallments_10
        ' 
        mnuInstallments_10.CheckOnClick = True
        mnuInstallments_10.Name = "mnuInstallments_10"
        mnuInstallments_10.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_10.Text = "10"
        ' 
        ' mnuInstallments_11
        ' 
        mnuInstallments_11.CheckOnClick = True
        mnuInstallments_11.Name = "mnuInstallments_11"
        mnuInstallments_11.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_11.Text = "11"
        ' 
        ' mnuInstallments_12
        ' 
        mnuInstallments_12.CheckOnClick = True
        mnuInstallments_12.Name = "mnuInstallments_12"
        mnuInstallments_12.Size = New System.Drawing.Size(116, 26)
        mnuInstallments_12.Text = "12"
        ' 
        ' mnuDeviceKeyedEntry
        ' 
        mnuDeviceKeyedEntry.CheckOnClick = True
        mnuDeviceKeyedEntry.Name = "mnuDeviceKeyedEntry"
        mnuDeviceKeyedEntry.Size = New System.Drawing.Size(223, 26)
        mnuDeviceKeyedEntry.Text = "Keyed Entry"
        ' 
        ' mnuDevice
        ' 
        mnuDevice.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuInitializeDevice, mnuDeviceInitializeHost, mnuDeviceInitializePinPad, mnuDeviceResetPinPad, mnuDevicePingDevice, mnuDeviceUpdateOS, mnuDeviceUpdateXPI})
        mnuDevice.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        mnuDevice.ForeColor = System.Drawing.Color.FromArgb(CByte(154), CByte(162), CByte(176))
        mnuDevice.Name = "mnuDevice"
        mnuDevice.Size = New System.Drawing.Size(83, 48)
        mnuDevice.Text = "Device"
        ' 
        ' mnuInitializeDevice
        ' 
        mnuInitializeDevice.Name = "mnuInitializeDevice"
        mnuInitializeDevice.Size = New System.Drawing.Size(232, 26)
        mnuInitializeDevice.Text = "Initialize Device"
        mnuInitializeDevice.Visible = False
        ' 
        ' mnuDeviceInitializeHost
        ' 
        mnuDeviceInitializeHost.Name = "mnuDeviceInitializeHost"
        mnuDeviceInitializeHost.Size = New System.Drawing.Size(232, 26)
        mnuDeviceInitializeHost.Text = "Initialize Host"
        ' 
        ' mnuDeviceInitializePinPad
        ' 
        mnuDeviceInitializePinPad.Name = "mnuDeviceInitializePinPad"
        mnuDeviceInitializePinPad.Size = New System.Drawing.Size(232, 26)
        mnuDeviceInitializePinPad.Text = "Initialize Pin Pad"
        ' 
        ' mnuDeviceResetPinPad
        ' 
        mnuDeviceResetPinPad.Name = "mnuDeviceResetPinPad"
        mnuDeviceResetPinPad.Size = New System.Drawing.Size(232, 26)
        mnuDeviceResetPinPad.Text = "Reset Pin Pad"
        ' 
        ' mnuDevicePingDevice
        ' 
        mnuDevicePingDevice.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        mnuDevicePingDevice.Name = "mnuDevicePingDevice"
        mnuDevicePingDevice.Size = New System.Drawing.Size(232, 26)
        mnuDevicePingDevice.Text = "Ping Device"
        ' 
        ' mnuDeviceUpdateOS
        ' 
        mnuDeviceUpdateOS.Name = "mnuDeviceUpdateOS"
        mnuDeviceUpdateOS.Size = New System.Drawing.Size(232, 26)
        mnuDeviceUpdateOS.Text = "Update OS"
        ' 
        ' mnuDeviceUpdateXPI
        ' 
        mnuDeviceUpdateXPI.Name = "mnuDeviceUpdateXPI"
        mnuDeviceUpdateXPI.Size = New System.Drawing.Size(232, 26)
        mnuDeviceUpdateXPI.Text = "Update XPI"
        ' 
        ' mnuConnection
        ' 
        mnuConnection.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {mnuConnectionPrimary, mnuConnectionSecondary, mnuConnectionOther})
        mnuConnection.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        mnuConnection.ForeColor = System.Drawing.Color.FromArgb(CByte(154), CByte(162), CByte(176))
        mnuConnection.Name = "mnuConnection"
        mnuConnection.Size = New System.Drawing.Size(120, 48)
        mnuConnection.Text = "Connection"
        ' 
        ' mnuConnectionPrimary
        ' 
        mnuConnectionPrimary.CheckOnClick = True
        mnuConnectionPrimary.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        mnuConnectionPrimary.Name = "mnuConnectionPrimary"
        mnuConnectionPrimary.Size = New System.Drawing.Size(185, 26)
        mnuConnectionPrimary.Tag = "X1"
        mnuConnectionPrimary.Text = "Primary"
        ' 
        ' mnuConnectionSecondary
        ' 
        mnuConnectionSecondary.CheckOnClick = True
        mnuConnectionSecondary.Name = "mnuConnectionSecondary"
        mnuConnectionSecondary.Size = New System.Drawing.Size(185, 26)
        mnuConnectionSecondary.Tag = "B1"
        mnuConnectionSecondary.Text = "Secondary"
        ' 
        ' mnuConnectionOther
        ' 
        mnuConnectionOther.Name = "mnuConnectionOther"
        mnuConnectionOther.Size = New System.Drawing.Size(185, 26)
        mnuConnectionOther.Text = "Other"
        mnuConnectionOther.Visible = False
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {EmailSupportToolStripMenuItem, AboutToolStripMenuItem})
        HelpToolStripMenuItem.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        HelpToolStripMenuItem.ForeColor = System.Drawing.Color.FromArgb(CByte(154), CByte(162), CByte(176))
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New System.Drawing.Size(63, 48)
        HelpToolStripMenuItem.Text = "Help"
        ' 
        ' EmailSupportToolStripMenuItem
        ' 
        EmailSupportToolStripMenuItem.Name = "EmailSupportToolStripMenuItem"
        EmailSupportToolStripMenuItem.Size = New System.Drawing.Size(213, 26)
        EmailSupportToolStripMenuItem.Text = "Email Support"
        ' 
        ' AboutToolStripMenuItem
        ' 
        AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        AboutToolStripMenuItem.Size = New System.Drawing.Size(213, 26)
        AboutToolStripMenuItem.Text = "About"
        ' 
        ' txtStreet
        ' 
        txtStreet.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtStreet.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtStreet.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtStreet.Location = New System.Drawing.Point(3, 2)
        txtStreet.Name = "txtStreet"
        txtStreet.Size = New System.Drawing.Size(211, 22)
        txtStreet.TabIndex = 4
        ' 
        ' txtZip
        ' 
        txtZip.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtZip.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtZip.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtZip.Location = New System.Drawing.Point(3, 2)
        txtZip.Name = "txtZip"
        txtZip.Size = New System.Drawing.Size(62, 22)
        txtZip.TabIndex = 5
        ' 
        ' lblZip
        ' 
        lblZip.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblZip.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblZip.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblZip.Location = New System.Drawing.Point(228, 148)
        lblZip.Name = "lblZip"
        lblZip.Size = New System.Drawing.Size(69, 19)
        lblZip.TabIndex = 105
        lblZip.Text = "ZIP"
        lblZip.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' lblStreet
        ' 
        lblStreet.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblStreet.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblStreet.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        lblStreet.Location = New System.Drawing.Point(3, 148)
        lblStreet.Name = "lblStreet"
        lblStreet.Size = New System.Drawing.Size(144, 19)
        lblStreet.TabIndex = 104
        lblStreet.Text = "Address"
        lblStreet.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        ' 
        ' lbl1
        ' 
        lbl1.BackColor = System.Drawing.Color.White
        lbl1.Dock = System.Windows.Forms.DockStyle.Fill
        lbl1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl1.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl1.Location = New System.Drawing.Point(3, 159)
        lbl1.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl1.Name = "lbl1"
        lbl1.Size = New System.Drawing.Size(75, 75)
        lbl1.TabIndex = 107
        lbl1.Text = "1"
        lbl1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl2
        ' 
        lbl2.BackColor = System.Drawing.Color.White
        lbl2.Dock = System.Windows.Forms.DockStyle.Fill
        lbl2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl2.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl2.Location = New System.Drawing.Point(81, 159)
        lbl2.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl2.Name = "lbl2"
        lbl2.Size = New System.Drawing.Size(75, 75)
        lbl2.TabIndex = 108
        lbl2.Text = "2"
        lbl2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lblTab
        ' 
        lblTab.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        lblTab.Dock = System.Windows.Forms.DockStyle.Fill
        lblTab.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lblTab.Font = New System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblTab.Location = New System.Drawing.Point(159, 237)
        lblTab.Margin = New System.Windows.Forms.Padding(3)
        lblTab.Name = "lblTab"
        lblTab.Size = New System.Drawing.Size(74, 74)
        lblTab.TabIndex = 118
        lblTab.Text = "Tab"
        lblTab.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lblBksp
        ' 
        lblBksp.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        lblBksp.Dock = System.Windows.Forms.DockStyle.Fill
        lblBksp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lblBksp.Font = New System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblBksp.Location = New System.Drawing.Point(3, 237)
        lblBksp.Margin = New System.Windows.Forms.Padding(3)
        lblBksp.Name = "lblBksp"
        lblBksp.Size = New System.Drawing.Size(72, 74)
        lblBksp.TabIndex = 117
        lblBksp.Text = "Bksp"
        lblBksp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl0
        ' 
        lbl0.BackColor = System.Drawing.Color.White
        lbl0.Dock = System.Windows.Forms.DockStyle.Fill
        lbl0.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl0.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl0.Location = New System.Drawing.Point(81, 237)
        lbl0.Margin = New System.Windows.Forms.Padding(3, 3, 0, 3)
        lbl0.Name = "lbl0"
        lbl0.Size = New System.Drawing.Size(75, 74)
        lbl0.TabIndex = 116
        lbl0.Text = "0"
        lbl0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl9
        ' 
        lbl9.BackColor = System.Drawing.Color.White
        lbl9.Dock = System.Windows.Forms.DockStyle.Fill
        lbl9.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl9.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl9.Location = New System.Drawing.Point(159, 3)
        lbl9.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        lbl9.Name = "lbl9"
        lbl9.Size = New System.Drawing.Size(74, 75)
        lbl9.TabIndex = 115
        lbl9.Text = "9"
        lbl9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl8
        ' 
        lbl8.BackColor = System.Drawing.Color.White
        lbl8.Dock = System.Windows.Forms.DockStyle.Fill
        lbl8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl8.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl8.Location = New System.Drawing.Point(81, 3)
        lbl8.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl8.Name = "lbl8"
        lbl8.Size = New System.Drawing.Size(75, 75)
        lbl8.TabIndex = 114
        lbl8.Text = "8"
        lbl8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl7
        ' 
        lbl7.BackColor = System.Drawing.Color.White
        lbl7.Dock = System.Windows.Forms.DockStyle.Fill
        lbl7.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl7.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl7.Location = New System.Drawing.Point(3, 3)
        lbl7.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl7.Name = "lbl7"
        lbl7.Size = New System.Drawing.Size(75, 75)
        lbl7.TabIndex = 113
        lbl7.Text = "7"
        lbl7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl6
        ' 
        lbl6.BackColor = System.Drawing.Color.White
        lbl6.Dock = System.Windows.Forms.DockStyle.Fill
        lbl6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl6.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl6.Location = New System.Drawing.Point(159, 81)
        lbl6.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        lbl6.Name = "lbl6"
        lbl6.Size = New System.Drawing.Size(74, 75)
        lbl6.TabIndex = 112
        lbl6.Text = "6"
        lbl6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl5
        ' 
        lbl5.BackColor = System.Drawing.Color.White
        lbl5.Dock = System.Windows.Forms.DockStyle.Fill
        lbl5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl5.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl5.Location = New System.Drawing.Point(81, 81)
        lbl5.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl5.Name = "lbl5"
        lbl5.Size = New System.Drawing.Size(75, 75)
        lbl5.TabIndex = 111
        lbl5.Text = "5"
        lbl5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl4
        ' 
        lbl4.BackColor = System.Drawing.Color.White
        lbl4.Dock = System.Windows.Forms.DockStyle.Fill
        lbl4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl4.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl4.Location = New System.Drawing.Point(3, 81)
        lbl4.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        lbl4.Name = "lbl4"
        lbl4.Size = New System.Drawing.Size(75, 75)
        lbl4.TabIndex = 110
        lbl4.Text = "4"
        lbl4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' lbl3
        ' 
        lbl3.BackColor = System.Drawing.Color.White
        lbl3.Dock = System.Windows.Forms.DockStyle.Fill
        lbl3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        lbl3.Font = New System.Drawing.Font("Arial", 21.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl3.Location = New System.Drawing.Point(159, 159)
        lbl3.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        lbl3.Name = "lbl3"
        lbl3.Size = New System.Drawing.Size(74, 75)
        lbl3.TabIndex = 109
        lbl3.Text = "3"
        lbl3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.BackColor = System.Drawing.Color.White
        StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {cmdRetry, lblDeviceStatus})
        StatusStrip1.Location = New System.Drawing.Point(0, 808)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New System.Drawing.Size(813, 36)
        StatusStrip1.SizingGrip = False
        StatusStrip1.TabIndex = 111
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' cmdRetry
        ' 
        cmdRetry.AutoToolTip = False
        cmdRetry.BackColor = System.Drawing.Color.White
        cmdRetry.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        cmdRetry.ImageTransparentColor = System.Drawing.Color.Magenta
        cmdRetry.Margin = New System.Windows.Forms.Padding(7, 3, 7, 2)
        cmdRetry.Name = "cmdRetry"
        cmdRetry.ShowDropDownArrow = False
        cmdRetry.Size = New System.Drawing.Size(96, 31)
        cmdRetry.Text = "&Retry Device"
        cmdRetry.Visible = False
        ' 
        ' lblDeviceStatus
        ' 
        lblDeviceStatus.BackColor = System.Drawing.Color.White
        lblDeviceStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        lblDeviceStatus.Font = New System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblDeviceStatus.Name = "lblDeviceStatus"
        lblDeviceStatus.Size = New System.Drawing.Size(111, 30)
        lblDeviceStatus.Text = "Device Status:"
        lblDeviceStatus.Visible = False
        ' 
        ' StatusStrip2
        ' 
        StatusStrip2.BackColor = System.Drawing.Color.White
        StatusStrip2.ImageScalingSize = New System.Drawing.Size(20, 20)
        StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {lblCustomStatus, lblGatewayStatus})
        StatusStrip2.Location = New System.Drawing.Point(0, 771)
        StatusStrip2.Name = "StatusStrip2"
        StatusStrip2.Size = New System.Drawing.Size(813, 28)
        StatusStrip2.SizingGrip = False
        StatusStrip2.TabIndex = 112
        StatusStrip2.Text = "StatusStrip2"
        ' 
        ' lblCustomStatus
        ' 
        lblCustomStatus.BackColor = System.Drawing.Color.White
        lblCustomStatus.Font = New System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblCustomStatus.ForeColor = System.Drawing.Color.White
        lblCustomStatus.Margin = New System.Windows.Forms.Padding(0)
        lblCustomStatus.Name = "lblCustomStatus"
        lblCustomStatus.Size = New System.Drawing.Size(0, 28)
        ' 
        ' lblGatewayStatus
        ' 
        lblGatewayStatus.BackColor = System.Drawing.Color.White
        lblGatewayStatus.Font = New System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblGatewayStatus.Margin = New System.Windows.Forms.Padding(-1, 0, 0, 0)
        lblGatewayStatus.Name = "lblGatewayStatus"
        lblGatewayStatus.Size = New System.Drawing.Size(0, 28)
        ' 
        ' cmdStoredAccount
        ' 
        cmdStoredAccount.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        tpnlMain.SetColumnSpan(cmdStoredAccount, 3)
        cmdStoredAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        cmdStoredAccount.Font = New System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        cmdStoredAccount.Location = New System.Drawing.Point(3, 271)
        cmdStoredAccount.Name = "cmdStoredAccount"
        cmdStoredAccount.Size = New System.Drawing.Size(294, 40)
        cmdStoredAccount.TabIndex = 7
        cmdStoredAccount.Text = "Use Stored Card (ALT + &S)"
        cmdStoredAccount.UseVisualStyleBackColor = True
        cmdStoredAccount.Visible = False
        ' 
        ' tpnlMain
        ' 
        tpnlMain.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        tpnlMain.AutoSize = True
        tpnlMain.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        tpnlMain.ColumnCount = 3
        tpnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F))
        tpnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25F))
        tpnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25F))
        tpnlMain.Controls.Add(Panel2, 0, 1)
        tpnlMain.Controls.Add(Panel4, 1, 1)
        tpnlMain.Controls.Add(pnlCvvBorder, 2, 1)
        tpnlMain.Controls.Add(pnlNameBorder, 0, 4)
        tpnlMain.Controls.Add(cmdStoredAccount, 0, 10)
        tpnlMain.Controls.Add(cmdSubmit, 0, 9)
        tpnlMain.Controls.Add(pnlStreetBorder, 0, 7)
        tpnlMain.Controls.Add(lblCCNum, 0, 0)
        tpnlMain.Controls.Add(lblExp, 1, 0)
        tpnlMain.Controls.Add(lblName, 0, 3)
        tpnlMain.Controls.Add(lblStreet, 0, 6)
        tpnlMain.Controls.Add(lblCVV, 2, 0)
        tpnlMain.Controls.Add(pnlZipBorder, 2, 7)
        tpnlMain.Controls.Add(lblZip, 2, 6)
        tpnlMain.Location = New System.Drawing.Point(36, 11)
        tpnlMain.MaximumSize = New System.Drawing.Size(300, 0)
        tpnlMain.Name = "tpnlMain"
        tpnlMain.RowCount = 11
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F))
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F))
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F))
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        tpnlMain.Size = New System.Drawing.Size(300, 314)
        tpnlMain.TabIndex = 107
        ' 
        ' Panel2
        ' 
        Panel2.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel2.AutoSize = True
        Panel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Panel2.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        Panel2.Controls.Add(Panel3)
        Panel2.Location = New System.Drawing.Point(3, 22)
        Panel2.Name = "Panel2"
        Panel2.Size = New System.Drawing.Size(144, 29)
        Panel2.TabIndex = 120
        ' 
        ' Panel3
        ' 
        Panel3.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel3.BackColor = System.Drawing.Color.White
        Panel3.Controls.Add(txtCardNumber)
        Panel3.Location = New System.Drawing.Point(1, 1)
        Panel3.Margin = New System.Windows.Forms.Padding(1)
        Panel3.Name = "Panel3"
        Panel3.Size = New System.Drawing.Size(142, 27)
        Panel3.TabIndex = 0
        ' 
        ' Panel4
        ' 
        Panel4.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel4.AutoSize = True
        Panel4.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Panel4.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        Panel4.Controls.Add(Panel5)
        Panel4.Location = New System.Drawing.Point(153, 22)
        Panel4.Name = "Panel4"
        Panel4.Size = New System.Drawing.Size(69, 29)
        Panel4.TabIndex = 120
        ' 
        ' Panel5
        ' 
        Panel5.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel5.BackColor = System.Drawing.Color.White
        Panel5.Controls.Add(txtExpiration)
        Panel5.Location = New System.Drawing.Point(1, 1)
        Panel5.Margin = New System.Windows.Forms.Padding(1)
        Panel5.Name = "Panel5"
        Panel5.Size = New System.Drawing.Size(67, 27)
        Panel5.TabIndex = 0
        ' 
        ' pnlCvvBorder
        ' 
        pnlCvvBorder.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlCvvBorder.AutoSize = True
        pnlCvvBorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlCvvBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        pnlCvvBorder.Controls.Add(Panel7)
        pnlCvvBorder.Location = New System.Drawing.Point(228, 22)
        pnlCvvBorder.Name = "pnlCvvWrapper"
        pnlCvvBorder.Size = New System.Drawing.Size(69, 29)
        pnlCvvBorder.TabIndex = 120
        ' 
        ' Panel7
        ' 
        Panel7.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel7.BackColor = System.Drawing.Color.White
        Panel7.Controls.Add(txtCVV)
        Panel7.Location = New System.Drawing.Point(1, 1)
        Panel7.Margin = New System.Windows.Forms.Padding(1)
        Panel7.Name = "Panel7"
        Panel7.Size = New System.Drawing.Size(67, 27)
        Panel7.TabIndex = 0
        ' 
        ' pnlNameBorder
        ' 
        pnlNameBorder.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlNameBorder.AutoSize = True
        pnlNameBorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlNameBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        tpnlMain.SetColumnSpan(pnlNameBorder, 3)
        pnlNameBorder.Controls.Add(Panel9)
        pnlNameBorder.Location = New System.Drawing.Point(3, 96)
        pnlNameBorder.Name = "pnlNameWrapper"
        pnlNameBorder.Size = New System.Drawing.Size(294, 29)
        pnlNameBorder.TabIndex = 120
        ' 
        ' Panel9
        ' 
        Panel9.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel9.BackColor = System.Drawing.Color.White
        Panel9.Controls.Add(txtName)
        Panel9.Location = New System.Drawing.Point(1, 1)
        Panel9.Margin = New System.Windows.Forms.Padding(1)
        Panel9.Name = "Panel9"
        Panel9.Size = New System.Drawing.Size(292, 27)
        Panel9.TabIndex = 0
        ' 
        ' pnlStreetBorder
        ' 
        pnlStreetBorder.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlStreetBorder.AutoSize = True
        pnlStreetBorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlStreetBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        tpnlMain.SetColumnSpan(pnlStreetBorder, 2)
        pnlStreetBorder.Controls.Add(Panel11)
        pnlStreetBorder.Location = New System.Drawing.Point(3, 170)
        pnlStreetBorder.Name = "pnlStreetWrapper"
        pnlStreetBorder.Size = New System.Drawing.Size(219, 29)
        pnlStreetBorder.TabIndex = 120
        ' 
        ' Panel11
        ' 
        Panel11.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel11.BackColor = System.Drawing.Color.White
        Panel11.Controls.Add(txtStreet)
        Panel11.Location = New System.Drawing.Point(1, 1)
        Panel11.Margin = New System.Windows.Forms.Padding(1)
        Panel11.Name = "Panel11"
        Panel11.Size = New System.Drawing.Size(217, 27)
        Panel11.TabIndex = 0
        ' 
        ' pnlZipBorder
        ' 
        pnlZipBorder.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlZipBorder.AutoSize = True
        pnlZipBorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlZipBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        pnlZipBorder.Controls.Add(Panel13)
        pnlZipBorder.Location = New System.Drawing.Point(228, 170)
        pnlZipBorder.Name = "pnlZipWrapper"
        pnlZipBorder.Size = New System.Drawing.Size(69, 29)
        pnlZipBorder.TabIndex = 120
        ' 
        ' Panel13
        ' 
        Panel13.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Panel13.BackColor = System.Drawing.Color.White
        Panel13.Controls.Add(txtZip)
        Panel13.Location = New System.Drawing.Point(1, 1)
        Panel13.Margin = New System.Windows.Forms.Padding(1)
        Panel13.Name = "Panel13"
        Panel13.Size = New System.Drawing.Size(67, 27)
        Panel13.TabIndex = 0
        ' 
        ' Panel1
        ' 
        Panel1.AutoSize = True
        Panel1.Location = New System.Drawing.Point(153, 130)
        Panel1.Name = "Panel1"
        Panel1.Size = New System.Drawing.Size(69, 1)
        Panel1.TabIndex = 120
        ' 
        ' pnlKeyPad
        ' 
        pnlKeyPad.Anchor = System.Windows.Forms.AnchorStyles.Right
        pnlKeyPad.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlKeyPad.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        pnlKeyPad.ColumnCount = 3
        pnlKeyPad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F))
        pnlKeyPad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334F))
        pnlKeyPad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334F))
        pnlKeyPad.Controls.Add(lblTab, 2, 3)
        pnlKeyPad.Controls.Add(lbl4, 0, 1)
        pnlKeyPad.Controls.Add(lbl5, 1, 1)
        pnlKeyPad.Controls.Add(lbl6, 2, 1)
        pnlKeyPad.Controls.Add(lbl7, 0, 0)
        pnlKeyPad.Controls.Add(lbl1, 0, 2)
        pnlKeyPad.Controls.Add(lbl2, 1, 2)
        pnlKeyPad.Controls.Add(lbl8, 1, 0)
        pnlKeyPad.Controls.Add(lbl3, 2, 2)
        pnlKeyPad.Controls.Add(lbl9, 2, 0)
        pnlKeyPad.Controls.Add(lblBksp, 0, 3)
        pnlKeyPad.Controls.Add(lbl0, 1, 3)
        pnlKeyPad.Location = New System.Drawing.Point(388, 11)
        pnlKeyPad.Name = "pnlKeyPad"
        pnlKeyPad.RowCount = 4
        pnlKeyPad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F))
        pnlKeyPad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F))
        pnlKeyPad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F))
        pnlKeyPad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F))
        pnlKeyPad.Size = New System.Drawing.Size(236, 314)
        pnlKeyPad.TabIndex = 119
        ' 
        ' pnlMiddle
        ' 
        pnlMiddle.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlMiddle.Controls.Add(pnlKeyPad)
        pnlMiddle.Controls.Add(tpnlMain)
        pnlMiddle.Location = New System.Drawing.Point(0, 170)
        pnlMiddle.Name = "pnlMiddle"
        pnlMiddle.Size = New System.Drawing.Size(650, 365)
        pnlMiddle.TabIndex = 0
        ' 
        ' pnlLoader
        ' 
        pnlLoader.Controls.Add(pbLoader)
        pnlLoader.Visible = False
        pnlLoader.Location = New System.Drawing.Point(0, 0)
        pnlLoader.Name = "lblLoader"
        pnlLoader.Size = New System.Drawing.Size(100, 13)
        pnlLoader.TabIndex = 120
        ' 
        ' pbLoader
        ' 
        pbLoader.Image = My.Resources.Resources.BELVILIX_LOADER_GIF
        pbLoader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        pbLoader.Location = New System.Drawing.Point(0, 0)
        pbLoader.Size = New System.Drawing.Size(50, 50)
        pbLoader.Name = "pbLoader"
        pbLoader.TabIndex = 121
        ' 
        ' cmdKeyedEntry
        ' 
        cmdKeyedEntry.AutoSize = True
        cmdKeyedEntry.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        cmdKeyedEntry.BackColor = System.Drawing.Color.FromArgb(CByte(243), CByte(246), CByte(249))
        cmdKeyedEntry.FlatAppearance.BorderSize = 0
        cmdKeyedEntry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        cmdKeyedEntry.Font = New System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        cmdKeyedEntry.ForeColor = System.Drawing.Color.FromArgb(CByte(32), CByte(46), CByte(60))
        cmdKeyedEntry.Location = New System.Drawing.Point(3, 3)
        cmdKeyedEntry.Name = "cmdKeyedEntry"
        cmdKeyedEntry.Size = New System.Drawing.Size(116, 29)
        cmdKeyedEntry.TabIndex = 15
        cmdKeyedEntry.Text = "&Keyed Entry"
        cmdKeyedEntry.UseVisualStyleBackColor = True
        ' 
        ' cmdAmountEdit
        ' 
        cmdAmountEdit.AutoSize = True
        cmdAmountEdit.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        cmdAmountEdit.BackColor = System.Drawing.Color.FromArgb(CByte(243), CByte(246), CByte(249))
        cmdAmountEdit.FlatAppearance.BorderSize = 0
        cmdAmountEdit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        cmdAmountEdit.Font = New System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        cmdAmountEdit.ForeColor = System.Drawing.Color.FromArgb(CByte(32), CByte(46), CByte(60))
        cmdAmountEdit.Location = New System.Drawing.Point(125, 3)
        cmdAmountEdit.Name = "cmdAmountEdit"
        cmdAmountEdit.Size = New System.Drawing.Size(115, 29)
        cmdAmountEdit.TabIndex = 14
        cmdAmountEdit.Text = "&Edit Amount"
        cmdAmountEdit.UseVisualStyleBackColor = True
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        cmdCancel.BackgroundImage = My.Resources.Resources.x
        cmdCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        cmdCancel.FlatAppearance.BorderSize = 0
        cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        cmdCancel.Font = New System.Drawing.Font("Segoe UI", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        cmdCancel.Location = New System.Drawing.Point(586, 0)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New System.Drawing.Size(64, 52)
        cmdCancel.TabIndex = 13
        cmdCancel.TabStop = False
        cmdCancel.UseVisualStyleBackColor = False
        ' 
        ' MenuBorder
        ' 
        MenuBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        MenuBorder.Dock = System.Windows.Forms.DockStyle.Top
        MenuBorder.Location = New System.Drawing.Point(0, 55)
        MenuBorder.Name = "MenuBorder"
        MenuBorder.Size = New System.Drawing.Size(650, 1)
        MenuBorder.TabIndex = 108
        ' 
        ' MainMenuPanel
        ' 
        MainMenuPanel.AutoSize = True
        MainMenuPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        MainMenuPanel.BackColor = System.Drawing.Color.White
        MainMenuPanel.Controls.Add(cmdCancel)
        MainMenuPanel.Controls.Add(mnuMain)
        MainMenuPanel.Dock = System.Windows.Forms.DockStyle.Top
        MainMenuPanel.Location = New System.Drawing.Point(0, 0)
        MainMenuPanel.Name = "MainMenuPanel"
        MainMenuPanel.Size = New System.Drawing.Size(650, 55)
        MainMenuPanel.TabIndex = 114
        ' 
        ' pnlTopBar
        ' 
        pnlTopBar.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlTopBar.Controls.Add(pnlAmountBorder)
        pnlTopBar.Controls.Add(pnlTopButton)
        pnlTopBar.Dock = System.Windows.Forms.DockStyle.Top
        pnlTopBar.Location = New System.Drawing.Point(0, 56)
        pnlTopBar.Name = "pnlTopBar"
        pnlTopBar.Size = New System.Drawing.Size(650, 122)
        pnlTopBar.TabIndex = 108
        ' 
        ' pnlAmountBorder
        ' 
        pnlAmountBorder.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        pnlAmountBorder.AutoSize = True
        pnlAmountBorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlAmountBorder.BackColor = System.Drawing.Color.FromArgb(CByte(223), CByte(227), CByte(232))
        pnlAmountBorder.Controls.Add(lblAmountNote)
        pnlAmountBorder.Controls.Add(pnlAmount)
        pnlAmountBorder.Location = New System.Drawing.Point(388, 24)
        pnlAmountBorder.Name = "pnlAmountBorder"
        pnlAmountBorder.Size = New System.Drawing.Size(236, 84)
        pnlAmountBorder.TabIndex = 2
        ' 
        ' lblAmountNote
        ' 
        lblAmountNote.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblAmountNote.BackColor = System.Drawing.Color.White
        lblAmountNote.Font = New System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblAmountNote.Location = New System.Drawing.Point(1, 60)
        lblAmountNote.Margin = New System.Windows.Forms.Padding(1, 0, 1, 1)
        lblAmountNote.Name = "lblAmountNote"
        lblAmountNote.Size = New System.Drawing.Size(234, 23)
        lblAmountNote.TabIndex = 120
        lblAmountNote.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' pnlAmount
        ' 
        pnlAmount.AutoSize = True
        pnlAmount.BackColor = System.Drawing.Color.White
        pnlAmount.Controls.Add(pnlAmountPadding)
        pnlAmount.Controls.Add(AmountLbl)
        pnlAmount.Location = New System.Drawing.Point(1, 1)
        pnlAmount.Margin = New System.Windows.Forms.Padding(1)
        pnlAmount.Name = "pnlAmount"
        pnlAmount.Size = New System.Drawing.Size(234, 60)
        pnlAmount.TabIndex = 0
        ' 
        ' pnlAmountPadding
        ' 
        pnlAmountPadding.AutoSize = True
        pnlAmountPadding.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        pnlAmountPadding.Controls.Add(txtAmount)
        pnlAmountPadding.Dock = System.Windows.Forms.DockStyle.Right
        pnlAmountPadding.Location = New System.Drawing.Point(98, 0)
        pnlAmountPadding.Margin = New System.Windows.Forms.Padding(0)
        pnlAmountPadding.Name = "pnlAmountPadding"
        pnlAmountPadding.Size = New System.Drawing.Size(136, 60)
        pnlAmountPadding.TabIndex = 3
        ' 
        ' txtAmount
        ' 
        txtAmount.AcceptsReturn = True
        txtAmount.BackColor = System.Drawing.Color.White
        txtAmount.BorderStyle = System.Windows.Forms.BorderStyle.None
        txtAmount.Enabled = False
        txtAmount.Font = New System.Drawing.Font("Arial", 27.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtAmount.ForeColor = System.Drawing.Color.FromArgb(CByte(102), CByte(31), CByte(46), CByte(60))
        txtAmount.Location = New System.Drawing.Point(7, 7)
        txtAmount.Margin = New System.Windows.Forms.Padding(7)
        txtAmount.MinimumSize = New System.Drawing.Size(50, 43)
        txtAmount.Name = "txtAmount"
        txtAmount.Size = New System.Drawing.Size(122, 54)
        txtAmount.TabIndex = 2
        txtAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        ' 
        ' AmountLbl
        ' 
        AmountLbl.Dock = System.Windows.Forms.DockStyle.Left
        AmountLbl.Font = New System.Drawing.Font("Arial", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        AmountLbl.ForeColor = System.Drawing.Color.FromArgb(CByte(64), CByte(74), CByte(88))
        AmountLbl.Location = New System.Drawing.Point(0, 0)
        AmountLbl.Name = "AmountLbl"
        AmountLbl.Size = New System.Drawing.Size(98, 60)
        AmountLbl.TabIndex = 1
        AmountLbl.Text = "Amount"
        AmountLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' pnlTopButton
        ' 
        pnlTopButton.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        pnlTopButton.Controls.Add(cmdKeyedEntry)
        pnlTopButton.Controls.Add(cmdAmountEdit)
        pnlTopButton.Location = New System.Drawing.Point(36, 25)
        pnlTopButton.Name = "pnlTopButton"
        pnlTopButton.Size = New System.Drawing.Size(349, 82)
        pnlTopButton.TabIndex = 0
        ' 
        ' frmPaymentEngine
        ' 
        AcceptButton = cmdSubmit
        AccessibleDescription = "0"
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        BackColor = System.Drawing.Color.White
        CancelButton = cmdCancel
        ClientSize = New System.Drawing.Size(650, 675)
        Controls.Add(pnlStatus)
        Controls.Add(pnlMiddle)
        Controls.Add(StatusStrip2)
        Controls.Add(StatusStrip1)
        Controls.Add(pnlTopBar)
        Controls.Add(MenuBorder)
        Controls.Add(MainMenuPanel)
        Font = New System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        KeyPreview = True
        MainMenuStrip = mnuMain
        Name = "frmPaymentEngine"
        ShowIcon = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        pnlStatus.ResumeLayout(False)
        mnuMain.ResumeLayout(False)
        mnuMain.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        StatusStrip2.ResumeLayout(False)
        StatusStrip2.PerformLayout()
        tpnlMain.ResumeLayout(False)
        tpnlMain.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        Panel4.ResumeLayout(False)
        Panel5.ResumeLayout(False)
        Panel5.PerformLayout()
        pnlCvvBorder.ResumeLayout(False)
        Panel7.ResumeLayout(False)
        Panel7.PerformLayout()
        pnlNameBorder.ResumeLayout(False)
        Panel9.ResumeLayout(False)
        Panel9.PerformLayout()
        pnlStreetBorder.ResumeLayout(False)
        Panel11.ResumeLayout(False)
        Panel11.PerformLayout()
        pnlZipBorder.ResumeLayout(False)
        Panel13.ResumeLayout(False)
        Panel13.PerformLayout()
        pnlKeyPad.ResumeLayout(False)
        pnlMiddle.ResumeLayout(False)
        pnlMiddle.PerformLayout()
        MainMenuPanel.ResumeLayout(False)
        pnlTopBar.ResumeLayout(False)
        pnlTopBar.PerformLayout()
        pnlAmountBorder.ResumeLayout(False)
        pnlAmountBorder.PerformLayout()
        pnlAmount.ResumeLayout(False)
        pnlAmount.PerformLayout()
        pnlAmountPadding.ResumeLayout(False)
        pnlAmountPadding.PerformLayout()
        pnlTopButton.ResumeLayout(False)
        pnlTopButton.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
End Namespace
