' Adds a timer to the payment form and a card-data property whose value is kept as a secure
' string, converted on each read and write.
Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.solvodexExtensions
Imports ralroRex.solvodexHelpers
Imports ralroRex.solvodexMsgBox
Imports ralroRex.solvodexTyped

Namespace PaymentEngine
Partial Friend Class frmPaymentEngine
    Inherits Form

    Public WithEvents Timeout As System.Windows.Forms.Timer

    Private Property FormCardData As String
        Get
            ' Each read returns a plain String copy of the protected value.
            Return _FormCardData.ToUnsecureString
        End Get
        Set(value As String)
            _FormCardData = value.ToSecureString
        End Set
    End Property

End Class
End Namespace
