Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EwicPosForm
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ItemName = New System.Windows.Forms.Label()
        Me.ItemUpc = New System.Windows.Forms.Label()
        Me.ItemUpcText = New System.Windows.Forms.TextBox()
        Me.ItemNameText = New System.Windows.Forms.TextBox()
        Me.InsertItem = New System.Windows.Forms.Button()
        Me.EWicDataGridview = New System.Windows.Forms.DataGridView()
        Me.Enable = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Description = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Upc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Qty = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Unit = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UnitPrice = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Categorycode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubCategory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TotalPrice = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ResetItem = New System.Windows.Forms.Button()
        Me.DeleteItem = New System.Windows.Forms.Button()
        Me.ExitForm = New System.Windows.Forms.Button()
        Me.ItemQnty = New System.Windows.Forms.Label()
        Me.ItemQuantityText = New System.Windows.Forms.TextBox()
        Me.PayByEwic = New System.Windows.Forms.Button()
        Me.PayByOther = New System.Windows.Forms.Button()
        Me.ItemCategoryCode = New System.Windows.Forms.Label()
        Me.ItemSubCategoryCode = New System.Windows.Forms.Label()
        Me.ItemCatCode = New System.Windows.Forms.TextBox()
        Me.ItemSubCategoryCodeText = New System.Windows.Forms.TextBox()
        Me.ItemUnit = New System.Windows.Forms.Label()
        Me.ItemUnitText = New System.Windows.Forms.TextBox()
        Me.ItemUnitPrice = New System.Windows.Forms.Label()
        Me.ItemUnitPriceText = New System.Windows.Forms.TextBox()
        Me.RemainingEwicBalance = New System.Windows.Forms.Label()
        Me.TotalAmount = New System.Windows.Forms.Label()
        Me.TotalEwicAmount = New System.Windows.Forms.Label()
        CType(Me.EWicDataGridview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 16.2!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(444, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(207, 38)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "LIST OF ITEMS"
        '
        'ItemName
        '
        Me.ItemName.AutoSize = True
        Me.ItemName.Font = New System.Drawing.Font("Segoe UI", 13.8!, System.Drawing.FontStyle.Bold)
        Me.ItemName.Location = New System.Drawing.Point(34, 72)
        Me.ItemName.Name = "ItemName"
        Me.ItemName.Size = New System.Drawing.Size(82, 32)
        Me.ItemName.TabIndex = 1
        Me.ItemName.Text = "Name"
        '
        'ItemUpc
        '
        Me.ItemUpc.AutoSize = True
        Me.ItemUpc.Font = New System.Drawing.Font("Segoe UI", 13.8!, System.Drawing.FontStyle.Bold)
        Me.ItemUpc.Location = New System.Drawing.Point(43, 124)
        Me.ItemUpc.Name = "ItemUpc"
        Me.ItemUpc.Size = New System.Drawing.Size(62, 32)
        Me.ItemUpc.TabIndex = 2
        Me.ItemUpc.Text = "UPC"
        '
        'ItemUpcText
        '
        Me.ItemUpcText.Location = New System.Drawing.Point(122, 124)
        Me.ItemUpcText.Name = "ItemUpcText"
        Me.ItemUpcText.Size = New System.Drawing.Size(177, 38)
        Me.ItemUpcText.TabIndex = 4
        '
        'ItemNameText
        '
        Me.ItemNameText.Location = New System.Drawing.Point(122, 72)
        Me.ItemNameText.Name = "ItemNameText"
        Me.ItemNameText.Size = New System.Drawing.Size(177, 38)
        Me.ItemNameText.TabIndex = 0
        '
        'InsertItem
        '
        Me.InsertItem.Location = New System.Drawing.Point(1227, 178)
        Me.InsertItem.Name = "InsertItem"
        Me.InsertItem.Size = New System.Drawing.Size(138, 42)
        Me.InsertItem.TabIndex = 7
        Me.InsertItem.Text = "Insert"
        Me.InsertItem.UseVisualStyleBackColor = True
        '
        'EWicDataGridview
        '
        Me.EWicDataGridview.AllowUserToAddRows = False
        Me.EWicDataGridview.AllowUserToOrderColumns = True
        Me.EWicDataGridview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EWicDataGridview.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Enable, Me.Description, Me.Upc, Me.Qty, Me.Unit, Me.UnitPrice, Me.Categorycode, Me.SubCategory, Me.TotalPrice})
        Me.EWicDataGridview.Location = New System.Drawing.Point(34, 178)
        Me.EWicDataGridview.Name = "EWicDataGridview"
        Me.EWicDataGridview.RowHeadersWidth = 51
        Me.EWicDataGridview.RowTemplate.Height = 29
        Me.EWicDataGridview.Size = New System.Drawing.Size(1155, 211)
        Me.EWicDataGridview.TabIndex = 6
        '
        'Enable
        '
        Me.Enable.DataPropertyName = "Enable"
        Me.Enable.HeaderText = "Select"
        Me.Enable.MinimumWidth = 6
        Me.Enable.Name = "Enable"
        Me.Enable.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Enable.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Enable.Width = 125
        '
        'Description
        '
        Me.Description.DataPropertyName = "description"
        Me.Description.HeaderText = "description"
        Me.Description.MinimumWidth = 6
        Me.Description.Name = "description"
        Me.Description.Width = 145
        '
        'Upc
        '
        Me.Upc.DataPropertyName = "upc"
        Me.Upc.HeaderText = "upc"
        Me.Upc.MinimumWidth = 6
        Me.Upc.Name = "upc"
        Me.Upc.Width = 90
        '
        'Qty
        '
        Me.Qty.DataPropertyName = "qty"
        Me.Qty.HeaderText = "qty"
        Me.Qty.MinimumWidth = 6
        Me.Qty.Name = "qty"
        Me.Qty.Width = 125
        '
        'Unit
        '
        Me.Unit.DataPropertyName = "unit"
        Me.Unit.HeaderText = "unit"
        Me.Unit.MinimumWidth = 6
        Me.Unit.Name = "unit"
        Me.Unit.Width = 125
        '
        'UnitPrice
        '
        Me.UnitPrice.DataPropertyName = "UnitPrice"
        Me.UnitPrice.HeaderText = "UnitPrice"
        Me.UnitPrice.MinimumWidth = 6
        Me.UnitPrice.Name = "UnitPrice"
        Me.UnitPrice.Width = 125
        '
        'Categorycode
        '
        Me.Categorycode.DataPropertyName = "categorycode"
        Me.Categorycode.HeaderText = "categorycode"
        Me.Categorycode.MinimumWidth = 6
        Me.Categorycode.Name = "categorycode"
        Me.Categorycode.Width = 170
        '
        'SubCategory
        '
        Me.SubCategory.DataPropertyName = "subcategory"
        Me.SubCategory.HeaderText = "subcategory"
        Me.SubCategory.MinimumWidth = 6
        Me.SubCategory.Name = "subcategory"
        Me.SubCategory.Width = 180
        '
        'TotalPrice
        '
        Me.TotalPrice.DataPropertyName = "TotalPrice"
        Me.TotalPrice.HeaderText = "TotalPrice"
        Me.TotalPrice.MinimumWidth = 6
        Me.TotalPrice.Name = "TotalPrice"
        Me.TotalPrice.Width = 125
        '
        'ResetItem
        '
        Me.ResetItem.Location = New System.Drawing.Point(1227, 319)
        Me.ResetItem.Name = "ResetItem"
        Me.ResetItem.Size = New System.Drawing.Size(138, 51)
        Me.ResetItem.TabIndex = 9
        Me.ResetItem.Text = "Reset"
        Me.ResetItem.UseVisualStyleBackColor = True
        '
        'DeleteItem
        '
        Me.DeleteItem.Location = New System.Drawing.Point(1227, 249)
        Me.DeleteItem.Name = "DeleteItem"
        Me.DeleteItem.Size = New System.Drawing.Size(138, 46)
        Me.DeleteItem.TabIndex = 8
        Me.DeleteItem.Text = "Delete"
        Me.DeleteItem.UseVisualStyleBackColor = True
        '
        'ExitForm
        '
        Me.ExitForm.Location = New System.Drawing.Point(1227, 398)
        Me.ExitForm.Name = "ExitForm"
        Me.ExitForm.Size = New System.Drawing.Size(138, 50)
        Me.ExitForm.TabIndex = 10
        Me.ExitForm.Text = "Exit"
        Me.ExitForm.UseVisualStyleBackColor = True
        '
        'ItemQnty
        '
        Me.ItemQnty.AutoSize = True
        Me.ItemQnty.Location = New System.Drawing.Point(320, 75)
        Me.ItemQnty.Name = "ItemQnty"
        Me.ItemQnty.Size = New System.Drawing.Size(70, 32)
        Me.ItemQnty.TabIndex = 10
        Me.ItemQnty.Text = "Qnty"
        '
        'ItemQuantityText
        '
        Me.ItemQuantityText.Location = New System.Drawing.Point(396, 74)
        Me.ItemQuantityText.Name = "ItemQuantityText"
        Me.ItemQuantityText.Size = New System.Drawing.Size(160, 38)
        Me.ItemQuantityText.TabIndex = 1
        '
        'PayByEwic
        '
        Me.PayByEwic.Location = New System.Drawing.Point(884, 413)
        Me.PayByEwic.Name = "PayByEwic"
        Me.PayByEwic.Size = New System.Drawing.Size(139, 47)
        Me.PayByEwic.TabIndex = 12
        Me.PayByEwic.Text = "Pay Ewic"
        Me.PayByEwic.UseVisualStyleBackColor = True
        '
        'PayByOther
        '
        Me.PayByOther.Location = New System.Drawing.Point(1058, 410)
        Me.PayByOther.Name = "PayByOther"
        Me.PayByOther.Size = New System.Drawing.Size(140, 50)
        Me.PayByOther.TabIndex = 11
        Me.PayByOther.Text = "Pay Other"
        Me.PayByOther.UseVisualStyleBackColor = True
        '
        'ItemCategoryCode
        '
        Me.ItemCategoryCode.AutoSize = True
        Me.ItemCategoryCode.Location = New System.Drawing.Point(581, 130)
        Me.ItemCategoryCode.Name = "ItemCategoryCode"
        Me.ItemCategoryCode.Size = New System.Drawing.Size(87, 32)
        Me.ItemCategoryCode.TabIndex = 16
        Me.ItemCategoryCode.Text = "CCode"
        Me.ItemCategoryCode.Visible = False
        '
        'ItemSubCategoryCode
        '
        Me.ItemSubCategoryCode.AutoSize = True
        Me.ItemSubCategoryCode.Location = New System.Drawing.Point(878, 80)
        Me.ItemSubCategoryCode.Name = "ItemSubCategoryCode"
        Me.ItemSubCategoryCode.Size = New System.Drawing.Size(162, 32)
        Me.ItemSubCategoryCode.TabIndex = 17
        Me.ItemSubCategoryCode.Text = "SubCategory"
        Me.ItemSubCategoryCode.Visible = False
        '
        'ItemCatCode
        '
        Me.ItemCatCode.Location = New System.Drawing.Point(686, 124)
        Me.ItemCatCode.Name = "ItemCatCode"
        Me.ItemCatCode.Size = New System.Drawing.Size(177, 38)
        Me.ItemCatCode.TabIndex = 6
        Me.ItemCatCode.Visible = False
        '
        'ItemSubCategoryCodeText
        '
        Me.ItemSubCategoryCodeText.Location = New System.Drawing.Point(1046, 80)
        Me.ItemSubCategoryCodeText.Name = "ItemSubCategoryCodeText"
        Me.ItemSubCategoryCodeText.Size = New System.Drawing.Size(177, 38)
        Me.ItemSubCategoryCodeText.TabIndex = 3
        Me.ItemSubCategoryCodeText.Visible = False
        '
        'ItemUnit
        '
        Me.ItemUnit.AutoSize = True
        Me.ItemUnit.Location = New System.Drawing.Point(327, 127)
        Me.ItemUnit.Name = "ItemUnit"
        Me.ItemUnit.Size = New System.Drawing.Size(63, 32)
        Me.ItemUnit.TabIndex = 20
        Me.ItemUnit.Text = "Unit"
        '
        'ItemUnitText
        '
        Me.ItemUnitText.Location = New System.Drawing.Point(396, 127)
        Me.ItemUnitText.Name = "ItemUnitText"
        Me.ItemUnitText.Size = New System.Drawing.Size(160, 38)
        Me.ItemUnitText.TabIndex = 5
        '
        'ItemUnitPrice
        '
        Me.ItemUnitPrice.AutoSize = True
        Me.ItemUnitPrice.Location = New System.Drawing.Point(560, 77)
        Me.ItemUnitPrice.Name = "ItemUnitPrice"
        Me.ItemUnitPrice.Size = New System.Drawing.Size(120, 32)
        Me.ItemUnitPrice.TabIndex = 22
        Me.ItemUnitPrice.Text = "UnitPrice"
        '
        'ItemUnitPriceText
        '
        Me.ItemUnitPriceText.Location = New System.Drawing.Point(686, 72)
        Me.ItemUnitPriceText.Name = "ItemUnitPriceText"
        Me.ItemUnitPriceText.Size = New System.Drawing.Size(177, 38)
        Me.ItemUnitPriceText.TabIndex = 2
        '
        'RemainingEwicBalance
        '
        Me.RemainingEwicBalance.AutoSize = True
        Me.RemainingEwicBalance.Location = New System.Drawing.Point(353, 413)
        Me.RemainingEwicBalance.Name = "RemainingEwicBalance"
        Me.RemainingEwicBalance.Size = New System.Drawing.Size(237, 32)
        Me.RemainingEwicBalance.TabIndex = 24
        Me.RemainingEwicBalance.Text = "Remaining Ewic Bal"
        '
        'TotalAmount
        '
        Me.TotalAmount.AutoSize = True
        Me.TotalAmount.Location = New System.Drawing.Point(635, 413)
        Me.TotalAmount.Name = "TotalAmount"
        Me.TotalAmount.Size = New System.Drawing.Size(171, 32)
        Me.TotalAmount.TabIndex = 25
        Me.TotalAmount.Text = "Total Amount"
        '
        'TotalEwicAmount
        '
        Me.TotalEwicAmount.AutoSize = True
        Me.TotalEwicAmount.Location = New System.Drawing.Point(43, 413)
        Me.TotalEwicAmount.Name = "TotalEwicAmount"
        Me.TotalEwicAmount.Size = New System.Drawing.Size(229, 32)
        Me.TotalEwicAmount.TabIndex = 26
        Me.TotalEwicAmount.Text = "Total Ewic Amount"
        '
        'EwicPosForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(14.0!, 31.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1407, 481)
        Me.Controls.Add(Me.TotalEwicAmount)
        Me.Controls.Add(Me.TotalAmount)
        Me.Controls.Add(Me.RemainingEwicBalance)
        Me.Controls.Add(Me.ItemUnitPriceText)
        Me.Controls.Add(Me.ItemUnitPrice)
        Me.Controls.Add(Me.ItemUnitText)
        Me.Controls.Add(Me.ItemUnit)
        Me.Controls.Add(Me.ItemSubCategoryCodeText)
        Me.Controls.Add(Me.ItemCatCode)
        Me.Controls.Add(Me.ItemSubCategoryCode)
        Me.Controls.Add(Me.ItemCategoryCode)
        Me.Controls.Add(Me.PayByOther)
        Me.Controls.Add(Me.PayByEwic)
        Me.Controls.Add(Me.ItemQuantityText)
        Me.Controls.Add(Me.ItemQnty)
        Me.Controls.Add(Me.ExitForm)
        Me.Controls.Add(Me.DeleteItem)
        Me.Controls.Add(Me.ResetItem)
        Me.Controls.Add(Me.EWicDataGridview)
        Me.Controls.Add(Me.InsertItem)
        Me.Controls.Add(Me.ItemNameText)
        Me.Controls.Add(Me.ItemUpcText)
        Me.Controls.Add(Me.ItemUpc)
        Me.Controls.Add(Me.ItemName)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Segoe UI", 13.8!, System.Drawing.FontStyle.Bold)
        Me.Name = "frmEWICPOS"
        Me.Text = "Form1"
        CType(Me.EWicDataGridview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents ItemName As Label
    Friend WithEvents ItemUpc As Label
    Friend WithEvents ItemUpcText As TextBox
    Friend WithEvents ItemNameText As TextBox
    Friend WithEvents InsertItem As Button
    Friend WithEvents EWicDataGridview As DataGridView
    Friend WithEvents ResetItem As Button
    Friend WithEvents DeleteItem As Button
    Friend WithEvents ExitForm As Button
    Friend WithEvents ItemQnty As Label
    Friend WithEvents ItemQuantityText As TextBox
    Friend WithEvents TotalAmount As Label
    Friend WithEvents PayByEwic As Button
    Friend WithEvents PayByOther As Button
    Friend WithEvents ItemCategoryCode As Label
    Friend WithEvents ItemSubCategoryCode As Label
    Friend WithEvents ItemCatCode As TextBox
    Friend WithEvents ItemSubCategoryCodeText As TextBox
    Friend WithEvents ItemUnit As Label
    Friend WithEvents ItemUnitText As TextBox
    Friend WithEvents ItemUnitPrice As Label
    Friend WithEvents ItemUnitPriceText As TextBox
    Friend WithEvents RemainingEwicBalance As Label
    Friend WithEvents TotalEwicAmount As Label
    Friend WithEvents Enable As DataGridViewCheckBoxColumn
    Friend WithEvents Description As DataGridViewTextBoxColumn
    Friend WithEvents Upc As DataGridViewTextBoxColumn
    Friend WithEvents Qty As DataGridViewTextBoxColumn
    Friend WithEvents Unit As DataGridViewTextBoxColumn
    Friend WithEvents UnitPrice As DataGridViewTextBoxColumn
    Friend WithEvents Categorycode As DataGridViewTextBoxColumn
    Friend WithEvents SubCategory As DataGridViewTextBoxColumn
    Friend WithEvents TotalPrice As DataGridViewTextBoxColumn
End Class
End Namespace
