Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EwicEligibilityForm
    Inherits System.Windows.Forms.Form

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
        Me.ItemsDataGridView = New System.Windows.Forms.DataGridView()
        Me.ItemsPanel = New System.Windows.Forms.Panel()
        Me.EligibleEwicAmountLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.ewicEligibilityTabControl = New System.Windows.Forms.TabControl()
        Me.eligibilityTabPage = New System.Windows.Forms.TabPage()
        Me.ReceiptTabPage = New System.Windows.Forms.TabPage()
        Me.PrintButton = New System.Windows.Forms.Button()
        Me.ReceiptTextBox = New System.Windows.Forms.TextBox()
        CType(Me.ItemsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ItemsPanel.SuspendLayout()
        Me.ewicEligibilityTabControl.SuspendLayout()
        Me.eligibilityTabPage.SuspendLayout()
        Me.ReceiptTabPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'ItemsDataGridView
        '
        Me.ItemsDataGridView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ItemsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ItemsDataGridView.Location = New System.Drawing.Point(13, 14)
        Me.ItemsDataGridView.Margin = New System.Windows.Forms.Padding(4)
        Me.ItemsDataGridView.Name = "ItemsDataGridView"
        Me.ItemsDataGridView.RowHeadersWidth = 51
        Me.ItemsDataGridView.RowTemplate.Height = 29
        Me.ItemsDataGridView.Size = New System.Drawing.Size(1307, 374)
        Me.ItemsDataGridView.TabIndex = 0
        '
        'ItemsPanel
        '
        Me.ItemsPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ItemsPanel.BackColor = System.Drawing.Color.White
        Me.ItemsPanel.Controls.Add(Me.ItemsDataGridView)
        Me.ItemsPanel.Controls.Add(Me.EligibleEwicAmountLabel)
        Me.ItemsPanel.Controls.Add(Me.Label1)
        Me.ItemsPanel.Location = New System.Drawing.Point(7, 7)
        Me.ItemsPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ItemsPanel.Name = "ItemsPanel"
        Me.ItemsPanel.Size = New System.Drawing.Size(1333, 497)
        Me.ItemsPanel.TabIndex = 1
        '
        'EligibleEwicAmountLabel
        '
        Me.EligibleEwicAmountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EligibleEwicAmountLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.EligibleEwicAmountLabel.Location = New System.Drawing.Point(1146, 435)
        Me.EligibleEwicAmountLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.EligibleEwicAmountLabel.Name = "EligibleEwicAmountLabel"
        Me.EligibleEwicAmountLabel.Size = New System.Drawing.Size(167, 25)
        Me.EligibleEwicAmountLabel.TabIndex = 0
        Me.EligibleEwicAmountLabel.Text = "$0.00"
        Me.EligibleEwicAmountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1142, 411)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Eligible eWIC Amount"
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.AutoSize = True
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(1200, 563)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(163, 28)
        Me.CloseButton.TabIndex = 0
        Me.CloseButton.Text = "Close"
        '
        'ewicEligibilityTabControl
        '
        Me.ewicEligibilityTabControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ewicEligibilityTabControl.Controls.Add(Me.eligibilityTabPage)
        Me.ewicEligibilityTabControl.Controls.Add(Me.ReceiptTabPage)
        Me.ewicEligibilityTabControl.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ewicEligibilityTabControl.Location = New System.Drawing.Point(12, 12)
        Me.ewicEligibilityTabControl.Name = "ewicEligibilityTabControl"
        Me.ewicEligibilityTabControl.SelectedIndex = 0
        Me.ewicEligibilityTabControl.Size = New System.Drawing.Size(1355, 533)
        Me.ewicEligibilityTabControl.TabIndex = 2
        '
        'eligibilityTabPage
        '
        Me.eligibilityTabPage.Controls.Add(Me.ItemsPanel)
        Me.eligibilityTabPage.Location = New System.Drawing.Point(4, 29)
        Me.eligibilityTabPage.Name = "eligibilityTabPage"
        Me.eligibilityTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.eligibilityTabPage.Size = New System.Drawing.Size(1347, 500)
        Me.eligibilityTabPage.TabIndex = 0
        Me.eligibilityTabPage.Text = "Eligibility"
        Me.eligibilityTabPage.UseVisualStyleBackColor = True
        '
        'ReceiptTabPage
        '
        Me.ReceiptTabPage.Controls.Add(Me.PrintButton)
        Me.ReceiptTabPage.Controls.Add(Me.ReceiptTextBox)
        Me.ReceiptTabPage.Location = New System.Drawing.Point(4, 29)
        Me.ReceiptTabPage.Name = "ReceiptTabPage"
        Me.ReceiptTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.ReceiptTabPage.Size = New System.Drawing.Size(1347, 500)
        Me.ReceiptTabPage.TabIndex = 1
        Me.ReceiptTabPage.Text = "Beginning balance and redemption receipt"
        Me.ReceiptTabPage.UseVisualStyleBackColor = True
        '
        'PrintButton
        '
        Me.PrintButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PrintButton.AutoSize = True
        Me.PrintButton.Location = New System.Drawing.Point(18, 463)
        Me.PrintButton.Margin = New System.Windows.Forms.Padding(4)
        Me.PrintButton.Name = "PrintButton"
        Me.PrintButton.Size = New System.Drawing.Size(163, 30)
        Me.PrintButton.TabIndex = 1
        Me.PrintButton.Text = "Print"
        '
        'ReceiptTextBox
        '
        Me.ReceiptTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ReceiptTextBox.Location = New System.Drawing.Point(18, 21)
        Me.ReceiptTextBox.Multiline = True
        Me.ReceiptTextBox.Name = "ReceiptTextBox"
        Me.ReceiptTextBox.ReadOnly = True
        Me.ReceiptTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ReceiptTextBox.Size = New System.Drawing.Size(1312, 431)
        Me.ReceiptTextBox.TabIndex = 0
        '
        'EwicEligibilityForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(1379, 604)
        Me.Controls.Add(Me.ewicEligibilityTabControl)
        Me.Controls.Add(Me.CloseButton)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "EwicEligibilityForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "eWIC Eligiblity"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.ItemsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ItemsPanel.ResumeLayout(False)
        Me.ItemsPanel.PerformLayout()
        Me.ewicEligibilityTabControl.ResumeLayout(False)
        Me.eligibilityTabPage.ResumeLayout(False)
        Me.ReceiptTabPage.ResumeLayout(False)
        Me.ReceiptTabPage.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ItemsDataGridView As DataGridView
    Friend WithEvents ItemsPanel As Panel
    Friend WithEvents EligibleEwicAmountLabel As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents CloseButton As Button
    Friend WithEvents ewicEligibilityTabControl As TabControl
    Friend WithEvents eligibilityTabPage As TabPage
    Friend WithEvents ReceiptTabPage As TabPage
    Friend WithEvents PrintButton As Button
    Friend WithEvents ReceiptTextBox As TextBox
End Class
End Namespace
