' Shows an eWIC card's remaining benefit balances in a grid, joined to the approved product list
' (APL) for the request, and lets the user open the store's eligible items for one row or print
' the balance. The constructor deserializes the balance JSON, joins it to the APL and binds the
' result. Binding raises DataSourceChanged, which names, orders and hides the generated columns.
' RowsAdded puts a button cell in each row's DrillDown column. A click on that column runs
' ShowItems, which matches that row's APL products to the store's items and opens them in
' EwicItemsForm. Under Option Compare Text, string "=" and Select Case comparisons in this file
' ignore case.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
Public Class EwicBalanceForm
    ''' <summary>
    ''' The request is kept so ShowItems can fetch the APL again, the store items are filtered in
    ''' ShowItems, and the balance response is kept for printing.
    ''' </summary>
    ReadOnly request As xTransaction.Request
    ReadOnly storeEbtEligibleItems As IEnumerable(Of Ewic.EwicLineItem)
    ReadOnly balanceResponse As xTransaction.Response

    ReadOnly printBalanceHandler As Ewic.EwicProcessorBase.PrintBalanceHandler

    ''' <summary>
    ''' Used both as the DrillDown column's display index and as the column index CellClick tests,
    ''' so DrillDown must stay the eighth (index 7) property in the Select below or clicks stop
    ''' opening items.
    ''' </summary>
    Const DrillDownColumnIndex = 7

    Public Sub New(request As xTransaction.Request, storeEbtEligibleItems As IEnumerable(Of Ewic.EwicLineItem), balanceResponse As xTransaction.Response, printBalanceHandler As Ewic.EwicProcessorBase.PrintBalanceHandler)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.request = request
        Me.storeEbtEligibleItems = storeEbtEligibleItems
        Me.balanceResponse = balanceResponse

        Me.printBalanceHandler = printBalanceHandler
        ' The button shows only when a handler was given; its click handler checks for Nothing as
        ' well.
        PrintBalanceButton.Visible = printBalanceHandler IsNot Nothing

        ' The remaining-balance field holds a JSON array that is read as a list of EwicBalance
        ' records.
        Dim balanceList = balanceResponse.xRemainingBalanceEBTW.DeserializeJSON(Of List(Of EwicBalance))()

        Dim apl = Ewic.Apl.GetApl(request)
        Dim bind As New BindingSource()
        ' This is an inner join on category and subcategory, so balances with no APL category and
        ' APL categories with no balance are both left out. It is bound as a list: Mono's binding
        ' resets the enumerator, which the query's does not support.
        bind.DataSource = (From c In apl.Categories
                          Join b In balanceList On c.CategoryCode Equals b.CategoryCode And c.SubCategoryCode Equals b.SubCategoryCode
                          Select CategoryCode = c.CategoryCode, CategoryDescription = c.CategoryDescription, SubcategoryCode = c.SubCategoryCode, SubCategoryDescription = c.SubCategoryDescription, Description = b.Description, RemainingBalance = b.RemainingBalance.ToString(), Unit = c.BenefitUnitDescription, DrillDown = "...").ToList()

        ' Assigning the data source raises DataSourceChanged, which styles the generated columns.
        EwicBalanceDataGridView.DataSource = bind
    End Sub

    Private Sub EwicBalanceDataGridView_DataSourceChanged(sender As Object, e As EventArgs) Handles EwicBalanceDataGridView.DataSourceChanged, Me.Load
        ' Exceptions are logged and rethrown, so a styling failure during construction or load
        ' still propagates, unlike in CellClick.
        Try
            Logger.Log("Enter", NameOf(EwicBalanceDataGridView_DataSourceChanged))

            ' Columns are only generated here, so names, order and visibility are applied on every
            ' data source change. Under Mono the columns are made again when the window is shown,
            ' so they are styled again when it loads.
            EwicBalanceDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            For Each column As DataGridViewColumn In EwicBalanceDataGridView.Columns
                column.ReadOnly = True
                column.DefaultCellStyle.BackColor = Color.LightGray

                Select Case column.Name
                    Case "CategoryCode" : column.HeaderText = "Category Code" : column.DisplayIndex = 0
                    Case "CategoryDescription" : column.HeaderText = "Category" : column.DisplayIndex = 1
                    Case "SubcategoryCode" : column.HeaderText = "Sub Category Code" : column.DisplayIndex = 2
                    Case "SubCategoryDescription" : column.HeaderText = "Sub Category" : column.DisplayIndex = 3
                    Case "Description" : column.DisplayIndex = 4
                    Case "RemainingBalance" : column.HeaderText = "Remaining Quantity" : column.ReadOnly = True : column.DisplayIndex = 5
                    Case "Unit" : column.DisplayIndex = 6
                    Case "DrillDown" : column.HeaderText = "" : column.DisplayIndex = DrillDownColumnIndex
                    ' Any generated column not named above is hidden, so a new property added to
                    ' the Select needs its own case here to be seen.
                    Case Else : column.Visible = False
                End Select
            Next
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(EwicBalanceDataGridView_DataSourceChanged))
            Throw
        Finally
            Logger.Log("Exit", NameOf(EwicBalanceDataGridView_DataSourceChanged))
        End Try
    End Sub

    Private Sub EwicBalanceDataGridView_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles EwicBalanceDataGridView.RowsAdded

        ' Covers each newly added row, e.g. RowIndex 3 with RowCount 2 gives rows 3 and 4.
        For rowIndex = e.RowIndex To e.RowIndex + e.RowCount - 1
            Dim buttonCell As New DataGridViewButtonCell()
            buttonCell.Value = "..."

            Dim cell As DataGridViewButtonCell = buttonCell

            EwicBalanceDataGridView.Rows(rowIndex).Cells("DrillDown") = cell
        Next

    End Sub

    Private Sub EwicBalanceDataGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles EwicBalanceDataGridView.CellClick
        Try
            Logger.Log("Enter", NameOf(EwicBalanceDataGridView_CellClick))

            ' Header clicks (row -1) and clicks in other columns are ignored.
            If e.RowIndex < 0 OrElse e.ColumnIndex <> DrillDownColumnIndex Then Exit Sub

            ShowItems(e.RowIndex)
        Catch ex As Exception
            ' Exceptions from ShowItems, including its InfoException cases, are passed to
            ' LogException_MsgBox and not rethrown.
            Logger.LogException_MsgBox(ex, NameOf(EwicBalanceDataGridView_CellClick))
        Finally
            Logger.Log("Exit", NameOf(EwicBalanceDataGridView_CellClick))
        End Try
    End Sub

    Private Sub ShowItems(rowIndex As Integer)
        Dim wicItem As New Ewic.modEwic.WicItem()

        With EwicBalanceDataGridView.Rows(rowIndex)
            wicItem.CategoryCode = Nz(.Cells("CategoryCode").Value, "")
            wicItem.SubcategoryCode = Nz(.Cells("SubcategoryCode").Value, "")
            wicItem.CategoryDescription = Nz(.Cells("CategoryDescription").Value, "")
            wicItem.SubCategoryDescription = Nz(.Cells("SubCategoryDescription").Value, "")
        End With

        ' The APL is fetched again here, not kept from the constructor.
        Dim apl = Ewic.Apl.GetApl(request)

        ' A row with subcategory "000" matches every product in its category, and any other
        ' subcategory matches only products with that exact code, e.g. "002" matches only "002".
        Dim products = From a In apl.Products Where wicItem.CategoryCode = a.CategoryCode AndAlso wicItem.SubcategoryCode.In({"000", a.SubCategoryCode}) Select a.UPC_PLU.PadLeft(16, "0"c)
        Dim productsArray = products.ToArray()

        If Not productsArray.Any() Then Throw New InfoException("No matching items found in APL.")

        ' Each store UPC is tried as stored and without its last character, both zero-padded to
        ' 16, e.g. "0123456789012" gives "0000123456789012" and "0000012345678901", against the
        ' approved codes padded the same way (as the eligibility step's look-up pads both).
        Dim clerkEligibleItems = (From a In storeEbtEligibleItems Where productsArray.Any(Function(p) p.In({a.Upc.PadLeft(16, "0"c), a.Upc.xLeft(a.Upc.Length - 1).PadLeft(16, "0"c)}))).ToArray

        ' Approved codes may exist but none match the store's eligible items, which is reported
        ' separately from an empty APL match.
        If Not clerkEligibleItems.Any() Then Throw New InfoException("Items not found in database.")

        ' The items form is shown modally and disposed once it closes.
        Using form As New EwicItemsForm(wicItem.CategoryDescription, wicItem.SubCategoryDescription, clerkEligibleItems)
            form.ShowDialog()
        End Using
    End Sub

#Region "KeyEvent"

    Private Sub EwicBalanceForm_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub

#End Region

    Private Sub PrintBalanceButton_Click(sender As Object, e As EventArgs) Handles PrintBalanceButton.Click
        If printBalanceHandler IsNot Nothing Then
            ' The handler receives the full balance response, not the joined grid rows.
            printBalanceHandler(balanceResponse)
        End If
    End Sub
End Class
End Namespace
