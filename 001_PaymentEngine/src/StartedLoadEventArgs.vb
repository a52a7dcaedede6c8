' Gives load-started listeners a read-only engine view, the stored-account text and the
' partial-authorization flag.
Namespace PaymentEngine
Friend Class StartedLoadEventArgs
    Inherits EventArgs
    Friend Engine As ReadOnlyEngine
    Public StoredAccountText As String
    Public AllowPartialAuth As Boolean
    Friend Sub New(ByVal eng As _Engine, ByVal storedAccountText As String, ByVal allowPartialAuth As Boolean)
        Me.Engine = eng.AsReadOnly
        Me.StoredAccountText = storedAccountText
        Me.AllowPartialAuth = allowPartialAuth
    End Sub
End Class
End Namespace
