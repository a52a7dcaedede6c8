' Opens a card-token selector form through a shared token helper, either to manage saved cards or
' to pick one card to charge. For charging, the helper's SelectedToken carries the choice out of
' the form, and the token string is returned. Token holds the data for each saved card.
Imports ralroRex
Imports PaymentEngine.xTransaction

Namespace PaymentEngine
    Public Class TokenProcessor
        Private ReadOnly _tokenHelper As ITokenHelper

        ''' <summary>
        ''' Requires a helper because both dialogs pass it to the form.
        ''' </summary>
        Public Sub New(tokenHelper As ITokenHelper)
            If tokenHelper Is Nothing Then
                Throw New ArgumentNullException("token object cannot be null")
            End If

            Me._tokenHelper = tokenHelper
        End Sub
        Sub OpenSaveCardDialog()
            Using fTokenSelector As New frmTokenSelector(_tokenHelper, frmTokenSelector.TokenSelectorMode.ManageCards)
                fTokenSelector.ShowDialog()
            End Using
        End Sub


        Function OpenDialogToApplyToken() As String
            Dim Func As String = "OpenDialogToApplyToken"
            Try
                Logger.Log("Enter", Func)
                ' Clears any earlier selection so that a dialog closed without a pick cannot
                ' return a stale token.
                _tokenHelper.SelectedToken = Nothing
                ' Returns an empty string without showing the form when there are no saved cards.
                If Not _tokenHelper.HasTokens Then Return String.Empty

                Using fTokenSelector As New frmTokenSelector(_tokenHelper, frmTokenSelector.TokenSelectorMode.ChargeCards)
                    If fTokenSelector.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return String.Empty
                End Using
                ' Returns Nothing rather than an empty string if the form returned OK but left no
                ' selection.
                Return _tokenHelper.SelectedToken?.Token
            Catch ex As Exception
                Logger.LogException(ex, Func)
                Return String.Empty
            Finally
                Logger.Log("Exit", Func)
            End Try
        End Function
    End Class

    Public Class Token
        Public Property Token As String
        Public Property Name As String
        Public Property CardType As String
        Public Property MaskedCardNumber As String
        Public Property Exp As String
        Public Property Description As String
        Public Property LastUsed As Date?
        Public Property IsPrimary As Boolean
        Public Property AllowDuplicate As Boolean
    End Class
End Namespace
