' Carries a signature response string and its format for a received-signature event.
Namespace PaymentEngine
Public Class ReceivedSignatureEventArgs
    Inherits EventArgs
    Public ReadOnly Property SignatureResponse As String
    ''' <summary>
    ''' Stays PNG when the public one-argument constructor is used; only the Friend constructor sets
    ''' another format.
    ''' </summary>
    Friend ReadOnly Property SignatureFormat As SignatureRequest.SignatureFormat = SignatureRequest.SignatureFormat.PNG
    Friend Sub New(ByVal signatureResponse As String, ByVal signatureFormat As SignatureRequest.SignatureFormat)
        Me.New(signatureResponse)
        _SignatureFormat = signatureFormat
    End Sub
    Public Sub New(ByVal signature As String)
        _SignatureResponse = signature
    End Sub
End Class
End Namespace
