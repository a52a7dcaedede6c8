' A token store for one customer, which checks, lists, selects, saves and deletes cards, deleting
' by masked number. TokenSelectorMode chooses between managing cards and charging them.
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Namespace PaymentEngine
Public Interface ITokenHelper
    Property SelectedToken As Token
    Function HasTokens() As Boolean
    Function GetTokens() As IEnumerable(Of Token)
    Sub DeleteCard(maskedCardNumber As String)
    Sub SaveCard(token As Token)
    ReadOnly Property CustomerId As Integer
End Interface

Public Enum TokenSelectorMode
    ManageCards
    ChargeCards
End Enum
End Namespace
