' Message-only exception that GetVar throws when a terminal variable read does not return Ok.
Namespace PaymentEngine.PAX
Public Class PaxException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
