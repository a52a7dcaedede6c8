' Declares the frmePad class; the shown declaration adds no members.
Namespace PaymentEngine
Public Class frmePad

End Class
End Namespace
