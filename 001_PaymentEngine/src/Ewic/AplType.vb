' An enum whose two values choose products or categories.
Option Strict On

Namespace PaymentEngine.Ewic
    Enum AplType
        Products
        Categories
    End Enum
End Namespace
