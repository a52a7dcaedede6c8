Option Compare Text

Imports PaymentEngine.Fsa

Namespace PaymentEngine
''' <summary>
''' Shows the line items and an eligible total computed by the caller.
''' </summary>
Public Class FsaEligibilityForm

    Public Sub New(items As IEnumerable(Of FsaLineItem), eligibleAmount As Decimal)
        Call InitializeComponent()
        ' DataGridView throws unless the source is a list, such as the List from
        ' GetLineItemsWithFsaEligibility. Setting it raises DataSourceChanged, which styles the
        ' columns.
        Me.ItemsDataGridView.DataSource = items
        Me.EligibleFsaAmountLabel.Text = String.Format("{0:c}", eligibleAmount)
    End Sub

#Region "DatagridView"

    ''' <summary>
    ''' Columns exist only after binding, so styling happens here. Columns not named below are
    ''' hidden, including any property later added to FsaLineItem. Under Mono the columns are made
    ''' again when the window is shown, so they are styled again then.
    ''' </summary>
    Private Sub ItemsDataGridView_DataSourceChanged(sender As Object, e As EventArgs) Handles ItemsDataGridView.DataSourceChanged, Me.Load
        ItemsDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        For Each c As DataGridViewColumn In ItemsDataGridView.Columns
            c.ReadOnly = True
            c.DefaultCellStyle.BackColor = Color.LightGray
            Select Case c.Name
                Case "Upc"
                    c.HeaderText = "UPC"
                    c.DisplayIndex = 0
                Case "Description"
                    c.HeaderText = "Description"
                    c.DisplayIndex = 1
                Case "UnitPrice"
                    c.HeaderText = "Unit Price"
                    c.DisplayIndex = 2
                    c.DefaultCellStyle.Format = "c"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "Qty"
                    c.HeaderText = "Qty"
                    c.DisplayIndex = 3
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "EligibleQuantity"
                    c.HeaderText = "Eligible Quantity"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    c.DisplayIndex = 4
                Case "Unit"
                    c.HeaderText = "Unit"
                    c.DisplayIndex = 5
                Case Else
                    c.Visible = False
            End Select
        Next
    End Sub

#End Region

End Class
End Namespace
