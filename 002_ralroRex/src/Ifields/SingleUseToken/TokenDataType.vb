' Token data kinds; Unknown is zero, so an unset value reads as Unknown.
Namespace Ifields.SingleUseToken
Public Enum TokenDataType
  Unknown
  CreditCard
  Cvv
  CheckingAccount
End Enum
End Namespace
