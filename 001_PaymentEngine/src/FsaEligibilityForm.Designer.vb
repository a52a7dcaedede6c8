Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FsaEligibilityForm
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ItemsDataGridView = New System.Windows.Forms.DataGridView()
        Me.ItemsPanel = New System.Windows.Forms.Panel()
        Me.EligibleFsaAmountLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        CType(Me.ItemsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ItemsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ItemsDataGridView
        '
        Me.ItemsDataGridView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ItemsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ItemsDataGridView.Location = New System.Drawing.Point(13, 14)
        Me.ItemsDataGridView.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ItemsDataGridView.Name = "ItemsDataGridView"
        Me.ItemsDataGridView.RowHeadersWidth = 51
        Me.ItemsDataGridView.RowTemplate.Height = 29
        Me.ItemsDataGridView.Size = New System.Drawing.Size(1100, 431)
        Me.ItemsDataGridView.TabIndex = 0
        '
        'ItemsPanel
        '
        Me.ItemsPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ItemsPanel.BackColor = System.Drawing.Color.White
        Me.ItemsPanel.Controls.Add(Me.ItemsDataGridView)
        Me.ItemsPanel.Controls.Add(Me.EligibleFsaAmountLabel)
        Me.ItemsPanel.Controls.Add(Me.Label1)
        Me.ItemsPanel.Location = New System.Drawing.Point(27, 25)
        Me.ItemsPanel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ItemsPanel.Name = "ItemsPanel"
        Me.ItemsPanel.Size = New System.Drawing.Size(1145, 554)
        Me.ItemsPanel.TabIndex = 1
        '
        'EligibleFsaAmountLabel
        '
        Me.EligibleFsaAmountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EligibleFsaAmountLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.EligibleFsaAmountLabel.Location = New System.Drawing.Point(1001, 492)
        Me.EligibleFsaAmountLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.EligibleFsaAmountLabel.Name = "EligibleFsaAmountLabel"
        Me.EligibleFsaAmountLabel.Size = New System.Drawing.Size(92, 25)
        Me.EligibleFsaAmountLabel.TabIndex = 0
        Me.EligibleFsaAmountLabel.Text = "$0.00"
        Me.EligibleFsaAmountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(949, 476)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Eligible FSA Amount"
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.AutoSize = True
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(1009, 600)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(163, 28)
        Me.CloseButton.TabIndex = 0
        Me.CloseButton.Text = "Close"
        '
        'FsaEligibilityForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(1212, 662)
        Me.Controls.Add(Me.ItemsPanel)
        Me.Controls.Add(Me.CloseButton)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MinimizeBox = False
        Me.Name = "FsaEligibilityForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Fsa Eligiblity"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.ItemsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ItemsPanel.ResumeLayout(False)
        Me.ItemsPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ItemsDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents ItemsPanel As System.Windows.Forms.Panel
    Friend WithEvents EligibleFsaAmountLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CloseButton As System.Windows.Forms.Button
End Class
End Namespace
