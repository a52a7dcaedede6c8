' Declares an empty class in the PaymentEngine namespace, with no members.
Namespace PaymentEngine
Class EwicPosForm

End Class
End Namespace
