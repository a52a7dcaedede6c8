' Declares thin data types for the payment engine: a transaction response whose constructors all
' forward to the gateway's base response, and signature request and response classes that expose
' an extra-parameters dictionary and a list type through IymwDictionary, the response also
' carrying the signature text and a toggle.
Imports ralroRex

Namespace PaymentEngine.xTransaction
    Public Class Response
        Inherits ralroRex.xGateway.Transaction.Response
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(Response As Byte())
            MyBase.New(Response)
        End Sub
        Public Sub New(Response As solvodexDictionary)
            MyBase.New(Response)
        End Sub
        Public Sub New(Response As ralroRex.xGateway.Transaction.Response)
            MyBase.New(Response)
        End Sub
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class
End Namespace

Namespace PaymentEngine.xSignature
    Public Class Request
        Implements ralroRex.IymwDictionary

        ''' <summary>
        ''' Set to a new empty dictionary for each instance, so it is not Nothing until something
        ''' replaces it.
        ''' </summary>
        Public Property AdditionalParameters As New solvodexDictionary Implements ralroRex.IymwDictionary.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes Implements ralroRex.IymwDictionary.ListType

    End Class
    Public Class Response
        Implements ralroRex.IymwDictionary

        Public Property AdditionalParameters As New solvodexDictionary Implements ralroRex.IymwDictionary.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes Implements ralroRex.IymwDictionary.ListType

        Public xSignature As String
        Public xToggle As Boolean

    End Class
End Namespace
