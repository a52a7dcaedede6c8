' IDTech reader errors as a DeviceException; the return-code constructor appends the code's enum
' name in parentheses.
Imports IDTechSDK

Namespace PaymentEngine.IDTech
    Public Class IDTechException
        Inherits DeviceException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, returnCode As RETURN_CODE)
            MyBase.New($"{message} ({returnCode:F})")
        End Sub

    End Class
End Namespace
