Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EwicBalanceForm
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
    Private Sub InitializeComponent()
        Me.EwicBalanceDataGridView = New System.Windows.Forms.DataGridView()
        Me.PrintBalanceButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        CType(Me.EwicBalanceDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'EwicBalanceDataGridView
        '
        Me.EwicBalanceDataGridView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EwicBalanceDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EwicBalanceDataGridView.Location = New System.Drawing.Point(12, 31)
        Me.EwicBalanceDataGridView.Name = "EwicBalanceDataGridView"
        Me.EwicBalanceDataGridView.RowHeadersWidth = 51
        Me.EwicBalanceDataGridView.RowTemplate.Height = 24
        Me.EwicBalanceDataGridView.Size = New System.Drawing.Size(810, 370)
        Me.EwicBalanceDataGridView.TabIndex = 0
        '
        'PrintBalanceButton
        '
        Me.PrintBalanceButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PrintBalanceButton.Location = New System.Drawing.Point(546, 409)
        Me.PrintBalanceButton.Name = "PrintBalanceButton"
        Me.PrintBalanceButton.Size = New System.Drawing.Size(130, 29)
        Me.PrintBalanceButton.TabIndex = 1
        Me.PrintBalanceButton.Text = "Print Balance"
        Me.PrintBalanceButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(692, 409)
        Me.CloseButton.Name = "Button1"
        Me.CloseButton.Size = New System.Drawing.Size(130, 29)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'EwicBalanceForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(850, 450)
        Me.Controls.Add(Me.EwicBalanceDataGridView)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.PrintBalanceButton)
        Me.KeyPreview = True
        Me.MinimizeBox = False
        Me.Name = "EwicBalanceForm"
        Me.ShowIcon = False
        Me.Text = "eWIC Balance"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.EwicBalanceDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents EwicBalanceDataGridView As DataGridView
    Friend WithEvents PrintBalanceButton As Button
    Friend WithEvents CloseButton As Button
End Class
End Namespace
