Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTokenSelector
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
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.pnlManageCards = New System.Windows.Forms.Panel()
        Me.gbDetails = New System.Windows.Forms.GroupBox()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.TxbDescription = New System.Windows.Forms.TextBox()
        Me.Description = New System.Windows.Forms.Label()
        Me.MakePrimary = New System.Windows.Forms.CheckBox()
        Me.btnDeleteCard = New System.Windows.Forms.Button()
        Me.btnAddCard = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.BtnChargeCard1 = New System.Windows.Forms.Button()
        Me.TokensGridView = New System.Windows.Forms.DataGridView()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllowDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxbExpiration = New System.Windows.Forms.MaskedTextBox()
        Me.pnlManageCards.SuspendLayout()
        Me.gbDetails.SuspendLayout()
        CType(Me.TokensGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Cancel
        '
        Me.Cancel.BackColor = System.Drawing.Color.Khaki
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Cancel.Location = New System.Drawing.Point(500, 402)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(133, 42)
        Me.Cancel.TabIndex = 4
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = False
        '
        'pnlManageCards
        '
        Me.pnlManageCards.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlManageCards.Controls.Add(Me.gbDetails)
        Me.pnlManageCards.Controls.Add(Me.btnDeleteCard)
        Me.pnlManageCards.Controls.Add(Me.btnAddCard)
        Me.pnlManageCards.Controls.Add(Me.btnUpdate)
        Me.pnlManageCards.Location = New System.Drawing.Point(12, 219)
        Me.pnlManageCards.Name = "pnlManageCards"
        Me.pnlManageCards.Size = New System.Drawing.Size(621, 168)
        Me.pnlManageCards.TabIndex = 8
        Me.pnlManageCards.Visible = False
        '
        'gbDetails
        '
        Me.gbDetails.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.gbDetails.Controls.Add(Me.TxbExpiration)
        Me.gbDetails.Controls.Add(Me.Label1)
        Me.gbDetails.Controls.Add(Me.btnApply)
        Me.gbDetails.Controls.Add(Me.TxbDescription)
        Me.gbDetails.Controls.Add(Me.Description)
        Me.gbDetails.Controls.Add(Me.MakePrimary)
        Me.gbDetails.Enabled = False
        Me.gbDetails.Location = New System.Drawing.Point(276, 8)
        Me.gbDetails.Name = "gbDetails"
        Me.gbDetails.Size = New System.Drawing.Size(336, 155)
        Me.gbDetails.TabIndex = 18
        Me.gbDetails.TabStop = False
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnApply.Location = New System.Drawing.Point(148, 114)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(165, 33)
        Me.btnApply.TabIndex = 18
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = False
        '
        'TxbDescription
        '
        Me.TxbDescription.Location = New System.Drawing.Point(9, 31)
        Me.TxbDescription.Multiline = True
        Me.TxbDescription.Name = "TxbDescription"
        Me.TxbDescription.Size = New System.Drawing.Size(304, 32)
        Me.TxbDescription.TabIndex = 16
        '
        'Description
        '
        Me.Description.AutoSize = True
        Me.Description.Location = New System.Drawing.Point(6, 13)
        Me.Description.Name = "Description"
        Me.Description.Size = New System.Drawing.Size(60, 13)
        Me.Description.TabIndex = 17
        Me.Description.Text = "Description"
        '
        'MakePrimary
        '
        Me.MakePrimary.AutoSize = True
        Me.MakePrimary.Location = New System.Drawing.Point(9, 123)
        Me.MakePrimary.Name = "MakePrimary"
        Me.MakePrimary.Size = New System.Drawing.Size(66, 17)
        Me.MakePrimary.TabIndex = 15
        Me.MakePrimary.Text = "Primary?"
        Me.MakePrimary.UseVisualStyleBackColor = True
        '
        'btnDeleteCard
        '
        Me.btnDeleteCard.BackColor = System.Drawing.SystemColors.GrayText
        Me.btnDeleteCard.Location = New System.Drawing.Point(6, 106)
        Me.btnDeleteCard.Name = "btnDeleteCard"
        Me.btnDeleteCard.Size = New System.Drawing.Size(254, 43)
        Me.btnDeleteCard.TabIndex = 3
        Me.btnDeleteCard.Text = "Delete Card"
        Me.btnDeleteCard.UseVisualStyleBackColor = False
        '
        'btnAddCard
        '
        Me.btnAddCard.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnAddCard.Location = New System.Drawing.Point(6, 8)
        Me.btnAddCard.Name = "btnAddCard"
        Me.btnAddCard.Size = New System.Drawing.Size(254, 43)
        Me.btnAddCard.TabIndex = 1
        Me.btnAddCard.Text = "Add New Card"
        Me.btnAddCard.UseVisualStyleBackColor = False
        '
        'btnUpdate
        '
        Me.btnUpdate.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnUpdate.Location = New System.Drawing.Point(6, 57)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(254, 43)
        Me.btnUpdate.TabIndex = 2
        Me.btnUpdate.Text = "Update Card"
        Me.btnUpdate.UseVisualStyleBackColor = False
        '
        'BtnChargeCard1
        '
        Me.BtnChargeCard1.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.BtnChargeCard1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.BtnChargeCard1.Location = New System.Drawing.Point(12, 401)
        Me.BtnChargeCard1.Name = "BtnChargeCard1"
        Me.BtnChargeCard1.Size = New System.Drawing.Size(482, 45)
        Me.BtnChargeCard1.TabIndex = 1
        Me.BtnChargeCard1.Text = "Charge Card"
        Me.BtnChargeCard1.UseVisualStyleBackColor = False
        Me.BtnChargeCard1.Visible = False
        '
        'TokensGridView
        '
        Me.TokensGridView.AllowUserToAddRows = False
        Me.TokensGridView.AllowUserToDeleteRows = False
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TokensGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.TokensGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TokensGridView.DefaultCellStyle = DataGridViewCellStyle8
        Me.TokensGridView.Location = New System.Drawing.Point(12, 39)
        Me.TokensGridView.MultiSelect = False
        Me.TokensGridView.Name = "TokensGridView"
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.TokensGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.TokensGridView.RowHeadersVisible = False
        Me.TokensGridView.RowHeadersWidth = 60
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        Me.TokensGridView.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.TokensGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.TokensGridView.Size = New System.Drawing.Size(621, 162)
        Me.TokensGridView.TabIndex = 5
        '
        'mnuMain
        '
        Me.mnuMain.BackColor = System.Drawing.SystemColors.ControlLight
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(642, 24)
        Me.mnuMain.TabIndex = 9
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuOptions
        '
        Me.mnuOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAllowDuplicate})
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(61, 20)
        Me.mnuOptions.Text = "Options"
        Me.mnuOptions.Visible = False
        '
        'mnuAllowDuplicate
        '
        Me.mnuAllowDuplicate.CheckOnClick = True
        Me.mnuAllowDuplicate.Name = "mnuAllowDuplicate"
        Me.mnuAllowDuplicate.Size = New System.Drawing.Size(157, 22)
        Me.mnuAllowDuplicate.Text = "Allow Duplicate"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 69)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Exp Date"
        '
        'TxbExpiration
        '
        Me.TxbExpiration.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxbExpiration.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbExpiration.Location = New System.Drawing.Point(9, 88)
        Me.TxbExpiration.Mask = "00/00"
        Me.TxbExpiration.Name = "TxbExpiration"
        Me.TxbExpiration.PromptChar = Global.Microsoft.VisualBasic.ChrW(48)
        Me.TxbExpiration.Size = New System.Drawing.Size(81, 29)
        Me.TxbExpiration.TabIndex = 17
        Me.TxbExpiration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.TxbExpiration.TextMaskFormat = System.Windows.Forms.MaskFormat.IncludePrompt
        '
        'frmTokenSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(642, 458)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnChargeCard1)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.pnlManageCards)
        Me.Controls.Add(Me.TokensGridView)
        Me.Controls.Add(Me.mnuMain)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "frmTokenSelector"
        Me.Text = "Saved Cards"
        Me.pnlManageCards.ResumeLayout(False)
        Me.gbDetails.ResumeLayout(False)
        Me.gbDetails.PerformLayout()
        CType(Me.TokensGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Cancel As Button
    Friend WithEvents pnlManageCards As Panel
    Friend WithEvents BtnChargeCard1 As Button
    Friend WithEvents TokensGridView As DataGridView
    Friend WithEvents btnAddCard As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnDeleteCard As Button
    Friend WithEvents TxbDescription As TextBox
    Friend WithEvents MakePrimary As CheckBox
    Friend WithEvents Description As Label
    Friend WithEvents gbDetails As GroupBox
    Friend WithEvents btnApply As Button
    Friend WithEvents mnuMain As MenuStrip
    Friend WithEvents mnuOptions As ToolStripMenuItem
    Friend WithEvents mnuAllowDuplicate As ToolStripMenuItem
    Friend WithEvents Label1 As Label
    Friend WithEvents TxbExpiration As MaskedTextBox
End Class
End Namespace
