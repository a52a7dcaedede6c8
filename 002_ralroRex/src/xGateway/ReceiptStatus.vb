Option Compare Text

Namespace xGateway
''' <summary>
''' The reply fields a receipt reads that Receipt.vb and its bases leave out: the gateway status,
''' authorization code, batch and the EMV data for the device.
''' </summary>
Partial Public Class Receipt

    Public Property xStatus As String
    Public Property xAuthCode As String
    Public Property xBatch As String
    Public Property xEMVResponseData As String

End Class
End Namespace
