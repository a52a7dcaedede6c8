Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class pnlGeneralSettings
    Inherits modPaymentEngine.SettingsPanel

    'UserControl overrides dispose to clean up the component list.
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
        KeyLabel = New Label()
        StoredAccountGroupBox = New GroupBox()
        StoredAccountMessageTextBox = New TextBox()
        StoredAccountMessageLabel = New Label()
        EnableStoredAccountsCheckBox = New CheckBox()
        FormGroupBox = New GroupBox()
        EnableShowDebitMenuCheckBox = New CheckBox()
        ExitOnDeviceErrorCheckBox = New CheckBox()
        EnableSilentModeCheckBox = New CheckBox()
        ExitOnNotApprovedCheckBox = New CheckBox()
        EnableKeyedEntryCheckBox = New CheckBox()
        ExitOnApprovedCheckBox = New CheckBox()
        TranscationGroupBox = New GroupBox()
        RequireCVVCheckBox = New CheckBox()
        RequireAVSCheckBox = New CheckBox()
        PrinterLabel = New Label()
        PrinterComboBox = New ComboBox()
        KeyTextBox = New TextBox()
        KeyMidFlowLayoutPanel = New FlowLayoutPanel()
        GeneralFlowLayoutPanel = New FlowLayoutPanel()
        StoredAccountGroupBox.SuspendLayout()
        FormGroupBox.SuspendLayout()
        TranscationGroupBox.SuspendLayout()
        KeyMidFlowLayoutPanel.SuspendLayout()
        GeneralFlowLayoutPanel.SuspendLayout()
        SuspendLayout()
        ' 
        ' KeyLabel
        ' 
        KeyLabel.Anchor = AnchorStyles.Left
        KeyLabel.AutoSize = True
        KeyLabel.Font = New Font("Calibri", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        KeyLabel.Location = New Point(3, 7)
        KeyLabel.Name = "KeyLbl"
        KeyLabel.Size = New Size(44, 24)
        KeyLabel.TabIndex = 3
        KeyLabel.Text = "Key:"
        ' 
        ' StoredAccountGroupBox
        ' 
        StoredAccountGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        StoredAccountGroupBox.Controls.Add(StoredAccountMessageTextBox)
        StoredAccountGroupBox.Controls.Add(StoredAccountMessageLabel)
        StoredAccountGroupBox.Controls.Add(EnableStoredAccountsCheckBox)
        StoredAccountGroupBox.Font = New Font("Calibri", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        StoredAccountGroupBox.Location = New Point(3, 283)
        StoredAccountGroupBox.Name = "StoredAccountGroupBox"
        StoredAccountGroupBox.Size = New Size(558, 97)
        StoredAccountGroupBox.TabIndex = 5
        StoredAccountGroupBox.TabStop = False
        StoredAccountGroupBox.Text = "Stored Account Settings"
        StoredAccountGroupBox.Visible = False
        ' 
        ' StoredAccountMessageTextBox
        ' 
        StoredAccountMessageTextBox.Location = New Point(216, 54)
        StoredAccountMessageTextBox.Name = "StoredAccountMessageTxtBox"
        StoredAccountMessageTextBox.Size = New Size(209, 32)
        StoredAccountMessageTextBox.TabIndex = 13
        StoredAccountMessageTextBox.Text = "Use {0} (ALT + &S)"
        ' 
        ' StoredAccountMessageLabel
        ' 
        StoredAccountMessageLabel.AutoSize = True
        StoredAccountMessageLabel.Location = New Point(212, 26)
        StoredAccountMessageLabel.Name = "StoredAccountMessageLbl"
        StoredAccountMessageLabel.Size = New Size(220, 24)
        StoredAccountMessageLabel.TabIndex = 1
        StoredAccountMessageLabel.Text = "Stored Account Message:"
        ' 
        ' EnableStoredAccountsCheckBox
        ' 
        EnableStoredAccountsCheckBox.AutoSize = True
        EnableStoredAccountsCheckBox.Location = New Point(15, 26)
        EnableStoredAccountsCheckBox.Name = "EnableStoredAccountsChkBox"
        EnableStoredAccountsCheckBox.Size = New Size(230, 28)
        EnableStoredAccountsCheckBox.TabIndex = 12
        EnableStoredAccountsCheckBox.Text = "Enable Stored Accounts"
        EnableStoredAccountsCheckBox.UseVisualStyleBackColor = True
        ' 
        ' FormGroupBox
        ' 
        FormGroupBox.AccessibleDescription = "ox"
        FormGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FormGroupBox.Controls.Add(EnableShowDebitMenuCheckBox)
        FormGroupBox.Controls.Add(ExitOnDeviceErrorCheckBox)
        FormGroupBox.Controls.Add(EnableSilentModeCheckBox)
        FormGroupBox.Controls.Add(ExitOnNotApprovedCheckBox)
        FormGroupBox.Controls.Add(EnableKeyedEntryCheckBox)
        FormGroupBox.Controls.Add(ExitOnApprovedCheckBox)
        FormGroupBox.Font = New Font("Calibri", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        FormGroupBox.Location = New Point(3, 51)
        FormGroupBox.Name = "FormGroupBox"
        FormGroupBox.Size = New Size(558, 114)
        FormGroupBox.TabIndex = 5
        FormGroupBox.TabStop = False
        FormGroupBox.Text = "Form Settings"
        ' 
        ' EnableShowDebitMenuCheckBox
        ' 
        EnableShowDebitMenuCheckBox.AutoSize = True
        EnableShowDebitMenuCheckBox.Location = New Point(15, 84)
        EnableShowDebitMenuCheckBox.Name = "EnableShowDebitMenuChkBox"
        EnableShowDebitMenuCheckBox.Size = New Size(181, 28)
        EnableShowDebitMenuCheckBox.TabIndex = 5
        EnableShowDebitMenuCheckBox.Text = "Show Debit Menu"
        EnableShowDebitMenuCheckBox.UseVisualStyleBackColor = True
        ' 
        ' ExitOnDeviceErrorCheckBox
        ' 
        ExitOnDeviceErrorCheckBox.AutoSize = True
        ExitOnDeviceErrorCheckBox.Location = New Point(216, 84)
        ExitOnDeviceErrorCheckBox.Name = "ExitOnDeviceErrorChkBox"
        ExitOnDeviceErrorCheckBox.Size = New Size(244, 28)
        ExitOnDeviceErrorCheckBox.TabIndex = 8
        ExitOnDeviceErrorCheckBox.Text = "Auto Exit On Device Error"
        ExitOnDeviceErrorCheckBox.UseVisualStyleBackColor = True
        ' 
        ' EnableSilentModeCheckBox
        ' 
        EnableSilentModeCheckBox.AutoSize = True
        EnableSilentModeCheckBox.Location = New Point(15, 26)
        EnableSilentModeCheckBox.Name = "EnableSilentModeChkBox"
        EnableSilentModeCheckBox.Size = New Size(195, 28)
        EnableSilentModeCheckBox.TabIndex = 3
        EnableSilentModeCheckBox.Text = "Enable Silent Mode"
        EnableSilentModeCheckBox.UseVisualStyleBackColor = True
        ' 
        ' ExitOnNotApprovedCheckBox
        ' 
        ExitOnNotApprovedCheckBox.AutoSize = True
        ExitOnNotApprovedCheckBox.Location = New Point(216, 55)
        ExitOnNotApprovedCheckBox.Name = "ExitOnNotApprovedChkBox"
        ExitOnNotApprovedCheckBox.Size = New Size(261, 28)
        ExitOnNotApprovedCheckBox.TabIndex = 7
        ExitOnNotApprovedCheckBox.Text = "Auto Exit On Not Approved"
        ExitOnNotApprovedCheckBox.UseVisualStyleBackColor = True
        ' 
        ' EnableKeyedEntryCheckBox
        ' 
        EnableKeyedEntryCheckBox.AutoSize = True
        EnableKeyedEntryCheckBox.Location = New Point(15, 55)
        EnableKeyedEntryCheckBox.Name = "EnableKeyedEntryChkBox"
        EnableKeyedEntryCheckBox.Size = New Size(193, 28)
        EnableKeyedEntryCheckBox.TabIndex = 4
        EnableKeyedEntryCheckBox.Text = "Enable Keyed Entry"
        EnableKeyedEntryCheckBox.UseVisualStyleBackColor = True
        ' 
        ' ExitOnApprovedCheckBox
        ' 
        ExitOnApprovedCheckBox.AutoSize = True
        ExitOnApprovedCheckBox.Location = New Point(216, 26)
        ExitOnApprovedCheckBox.Name = "ExitOnApprovedChkBox"
        ExitOnApprovedCheckBox.Size = New Size(225, 28)
        ExitOnApprovedCheckBox.TabIndex = 6
        ExitOnApprovedCheckBox.Text = "Auto Exit On Approved"
        ExitOnApprovedCheckBox.UseVisualStyleBackColor = True
        ' 
        ' TranscationGroupBox
        ' 
        TranscationGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TranscationGroupBox.Controls.Add(RequireCVVCheckBox)
        TranscationGroupBox.Controls.Add(RequireAVSCheckBox)
        TranscationGroupBox.Controls.Add(PrinterLabel)
        TranscationGroupBox.Controls.Add(PrinterComboBox)
        TranscationGroupBox.Font = New Font("Calibri", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        TranscationGroupBox.Location = New Point(3, 171)
        TranscationGroupBox.Name = "TranscationGroupBox"
        TranscationGroupBox.Size = New Size(558, 106)
        TranscationGroupBox.TabIndex = 1
        TranscationGroupBox.TabStop = False
        TranscationGroupBox.Text = "Transaction Settings"
        ' 
        ' RequireCVVCheckBox
        ' 
        RequireCVVCheckBox.AutoSize = True
        RequireCVVCheckBox.Location = New Point(216, 23)
        RequireCVVCheckBox.Name = "RequireCVVCheckBox"
        RequireCVVCheckBox.Size = New Size(135, 28)
        RequireCVVCheckBox.TabIndex = 11
        RequireCVVCheckBox.Text = "Require CVV"
        RequireCVVCheckBox.UseVisualStyleBackColor = True
        ' 
        ' RequireAVSCheckBox
        ' 
        RequireAVSCheckBox.AutoSize = True
        RequireAVSCheckBox.Location = New Point(382, 23)
        RequireAVSCheckBox.Name = "RequireAVSCheckBox"
        RequireAVSCheckBox.Size = New Size(133, 28)
        RequireAVSCheckBox.TabIndex = 10
        RequireAVSCheckBox.Text = "Require AVS"
        RequireAVSCheckBox.UseVisualStyleBackColor = True
        ' 
        ' PrinterLabel
        ' 
        PrinterLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        PrinterLabel.Font = New Font("Calibri", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        PrinterLabel.Location = New Point(6, 28)
        PrinterLabel.Name = "PrinterLabel"
        PrinterLabel.Size = New Size(546, 23)
        PrinterLabel.TabIndex = 7
        PrinterLabel.Text = "Printer (for receipts)"
        PrinterLabel.Visible = False
        ' 
        ' PrinterComboBox
        ' 
        PrinterComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        PrinterComboBox.FormattingEnabled = True
        PrinterComboBox.Location = New Point(9, 58)
        PrinterComboBox.Name = "PrinterComboBox"
        PrinterComboBox.Size = New Size(321, 32)
        PrinterComboBox.TabIndex = 9
        PrinterComboBox.Visible = False
        ' 
        ' KeyTextBox
        ' 
        KeyTextBox.Font = New Font("Calibri", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        KeyTextBox.Location = New Point(53, 3)
        KeyTextBox.Name = "KeyTxtBox"
        KeyTextBox.Size = New Size(285, 32)
        KeyTextBox.TabIndex = 1
        ' 
        ' KeyMidFlowLayoutPanel
        ' 
        KeyMidFlowLayoutPanel.Controls.Add(KeyLabel)
        KeyMidFlowLayoutPanel.Controls.Add(KeyTextBox)
        KeyMidFlowLayoutPanel.Location = New Point(3, 3)
        KeyMidFlowLayoutPanel.Name = "KeyMidFlowLayoutPanel"
        KeyMidFlowLayoutPanel.Size = New Size(558, 42)
        KeyMidFlowLayoutPanel.TabIndex = 9
        ' 
        ' GeneralFlowLayoutPanel
        ' 
        GeneralFlowLayoutPanel.Controls.Add(KeyMidFlowLayoutPanel)
        GeneralFlowLayoutPanel.Controls.Add(FormGroupBox)
        GeneralFlowLayoutPanel.Controls.Add(TranscationGroupBox)
        GeneralFlowLayoutPanel.Controls.Add(StoredAccountGroupBox)
        GeneralFlowLayoutPanel.FlowDirection = FlowDirection.TopDown
        GeneralFlowLayoutPanel.Location = New Point(3, 3)
        GeneralFlowLayoutPanel.Name = "GeneralFlowLayoutPanel"
        GeneralFlowLayoutPanel.Size = New Size(561, 391)
        GeneralFlowLayoutPanel.TabIndex = 10
        ' 
        ' pnlGeneralSettings
        ' 
        Controls.Add(GeneralFlowLayoutPanel)
        Name = "pnlGeneralSettings"
        Size = New Size(570, 404)
        StoredAccountGroupBox.ResumeLayout(False)
        StoredAccountGroupBox.PerformLayout()
        FormGroupBox.ResumeLayout(False)
        FormGroupBox.PerformLayout()
        TranscationGroupBox.ResumeLayout(False)
        TranscationGroupBox.PerformLayout()
        KeyMidFlowLayoutPanel.ResumeLayout(False)
        KeyMidFlowLayoutPanel.PerformLayout()
        GeneralFlowLayoutPanel.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Private WithEvents KeyTextBox As TextBox
    Private WithEvents KeyLabel As Label

    Private WithEvents StoredAccountGroupBox As GroupBox
    Private WithEvents StoredAccountMessageTextBox As TextBox
    Private WithEvents StoredAccountMessageLabel As Label
    Private WithEvents EnableStoredAccountsCheckBox As CheckBox
    Private WithEvents FormGroupBox As GroupBox
    Private WithEvents EnableShowDebitMenuCheckBox As CheckBox
    Private WithEvents ExitOnDeviceErrorCheckBox As CheckBox
    Private WithEvents EnableSilentModeCheckBox As CheckBox
    Private WithEvents ExitOnNotApprovedCheckBox As CheckBox
    Private WithEvents EnableKeyedEntryCheckBox As CheckBox
    Private WithEvents ExitOnApprovedCheckBox As CheckBox
    Private WithEvents TranscationGroupBox As GroupBox
    Private WithEvents RequireCVVCheckBox As CheckBox
    Private WithEvents RequireAVSCheckBox As CheckBox
    Friend WithEvents PrinterComboBox As ComboBox
    Friend WithEvents PrinterLabel As Label
    Friend WithEvents KeyMidFlowLayoutPanel As FlowLayoutPanel
    Friend WithEvents GeneralFlowLayoutPanel As FlowLayoutPanel

End Class
End Namespace
