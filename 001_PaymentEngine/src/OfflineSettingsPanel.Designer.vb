Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OfflineSettingsPanel
    Inherits PaymentEngine.SettingsPanel

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SupportedTxnsLabel = New System.Windows.Forms.Label()
        Me.SupportedTxnsCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.PromptBeforeContinueCheckBox = New System.Windows.Forms.CheckBox()
        Me.OfflineTxnMaxAmountNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.EnableOfflineTxnCheckBox = New System.Windows.Forms.CheckBox()
        Me.MaxAmountAllowedLabel = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.RequireCustomerSelectionCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.OfflineTxnMaxAmountNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SupportedTxnsLabel
        '
        Me.SupportedTxnsLabel.Enabled = False
        Me.SupportedTxnsLabel.Location = New System.Drawing.Point(3, 151)
        Me.SupportedTxnsLabel.Margin = New System.Windows.Forms.Padding(3, 10, 3, 0)
        Me.SupportedTxnsLabel.Name = "SupportedTxnsLabel"
        Me.SupportedTxnsLabel.Size = New System.Drawing.Size(354, 26)
        Me.SupportedTxnsLabel.TabIndex = 11
        Me.SupportedTxnsLabel.Text = "Supported transactions:"
        '
        'SupportedTxnsCheckedListBox
        '
        Me.SupportedTxnsCheckedListBox.Enabled = False
        Me.SupportedTxnsCheckedListBox.FormattingEnabled = True
        Me.SupportedTxnsCheckedListBox.Items.AddRange(New Object() {"Credit Card -Sales", "Credit Card -Return", "EBT- Sales"})
        Me.SupportedTxnsCheckedListBox.Location = New System.Drawing.Point(3, 180)
        Me.SupportedTxnsCheckedListBox.Name = "SupportedTxnsCheckedListBox"
        Me.SupportedTxnsCheckedListBox.Size = New System.Drawing.Size(192, 89)
        Me.SupportedTxnsCheckedListBox.TabIndex = 10
        '
        'PromptBeforeContinueCheckBox
        '
        Me.PromptBeforeContinueCheckBox.AutoSize = True
        Me.PromptBeforeContinueCheckBox.Enabled = False
        Me.PromptBeforeContinueCheckBox.Location = New System.Drawing.Point(3, 36)
        Me.PromptBeforeContinueCheckBox.Margin = New System.Windows.Forms.Padding(3, 10, 3, 3)
        Me.PromptBeforeContinueCheckBox.Name = "PromptBeforeContinueCheckBox"
        Me.PromptBeforeContinueCheckBox.Size = New System.Drawing.Size(215, 20)
        Me.PromptBeforeContinueCheckBox.TabIndex = 9
        Me.PromptBeforeContinueCheckBox.Text = "Display prompt before continue"
        Me.PromptBeforeContinueCheckBox.UseVisualStyleBackColor = True
        '
        'OfflineTxnMaxAmountNumericUpDown
        '
        Me.OfflineTxnMaxAmountNumericUpDown.DecimalPlaces = 2
        Me.OfflineTxnMaxAmountNumericUpDown.Enabled = False
        Me.OfflineTxnMaxAmountNumericUpDown.Location = New System.Drawing.Point(3, 116)
        Me.OfflineTxnMaxAmountNumericUpDown.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.OfflineTxnMaxAmountNumericUpDown.Name = "OfflineTxnMaxAmountNumericUpDown"
        Me.OfflineTxnMaxAmountNumericUpDown.Size = New System.Drawing.Size(168, 22)
        Me.OfflineTxnMaxAmountNumericUpDown.TabIndex = 8
        Me.OfflineTxnMaxAmountNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EnableOfflineTxnCheckBox
        '
        Me.EnableOfflineTxnCheckBox.AutoSize = True
        Me.EnableOfflineTxnCheckBox.Location = New System.Drawing.Point(3, 3)
        Me.EnableOfflineTxnCheckBox.Name = "EnableOfflineTxnCheckBox"
        Me.EnableOfflineTxnCheckBox.Size = New System.Drawing.Size(80, 20)
        Me.EnableOfflineTxnCheckBox.TabIndex = 7
        Me.EnableOfflineTxnCheckBox.Text = "Enabled"
        Me.EnableOfflineTxnCheckBox.UseVisualStyleBackColor = True
        '
        'MaxAmountAllowedLabel
        '
        Me.MaxAmountAllowedLabel.AutoSize = True
        Me.MaxAmountAllowedLabel.Enabled = False
        Me.MaxAmountAllowedLabel.Location = New System.Drawing.Point(3, 97)
        Me.MaxAmountAllowedLabel.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.MaxAmountAllowedLabel.Name = "MaxAmountAllowedLabel"
        Me.MaxAmountAllowedLabel.Size = New System.Drawing.Size(132, 16)
        Me.MaxAmountAllowedLabel.TabIndex = 1
        Me.MaxAmountAllowedLabel.Text = "Max amount allowed:"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.EnableOfflineTxnCheckBox)
        Me.FlowLayoutPanel1.Controls.Add(Me.PromptBeforeContinueCheckBox)
        Me.FlowLayoutPanel1.Controls.Add(Me.RequireCustomerSelectionCheckBox)
        Me.FlowLayoutPanel1.Controls.Add(Me.MaxAmountAllowedLabel)
        Me.FlowLayoutPanel1.Controls.Add(Me.OfflineTxnMaxAmountNumericUpDown)
        Me.FlowLayoutPanel1.Controls.Add(Me.SupportedTxnsLabel)
        Me.FlowLayoutPanel1.Controls.Add(Me.SupportedTxnsCheckedListBox)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(498, 470)
        Me.FlowLayoutPanel1.TabIndex = 14
        '
        'RequireCustomerSelectionCheckBox
        '
        Me.RequireCustomerSelectionCheckBox.AutoSize = True
        Me.RequireCustomerSelectionCheckBox.Enabled = False
        Me.RequireCustomerSelectionCheckBox.Location = New System.Drawing.Point(3, 69)
        Me.RequireCustomerSelectionCheckBox.Margin = New System.Windows.Forms.Padding(3, 10, 3, 3)
        Me.RequireCustomerSelectionCheckBox.Name = "RequireCustomerSelectionCheckBox"
        Me.RequireCustomerSelectionCheckBox.Size = New System.Drawing.Size(192, 20)
        Me.RequireCustomerSelectionCheckBox.TabIndex = 9
        Me.RequireCustomerSelectionCheckBox.Text = "Require customer selection"
        Me.RequireCustomerSelectionCheckBox.UseVisualStyleBackColor = True
        '
        'OfflineSettingsPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.MinimumSize = New System.Drawing.Size(498, 361)
        Me.Name = "OfflineSettingsPanel"
        Me.Size = New System.Drawing.Size(498, 470)
        CType(Me.OfflineTxnMaxAmountNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents SupportedTxnsLabel As Label
    Private WithEvents SupportedTxnsCheckedListBox As CheckedListBox
    Private WithEvents PromptBeforeContinueCheckBox As CheckBox
    Private WithEvents OfflineTxnMaxAmountNumericUpDown As NumericUpDown
    Private WithEvents MaxAmountAllowedLabel As Label
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Private WithEvents RequireCustomerSelectionCheckBox As CheckBox
    Public WithEvents EnableOfflineTxnCheckBox As CheckBox
End Class
End Namespace
