' Shows eWIC line items in a read-only grid with the eligible amount as currency, and can hand
' receipt text to a printing subscriber. The short constructor binds the items and sets the label.
' The long one chains to it, fills the receipt box, and can drop the eligibility tab. Binding the
' grid triggers column styling, which runs again on Load. The Print button raises
' OnPrintReceiptButtonClicked with the receipt text, or reports an error when the text is empty.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
Public Class EwicEligibilityForm
    Public Event OnPrintReceiptButtonClicked(receiptData As String)

    Public Sub New(items As IEnumerable(Of Ewic.EwicLineItem), eligibleAmount As Decimal)
        InitializeComponent()
        ItemsDataGridView.DataSource = items
        ' Uses the current culture's currency format, so 12.5 shows as "$12.50" under en-US.
        EligibleEwicAmountLabel.Text = String.Format("{0:c}", eligibleAmount)
    End Sub

    Public Sub New(items As IEnumerable(Of Ewic.EwicLineItem),
                   eligibleAmount As Decimal,
                   midTransactionReceipt As String,
                   showEligibility As Boolean)

        ' Must run first so InitializeComponent has created the controls before ReceiptTextBox and
        ' the tab control are used.
        Me.New(items, eligibleAmount)
        ReceiptTextBox.Text = midTransactionReceipt
        If Not showEligibility Then
            ' The key must match the tab page's Name from the designer, not its caption.
            Dim eligibilityPage = ewicEligibilityTabControl.TabPages("eligibilityTabPage")
            ewicEligibilityTabControl.TabPages.Remove(eligibilityPage)
        End If
    End Sub

    ''' <summary>
    ''' Fires when the constructor assigns DataSource. Only the six named properties stay visible;
    ''' any other property of the line item is hidden, so a renamed property disappears from view.
    ''' Option Compare Text makes these name matches case-insensitive. Under Mono the columns are
    ''' made again when the window is shown, so they are styled again then.
    ''' </summary>
    Private Sub ItemsDataGridView_DataSourceChanged(sender As Object, e As EventArgs) Handles ItemsDataGridView.DataSourceChanged, Me.Load
        ' Columns stretch to fill the grid width instead of sizing to content.
        ItemsDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each column As DataGridViewColumn In ItemsDataGridView.Columns
            column.ReadOnly = True
            column.DefaultCellStyle.BackColor = Color.LightGray
            Select Case column.Name
                Case NameOf(Ewic.EwicLineItem.Upc)
                    column.HeaderText = "UPC"
                    column.DisplayIndex = 0
                Case NameOf(Ewic.EwicLineItem.Description)
                    column.HeaderText = "Description"
                    column.DisplayIndex = 1
                Case NameOf(Ewic.EwicLineItem.UnitPrice)
                    column.HeaderText = "Unit Price"
                    column.DisplayIndex = 2
                    column.DefaultCellStyle.Format = "c"
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case NameOf(Ewic.EwicLineItem.Qty)
                    column.HeaderText = "Qty"
                    column.DisplayIndex = 3
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case NameOf(Ewic.EwicLineItem.EligibleQuantity)
                    column.HeaderText = "Eligible Quantity"
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    column.DisplayIndex = 4
                Case NameOf(Ewic.EwicLineItem.Unit)
                    column.HeaderText = "Unit"
                    column.DisplayIndex = 5
                Case Else
                    column.Visible = False
            End Select
        Next
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As EventArgs) Handles PrintButton.Click
        Try
            Logger.Log("Enter", NameOf(PrintButton_Click))

            ' An empty receipt raises no event; the throw sends control to the Catch, where the
            ' user sees a message box.
            If solvodexExtensions.IsNullOrEmpty(ReceiptTextBox.Text) Then
                Throw New InvalidValueException("Receipt data not available to print.")
            Else
                ' Subscribers run synchronously here, so an exception from a handler also lands in
                ' the Catch below.
                RaiseEvent OnPrintReceiptButtonClicked(ReceiptTextBox.Text)
            End If

        Catch ex As Exception
            Logger.LogException_MsgBox(ex, NameOf(PrintButton_Click))
        Finally
            ' Logs Exit on both the success and the error path.
            Logger.Log("Exit", NameOf(PrintButton_Click))
        End Try
    End Sub
End Class
End Namespace
