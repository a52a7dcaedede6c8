' Shows eWIC line items in a grid under a category and subcategory label so items can be picked.
' The constructor binds the items to the grid, and the DataSourceChanged/Load handler then lays
' out the columns: a Select checkbox column first, a Quantity column last, five known item columns
' in a fixed order and every other column hidden. Cell edits keep each row's Select and Quantity
' cells in step, and Escape closes the form.
Option Compare Text
Option Explicit On
Option Infer Off
Option Strict On

Imports ralroRex.modLogger

Namespace PaymentEngine
Public Class EwicItemsForm
    Public Sub New(categoryDescription As String, subCategoryDescription As String, storeEbtEligibleItems As IEnumerable(Of Ewic.EwicLineItem))
        InitializeComponent()
        Me.CategoryLabel.Text = categoryDescription
        Me.SubCategoryLabel.Text = subCategoryDescription
        ' Setting DataSource raises DataSourceChanged, so the column layout runs here and again on
        ' Load.
        Me.ItemsDataGridView.DataSource = storeEbtEligibleItems
    End Sub

    ''' <summary>
    ''' Under Mono the generated columns are made again when the window is shown, so this also runs
    ''' when it loads; the Select and Quantity columns, which stay, are added once.
    ''' </summary>
    Private Sub ItemsDataGridView_DataSourceChanged(sender As Object, e As EventArgs) Handles ItemsDataGridView.DataSourceChanged, Me.Load
        Dim checkCol As DataGridViewCheckBoxColumn
        Dim textBoxQuantity As DataGridViewTextBoxColumn

        Try
            Logger.Log("Enter", "ItemsDataGridView_DataSourceChanged")

            checkCol = New DataGridViewCheckBoxColumn() With {.Name = "Select"}
            ' The name check stops repeated runs from adding a second column; inserting at index 0
            ' makes Select column 0, which the CellValueChanged handler relies on.
            If Not Me.ItemsDataGridView.Columns.Contains(checkCol.Name) Then Me.ItemsDataGridView.Columns.Insert(0, checkCol)
            Me.ItemsDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

            textBoxQuantity = New DataGridViewTextBoxColumn() With {.Name = "Quantity"}
            If Not Me.ItemsDataGridView.Columns.Contains(textBoxQuantity.Name) Then Me.ItemsDataGridView.Columns.Insert(Me.ItemsDataGridView.Columns.Count, textBoxQuantity)

            ' Every column, Select and Quantity included, is made read-only and grey.
            For Each col As DataGridViewColumn In Me.ItemsDataGridView.Columns
                col.ReadOnly = True
                col.DefaultCellStyle.BackColor = Color.LightGray
                Select Case col.Name
                    Case "Upc"
                        col.HeaderText = "Item Lookup Code"
                        ' Display indexes 1 to 5 order the shown item columns; any name not
                        ' matched below, Quantity included, falls to Case Else and is hidden.
                        col.DisplayIndex = 1

                    Case "Description"
                        col.HeaderText = "Description"
                        col.DisplayIndex = 2

                    Case "Qty"
                        col.HeaderText = "Qty. On Hand"
                        col.DisplayIndex = 3

                    Case "Unit"
                        col.HeaderText = "Unit of Measure"
                        col.DisplayIndex = 4

                    Case "UnitPrice"
                        col.HeaderText = "Price"
                        col.DisplayIndex = 5

                    Case Else
                        col.Visible = False

                End Select

            Next

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ItemsDataGridView_DataSourceChanged")
            ' The exception is logged and rethrown so the caller still sees it; Finally logs the
            ' exit either way.
            Throw

        Finally
            Logger.Log("Exit", "ItemsDataGridView_DataSourceChanged")

        End Try
    End Sub

    Private Sub ItemsDataGridView_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles ItemsDataGridView.CellValueChanged
        ' A row index of -1 means a header cell, which is ignored.
        If e.RowIndex >= 0 Then
            ' The handler is detached while it writes the paired cell, since that write would
            ' raise CellValueChanged again and recurse.
            RemoveHandler Me.ItemsDataGridView.CellValueChanged, AddressOf ItemsDataGridView_CellValueChanged

            Select Case e.ColumnIndex
                Case 0
                    ' Checking Select sets Quantity to 1; unchecking clears it to Nothing.
                    If CBool(Me.ItemsDataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value) Then
                        Me.ItemsDataGridView.Rows(e.RowIndex).Cells("Quantity").Value = 1

                    Else
                        Me.ItemsDataGridView.Rows(e.RowIndex).Cells("Quantity").Value = Nothing

                    End If

                ' A change in any column other than 0 sets Select to 0 when the cell is Nothing
                ' and to 1 otherwise.
                Case Else
                    If Me.ItemsDataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value Is Nothing Then
                        Me.ItemsDataGridView.Rows(e.RowIndex).Cells("Select").Value = 0

                    Else
                        Me.ItemsDataGridView.Rows(e.RowIndex).Cells("Select").Value = 1

                    End If

            End Select

            AddHandler Me.ItemsDataGridView.CellValueChanged, AddressOf ItemsDataGridView_CellValueChanged

        End If

    End Sub

    Private Sub EwicItemsForm_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        ' Releasing Escape anywhere on the form closes it.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
End Class
End Namespace
