Option Compare Text

Imports System.ComponentModel

Namespace PaymentEngine
''' <summary>
''' Displays a list of saved credit cards. This allows the user to select a card to charge against invoices. Also allows for adding, deleting and modifying cards.
''' </summary>
''' <remarks></remarks>
Public Class frmTokenSelector
    Public Enum TokenSelectorMode
        ManageCards
        ChargeCards
    End Enum
    Private _tokenHelper As ITokenHelper
    Private _tokenSelectorMode As TokenSelectorMode
    Public Property AllowDuplicate As Boolean = False

    Public Sub New(ByVal tokenHelper As ITokenHelper, tokenSelectorMode As TokenSelectorMode)
        InitializeComponent()
        _tokenHelper = tokenHelper
        _tokenSelectorMode = tokenSelectorMode
        SetFormMode(_tokenSelectorMode)
    End Sub

    Public Sub SetFormMode(tokenSelectorMode As PaymentEngine.frmTokenSelector.TokenSelectorMode)
        Dim tsm1 As frmTokenSelector.TokenSelectorMode
        tsm1 = tokenSelectorMode
        Select Case tsm1
            Case TokenSelectorMode.ManageCards
                BtnChargeCard1.Visible = False
                pnlManageCards.Visible = True
                gbDetails.Visible = True

                Text = "Manage Cards"
                Cancel.Text = "OK"
                btnAddCard.Select()
            Case TokenSelectorMode.ChargeCards
                mnuMain.Visible = True
                mnuOptions.Visible = True
                pnlManageCards.Visible = False
                BtnChargeCard1.Visible = True
                gbDetails.Visible = False
                ' The hidden card panel's height is added to the grid so it fills the freed space.
                ' Each ChargeCards call adds it again, and the constructor makes the only call
                ' here.
                TokensGridView.Size = New Size(TokensGridView.Size.Width, TokensGridView.Size.Height + pnlManageCards.Size.Height)
                Text = "Charge Saved Card"
        End Select
    End Sub

    Private Sub frmTokenSelector_Load(sender As Object, e As EventArgs) Handles Me.Load
        RefreshGrid()
    End Sub

    ''' <summary>
    ''' Updates the grid and selects the primary card.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshGrid()
        Dim rSource = _tokenHelper.GetTokens()

        TokensGridView.DataSource = rSource

        ' Columns not listed are hidden but stay in the grid, because GetSelectedToken and the
        ' primary check read Token and IsPrimary by name.
        For Each col As DataGridViewColumn In TokensGridView.Columns
            Select Case col.Name.ToLower
                Case "MaskedCardNumber".ToLower
                    col.HeaderText = "Card #"
                Case "Description".ToLower
                    col.HeaderText = "Description"
                Case "Exp".ToLower
                    col.HeaderText = "Exp. Date"
                Case "Cardtype".ToLower
                    col.HeaderText = "Type"
                Case "Name".ToLower
                    col.HeaderText = "Name on Card"
                Case Else
                    col.Visible = False
            End Select
        Next

        TokensGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        ' Mono draws a cell's text only when its whole line fits, and sizes the headers, and each
        ' row without a font of its own, by the 8.25 pt default font, so the designer's 15.75 pt
        ' cells were blank there. The headers take the height of their font (on Windows they size
        ' themselves) and each row the cells' font, which Mono sizes it by (Windows draws the rows
        ' in it already).
        TokensGridView.ColumnHeadersHeight = TokensGridView.ColumnHeadersDefaultCellStyle.Font.Height + 9

        ' MultiSelect is False, so each primary row selected here replaces the last. If several
        ' rows are primary, the last one wins; if none is, SelectedToken is left unchanged.
        For Each row As DataGridViewRow In TokensGridView.Rows
            row.DefaultCellStyle.Font = TokensGridView.DefaultCellStyle.Font
            If Convert.ToBoolean(row.Cells("IsPrimary").Value) Then
                row.DefaultCellStyle.BackColor = Color.Yellow
                row.DefaultCellStyle.Font = New Font("Microsoft Sans Serif", 15, FontStyle.Italic)
                ' Mono leaves the first row, selected on binding, selected beside it.
                TokensGridView.ClearSelection()
                row.Selected = True
                _tokenHelper.SelectedToken = GetSelectedToken()

            End If
        Next
        TokensGridView.ReadOnly = True
    End Sub

    Private Sub btnAddCard_Click(sender As Object, e As EventArgs) Handles btnAddCard.Click
        gbDetails.Enabled = True
        TxbDescription.Text = ""
        ' With mask 00/00 and prompt char '0', all zeros is the blank state, and Text leaves out
        ' the slash, so 12/25 reads back as "1225".
        TxbExpiration.Text = "00/00"
        TxbDescription.Focus()
        ' Enter now triggers Apply while adding, since AcceptButton is only set here.
        Me.AcceptButton = btnApply
        ' A new card starts checked as primary.
        MakePrimary.Checked = True
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim selectedRow As DataGridViewRow = Nothing
        If TokensGridView.SelectedRows.Count > 0 Then selectedRow = TokensGridView.SelectedRows(0)
        If selectedRow IsNot Nothing Then
            gbDetails.Enabled = True
            MakePrimary.Checked = Convert.ToBoolean(selectedRow.Cells("IsPrimary").Value)
            TxbDescription.Text = selectedRow.Cells("Description").Value.ToString
            TxbExpiration.Text = selectedRow.Cells("Exp").Value.ToString
            _tokenHelper.SelectedToken = GetSelectedToken()
        Else
            MessageBox.Show("Please Select a Card")
        End If
    End Sub

    ''' <summary>
    ''' Will save the selected card (upadte if already exists or add if not).
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        ' Only description, expiry and primary flag are sent; Token and MaskedCardNumber stay
        ' unset.
        Dim tokenToSave As New Token
        tokenToSave.Description = TxbDescription.Text
        tokenToSave.Exp = TxbExpiration.Text
        tokenToSave.IsPrimary = MakePrimary.Checked
        _tokenHelper.SaveCard(tokenToSave)

        RefreshGrid()
    End Sub

    Private Sub btnDeleteCard_Click(sender As Object, e As EventArgs) Handles btnDeleteCard.Click
        Dim selectedRow As DataGridViewRow = Nothing
        If TokensGridView.SelectedRows.Count > 0 Then selectedRow = TokensGridView.SelectedRows(0)
        If selectedRow IsNot Nothing Then
            If MsgBox("Are you sure you want to delete the selected card?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Deletion is keyed by the masked card number shown in the grid.
                _tokenHelper.DeleteCard(selectedRow.Cells("MaskedCardNumber").Value.ToString)
                RefreshGrid()
            End If
        Else
            MessageBox.Show("Please Select a Card")
        End If
    End Sub

    Private Sub BtnChargeCard1_Click(sender As Object, e As EventArgs) Handles BtnChargeCard1.Click
        CardSelected()
    End Sub

    ''' <summary>
    ''' Occurs when the user Presses the ENTER key when a card is selected in the gridview, clicks a cell, or clicks the charge button
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CardSelected()
        ' In ManageCards mode a click or Enter on a row does nothing, and the dialog stays open.
        If TokensGridView.SelectedRows.Count > 0 AndAlso TokensGridView.SelectedRows(0) IsNot Nothing Then
            If _tokenSelectorMode = TokenSelectorMode.ChargeCards Then
                _tokenHelper.SelectedToken = GetSelectedToken()
                Me.DialogResult = DialogResult.OK
            End If
        Else
            MessageBox.Show("Please select a Card")
        End If
    End Sub

    Private Sub TokensGridView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles TokensGridView.CellContentClick
        CardSelected()
    End Sub

    Private Sub TokensGridView_KeyDown(sender As Object, e As KeyEventArgs) Handles TokensGridView.KeyDown
        If e.KeyCode = Keys.Enter Then
            CardSelected()
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        ' Clearing SelectedToken tells the caller no card was picked; in ManageCards mode this
        ' button reads OK and clears it too.
        _tokenHelper.SelectedToken = Nothing
        Close()
    End Sub


    ''' <summary>
    ''' Moving off a row closes the details box, so editing another card needs Update again.
    ''' </summary>
    Private Sub TokensGridView_RowLeave(sender As Object, e As DataGridViewCellEventArgs) Handles TokensGridView.RowLeave
        TxbDescription.Text = ""
        TxbExpiration.Text = "00/00"
        MakePrimary.Checked = False
        gbDetails.Enabled = False
    End Sub


    Private Sub TokensGridView_Enter(sender As Object, e As EventArgs) Handles TokensGridView.Enter
        Dim selectedRow As DataGridViewRow = TokensGridView.CurrentRow
        If selectedRow IsNot Nothing Then
            selectedRow.Selected = True
            ' StandardTab makes Tab leave the grid instead of stepping through cells.
            TokensGridView.StandardTab = True
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is selected; callers store that as SelectedToken.
    ''' </summary>
    Private Function GetSelectedToken() As Token
        Dim selectedRow As DataGridViewRow = Nothing
        If TokensGridView.SelectedRows.Count > 0 Then selectedRow = TokensGridView.SelectedRows(0)
        If selectedRow IsNot Nothing Then
            Dim selectedToken As New Token
            selectedToken.Token = selectedRow.Cells("Token").Value.ToString
            selectedToken.Description = selectedRow.Cells("Description").Value.ToString
            selectedToken.Exp = selectedRow.Cells("Exp").Value.ToString
            selectedToken.IsPrimary = Convert.ToBoolean(selectedRow.Cells("IsPrimary").Value)
            selectedToken.MaskedCardNumber = selectedRow.Cells("MaskedCardNumber").Value.ToString
            ' The duplicate flag comes from the Options menu check state, read when the token is
            ' built.
            selectedToken.AllowDuplicate = mnuAllowDuplicate.Checked
            Return selectedToken
        Else
            Return Nothing
        End If
    End Function


End Class
End Namespace
