Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class pnlDeviceSettings
    Inherits SettingsPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        DeviceInfoGroupBox = New GroupBox()
        ClassLabel = New Label()
        ClassComboBox = New ComboBox()
        CommunicationTypeLabel = New Label()
        RequireSignatureCheckBox = New CheckBox()
        UsbRadioButton = New RadioButton()
        ModelLabel = New Label()
        IpRadioButton = New RadioButton()
        DeviceNameComboBox = New ComboBox()
        ManufacturerLabel = New Label()
        DeviceManufacturerComboBox = New ComboBox()
        EnableDeviceSwipeCheckBox = New CheckBox()
        IpGroupBox = New GroupBox()
        IpAddressTextBox = New TextBox()
        IpPortNumericUpDown = New NumericUpDown()
        IPPortLabel = New Label()
        IPAddressLabel = New Label()
        UsbGroupBox = New GroupBox()
        DataBitsComboBox = New ComboBox()
        COMPortLabel = New Label()
        ComPortNumericUpDown = New NumericUpDown()
        BaudRateLabel = New Label()
        DataBitsLabel = New Label()
        ParityComboBox = New ComboBox()
        BaudRateComboBox = New ComboBox()
        ParityLabel = New Label()
        BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        FlowLayoutPanel1 = New FlowLayoutPanel()
        Panel1 = New Panel()
        InitButton = New Button()
        Panel2 = New Panel()
        SerialNumberLabel = New Label()
        SerialNumberTextBox = New TextBox()
        ToolTip = New ToolTip(components)
        DeviceInfoGroupBox.SuspendLayout()
        IpGroupBox.SuspendLayout()
        CType(IpPortNumericUpDown, ComponentModel.ISupportInitialize).BeginInit()
        UsbGroupBox.SuspendLayout()
        CType(ComPortNumericUpDown, ComponentModel.ISupportInitialize).BeginInit()
        FlowLayoutPanel1.SuspendLayout()
        Panel1.SuspendLayout()
        Panel2.SuspendLayout()
        SuspendLayout()
        ' 
        ' DeviceInfoGroupBox
        ' 
        DeviceInfoGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        DeviceInfoGroupBox.Controls.Add(ClassLabel)
        DeviceInfoGroupBox.Controls.Add(ClassComboBox)
        DeviceInfoGroupBox.Controls.Add(CommunicationTypeLabel)
        DeviceInfoGroupBox.Controls.Add(RequireSignatureCheckBox)
        DeviceInfoGroupBox.Controls.Add(UsbRadioButton)
        DeviceInfoGroupBox.Controls.Add(ModelLabel)
        DeviceInfoGroupBox.Controls.Add(IpRadioButton)
        DeviceInfoGroupBox.Controls.Add(DeviceNameComboBox)
        DeviceInfoGroupBox.Controls.Add(ManufacturerLabel)
        DeviceInfoGroupBox.Controls.Add(DeviceManufacturerComboBox)
        DeviceInfoGroupBox.Location = New Point(3, 50)
        DeviceInfoGroupBox.Name = "DeviceInfoGroupBox"
        DeviceInfoGroupBox.Size = New Size(569, 156)
        DeviceInfoGroupBox.TabIndex = 31
        DeviceInfoGroupBox.TabStop = False
        DeviceInfoGroupBox.Text = "Device Info"
        ' 
        ' ClassLabel
        ' 
        ClassLabel.AutoSize = True
        ClassLabel.Font = New Font("Calibri", 11.25F)
        ClassLabel.Location = New Point(182, 20)
        ClassLabel.Name = "ClassLabel"
        ClassLabel.Size = New Size(39, 18)
        ClassLabel.TabIndex = 32
        ClassLabel.Text = "Class"
        ' 
        ' ClassComboBox
        ' 
        ClassComboBox.Font = New Font("Calibri", 11.25F)
        ClassComboBox.FormattingEnabled = True
        ClassComboBox.Location = New Point(182, 49)
        ClassComboBox.Name = "ClassComboBox"
        ClassComboBox.Size = New Size(122, 26)
        ClassComboBox.TabIndex = 31
        ' 
        ' CommunicationTypeLabel
        ' 
        CommunicationTypeLabel.AutoSize = True
        CommunicationTypeLabel.Font = New Font("Calibri", 11.25F)
        CommunicationTypeLabel.Location = New Point(368, 20)
        CommunicationTypeLabel.Name = "CommunicationTypeLabel"
        CommunicationTypeLabel.Size = New Size(137, 18)
        CommunicationTypeLabel.TabIndex = 2
        CommunicationTypeLabel.Text = "Communication Type"
        ' 
        ' RequireSignatureCheckBox
        ' 
        RequireSignatureCheckBox.AutoSize = True
        RequireSignatureCheckBox.Font = New Font("Calibri", 11.25F)
        RequireSignatureCheckBox.Location = New Point(182, 116)
        RequireSignatureCheckBox.Name = "RequireSignatureCheckBox"
        RequireSignatureCheckBox.Size = New Size(138, 22)
        RequireSignatureCheckBox.TabIndex = 30
        RequireSignatureCheckBox.Text = "Require Signature"
        RequireSignatureCheckBox.UseVisualStyleBackColor = True
        ' 
        ' UsbRadioButton
        ' 
        UsbRadioButton.AutoSize = True
        UsbRadioButton.Font = New Font("Calibri", 11.25F)
        UsbRadioButton.Location = New Point(371, 57)
        UsbRadioButton.Name = "UsbRadioButton"
        UsbRadioButton.Size = New Size(91, 22)
        UsbRadioButton.TabIndex = 9
        UsbRadioButton.TabStop = True
        UsbRadioButton.Text = "USB/Serial"
        UsbRadioButton.UseVisualStyleBackColor = True
        ' 
        ' ModelLabel
        ' 
        ModelLabel.AutoSize = True
        ModelLabel.Font = New Font("Calibri", 11.25F)
        ModelLabel.Location = New Point(21, 86)
        ModelLabel.Name = "ModelLabel"
        ModelLabel.Size = New Size(48, 18)
        ModelLabel.TabIndex = 29
        ModelLabel.Text = "Model"
        ' 
        ' IpRadioButton
        ' 
        IpRadioButton.AutoSize = True
        IpRadioButton.Font = New Font("Calibri", 11.25F)
        IpRadioButton.Location = New Point(371, 96)
        IpRadioButton.Name = "IpRadioButton"
        IpRadioButton.Size = New Size(38, 22)
        IpRadioButton.TabIndex = 10
        IpRadioButton.TabStop = True
        IpRadioButton.Text = "IP"
        IpRadioButton.UseVisualStyleBackColor = True
        ' 
        ' DeviceNameComboBox
        ' 
        DeviceNameComboBox.AutoCompleteMode = AutoCompleteMode.Append
        DeviceNameComboBox.AutoCompleteSource = AutoCompleteSource.CustomSource
        DeviceNameComboBox.Font = New Font("Calibri", 11.25F)
        DeviceNameComboBox.FormattingEnabled = True
        DeviceNameComboBox.Location = New Point(22, 116)
        DeviceNameComboBox.Name = "DeviceNameComboBox"
        DeviceNameComboBox.Size = New Size(134, 26)
        DeviceNameComboBox.TabIndex = 28
        ' 
        ' ManufacturerLabel
        ' 
        ManufacturerLabel.AutoSize = True
        ManufacturerLabel.Font = New Font("Calibri", 11.25F)
        ManufacturerLabel.Location = New Point(22, 23)
        ManufacturerLabel.Name = "ManufacturerLabel"
        ManufacturerLabel.Size = New Size(92, 18)
        ManufacturerLabel.TabIndex = 11
        ManufacturerLabel.Text = "Manufacturer"
        ' 
        ' DeviceManufacturerComboBox
        ' 
        DeviceManufacturerComboBox.AutoCompleteMode = AutoCompleteMode.Append
        DeviceManufacturerComboBox.AutoCompleteSource = AutoCompleteSource.CustomSource
        DeviceManufacturerComboBox.Font = New Font("Calibri", 11.25F)
        DeviceManufacturerComboBox.FormattingEnabled = True
        DeviceManufacturerComboBox.Location = New Point(22, 49)
        DeviceManufacturerComboBox.Name = "DeviceManufacturerComboBox"
        DeviceManufacturerComboBox.Size = New Size(134, 26)
        DeviceManufacturerComboBox.TabIndex = 12
        ' 
        ' EnableDeviceSwipeCheckBox
        ' 
        EnableDeviceSwipeCheckBox.AutoSize = True
        EnableDeviceSwipeCheckBox.Checked = True
        EnableDeviceSwipeCheckBox.CheckState = CheckState.Checked
        EnableDeviceSwipeCheckBox.Font = New Font("Calibri", 11.25F)
        EnableDeviceSwipeCheckBox.Location = New Point(6, 7)
        EnableDeviceSwipeCheckBox.Margin = New Padding(15, 3, 3, 3)
        EnableDeviceSwipeCheckBox.Name = "EnableDeviceSwipeCheckBox"
        EnableDeviceSwipeCheckBox.Padding = New Padding(15, 0, 0, 0)
        EnableDeviceSwipeCheckBox.Size = New Size(129, 22)
        EnableDeviceSwipeCheckBox.TabIndex = 26
        EnableDeviceSwipeCheckBox.Text = "Enable Device"
        EnableDeviceSwipeCheckBox.UseVisualStyleBackColor = True
        ' 
        ' IpGroupBox
        ' 
        IpGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        IpGroupBox.Controls.Add(SerialNumberTextBox)
        IpGroupBox.Controls.Add(SerialNumberLabel)
        IpGroupBox.Controls.Add(IpAddressTextBox)
        IpGroupBox.Controls.Add(IpPortNumericUpDown)
        IpGroupBox.Controls.Add(IPPortLabel)
        IpGroupBox.Controls.Add(IPAddressLabel)
        IpGroupBox.Enabled = False
        IpGroupBox.Font = New Font("Calibri", 11.25F)
        IpGroupBox.Location = New Point(321, 3)
        IpGroupBox.Name = "IpGroupBox"
        IpGroupBox.Size = New Size(245, 241)
        IpGroupBox.TabIndex = 25
        IpGroupBox.TabStop = False
        IpGroupBox.Text = "IP Settings"
        ' 
        ' IpAddressTextBox
        ' 
        IpAddressTextBox.Font = New Font("Calibri", 11.25F)
        IpAddressTextBox.Location = New Point(16, 58)
        IpAddressTextBox.Name = "IpAddressTextBox"
        IpAddressTextBox.Size = New Size(156, 26)
        IpAddressTextBox.TabIndex = 2
        ' 
        ' IpPortNumericUpDown
        ' 
        IpPortNumericUpDown.Font = New Font("Calibri", 11.25F)
        IpPortNumericUpDown.Location = New Point(16, 196)
        IpPortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        IpPortNumericUpDown.Name = "IpPortNumericUpDown"
        IpPortNumericUpDown.Size = New Size(156, 26)
        IpPortNumericUpDown.TabIndex = 22
        ' 
        ' IPPortLabel
        ' 
        IPPortLabel.AutoSize = True
        IPPortLabel.Font = New Font("Calibri", 11.25F)
        IPPortLabel.Location = New Point(18, 167)
        IPPortLabel.Name = "IPPortLabel"
        IPPortLabel.Size = New Size(49, 18)
        IPPortLabel.TabIndex = 13
        IPPortLabel.Text = "IP Port"
        ' 
        ' IPAddressLabel
        ' 
        IPAddressLabel.Font = New Font("Calibri", 11.25F)
        IPAddressLabel.Location = New Point(16, 29)
        IPAddressLabel.Name = "IPAddressLabel"
        IPAddressLabel.Size = New Size(217, 23)
        IPAddressLabel.TabIndex = 14
        IPAddressLabel.Text = "IP Address"
        ' 
        ' UsbGroupBox
        ' 
        UsbGroupBox.Controls.Add(DataBitsComboBox)
        UsbGroupBox.Controls.Add(COMPortLabel)
        UsbGroupBox.Controls.Add(ComPortNumericUpDown)
        UsbGroupBox.Controls.Add(BaudRateLabel)
        UsbGroupBox.Controls.Add(DataBitsLabel)
        UsbGroupBox.Controls.Add(ParityComboBox)
        UsbGroupBox.Controls.Add(BaudRateComboBox)
        UsbGroupBox.Controls.Add(ParityLabel)
        UsbGroupBox.Font = New Font("Calibri", 11.25F)
        UsbGroupBox.Location = New Point(6, 3)
        UsbGroupBox.Name = "UsbGroupBox"
        UsbGroupBox.Size = New Size(309, 241)
        UsbGroupBox.TabIndex = 24
        UsbGroupBox.TabStop = False
        UsbGroupBox.Text = "USB/Serial Settings"
        ' 
        ' DataBitsComboBox
        ' 
        DataBitsComboBox.Font = New Font("Calibri", 11.25F)
        DataBitsComboBox.FormattingEnabled = True
        DataBitsComboBox.Location = New Point(179, 126)
        DataBitsComboBox.Name = "DataBitsComboBox"
        DataBitsComboBox.Size = New Size(122, 26)
        DataBitsComboBox.TabIndex = 22
        ' 
        ' COMPortLabel
        ' 
        COMPortLabel.AutoSize = True
        COMPortLabel.Font = New Font("Calibri", 11.25F)
        COMPortLabel.Location = New Point(24, 31)
        COMPortLabel.Name = "COMPortLabel"
        COMPortLabel.Size = New Size(67, 18)
        COMPortLabel.TabIndex = 18
        COMPortLabel.Text = "COM Port"
        ' 
        ' ComPortNumericUpDown
        ' 
        ComPortNumericUpDown.Font = New Font("Calibri", 11.25F)
        ComPortNumericUpDown.Location = New Point(24, 61)
        ComPortNumericUpDown.Name = "ComPortNumericUpDown"
        ComPortNumericUpDown.Size = New Size(120, 26)
        ComPortNumericUpDown.TabIndex = 19
        ComPortNumericUpDown.Value = New Decimal(New Integer() {9, 0, 0, 0})
        ' 
        ' BaudRateLabel
        ' 
        BaudRateLabel.AutoSize = True
        BaudRateLabel.Font = New Font("Calibri", 11.25F)
        BaudRateLabel.Location = New Point(179, 31)
        BaudRateLabel.Name = "BaudRateLabel"
        BaudRateLabel.Size = New Size(70, 18)
        BaudRateLabel.TabIndex = 17
        BaudRateLabel.Text = "Baud Rate"
        ' 
        ' DataBitsLabel
        ' 
        DataBitsLabel.AutoSize = True
        DataBitsLabel.Font = New Font("Calibri", 11.25F)
        DataBitsLabel.Location = New Point(179, 97)
        DataBitsLabel.Name = "DataBitsLabel"
        DataBitsLabel.Size = New Size(62, 18)
        DataBitsLabel.TabIndex = 15
        DataBitsLabel.Text = "Data Bits"
        ' 
        ' ParityComboBox
        ' 
        ParityComboBox.Font = New Font("Calibri", 11.25F)
        ParityComboBox.FormattingEnabled = True
        ParityComboBox.Location = New Point(22, 127)
        ParityComboBox.Name = "ParityComboBox"
        ParityComboBox.Size = New Size(122, 26)
        ParityComboBox.TabIndex = 21
        ' 
        ' BaudRateComboBox
        ' 
        BaudRateComboBox.Font = New Font("Calibri", 11.25F)
        BaudRateComboBox.FormattingEnabled = True
        BaudRateComboBox.Location = New Point(179, 61)
        BaudRateComboBox.Name = "BaudRateComboBox"
        BaudRateComboBox.Size = New Size(122, 26)
        BaudRateComboBox.TabIndex = 20
        ' 
        ' ParityLabel
        ' 
        ParityLabel.AutoSize = True
        ParityLabel.Font = New Font("Calibri", 11.25F)
        ParityLabel.Location = New Point(24, 98)
        ParityLabel.Name = "ParityLabel"
        ParityLabel.Size = New Size(44, 18)
        ParityLabel.TabIndex = 16
        ParityLabel.Text = "Parity"
        ' 
        ' BackgroundWorker1
        ' 
        ' 
        ' FlowLayoutPanel1
        ' 
        FlowLayoutPanel1.AutoSize = True
        FlowLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        FlowLayoutPanel1.Controls.Add(Panel1)
        FlowLayoutPanel1.Controls.Add(DeviceInfoGroupBox)
        FlowLayoutPanel1.Controls.Add(Panel2)
        FlowLayoutPanel1.FlowDirection = FlowDirection.TopDown
        FlowLayoutPanel1.Location = New Point(3, 3)
        FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        FlowLayoutPanel1.Size = New Size(575, 469)
        FlowLayoutPanel1.TabIndex = 11
        ' 
        ' Panel1
        ' 
        Panel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Panel1.Controls.Add(InitButton)
        Panel1.Controls.Add(EnableDeviceSwipeCheckBox)
        Panel1.Location = New Point(3, 3)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(569, 41)
        Panel1.TabIndex = 33
        ' 
        ' InitButton
        ' 
        InitButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        InitButton.AutoSize = True
        InitButton.BackColor = SystemColors.ControlLight
        InitButton.Font = New Font("Calibri", 11.25F)
        InitButton.Location = New Point(417, 3)
        InitButton.Margin = New Padding(3, 3, 15, 3)
        InitButton.Name = "InitButton"
        InitButton.Size = New Size(145, 33)
        InitButton.TabIndex = 27
        InitButton.Text = "Initialize Device"
        InitButton.UseVisualStyleBackColor = False
        ' 
        ' Panel2
        ' 
        Panel2.Controls.Add(UsbGroupBox)
        Panel2.Controls.Add(IpGroupBox)
        Panel2.Location = New Point(3, 212)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(569, 254)
        Panel2.TabIndex = 34
        ' 
        ' SerialNumberLabel
        ' 
        SerialNumberLabel.Font = New Font("Calibri", 11.25F)
        SerialNumberLabel.Location = New Point(16, 96)
        SerialNumberLabel.Name = "SerialNumberLabel"
        SerialNumberLabel.Size = New Size(217, 23)
        SerialNumberLabel.TabIndex = 23
        SerialNumberLabel.Text = "Serial Number"
        ' 
        ' SerialNumberTextBox
        ' 
        SerialNumberTextBox.Font = New Font("Calibri", 11.25F)
        SerialNumberTextBox.Location = New Point(16, 125)
        SerialNumberTextBox.Name = "SerialNumberTextBox"
        SerialNumberTextBox.Size = New Size(156, 26)
        SerialNumberTextBox.TabIndex = 24
        ' 
        ' pnlDeviceSettings
        ' 
        AutoSize = True
        Controls.Add(FlowLayoutPanel1)
        Name = "pnlDeviceSettings"
        Size = New Size(586, 475)
        DeviceInfoGroupBox.ResumeLayout(False)
        DeviceInfoGroupBox.PerformLayout()
        IpGroupBox.ResumeLayout(False)
        IpGroupBox.PerformLayout()
        CType(IpPortNumericUpDown, ComponentModel.ISupportInitialize).EndInit()
        UsbGroupBox.ResumeLayout(False)
        UsbGroupBox.PerformLayout()
        CType(ComPortNumericUpDown, ComponentModel.ISupportInitialize).EndInit()
        FlowLayoutPanel1.ResumeLayout(False)
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        Panel2.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private WithEvents EnableDeviceSwipeCheckBox As CheckBox
    Private WithEvents IpGroupBox As GroupBox
    Private WithEvents IpAddressTextBox As TextBox
    Private WithEvents IpPortNumericUpDown As NumericUpDown
    Private WithEvents IPPortLabel As Label
    Private WithEvents IPAddressLabel As Label
    Private WithEvents UsbGroupBox As GroupBox
    Private WithEvents DataBitsComboBox As ComboBox
    Private WithEvents COMPortLabel As Label
    Private WithEvents ComPortNumericUpDown As NumericUpDown
    Private WithEvents BaudRateLabel As Label
    Private WithEvents DataBitsLabel As Label
    Private WithEvents ParityComboBox As ComboBox
    Private WithEvents BaudRateComboBox As ComboBox
    Private WithEvents ParityLabel As Label
    Private WithEvents DeviceManufacturerComboBox As ComboBox
    Private WithEvents ManufacturerLabel As Label
    Private WithEvents IpRadioButton As RadioButton
    Private WithEvents UsbRadioButton As RadioButton
    Private WithEvents CommunicationTypeLabel As Label
    Private WithEvents ModelLabel As Label
    Private WithEvents DeviceNameComboBox As ComboBox
    Private WithEvents RequireSignatureCheckBox As CheckBox
    Friend WithEvents DeviceInfoGroupBox As GroupBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents InitButton As Button
    Friend WithEvents ClassLabel As Label
    Friend WithEvents ClassComboBox As ComboBox
    Friend WithEvents Panel2 As Panel
    Private WithEvents SerialNumberTextBox As TextBox
    Private WithEvents SerialNumberLabel As Label
    Friend WithEvents ToolTip As ToolTip
End Class
End Namespace
