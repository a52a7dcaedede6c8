Option Compare Text

Namespace xGateway
''' <summary>
''' The reply fields a receipt reads that Receipt.vb and its bases leave out: the gateway status,
''' authorization code, batch, transaction number, the EMV data for the device and the eWIC benefit
''' expiry (YYYYMMDD).
''' </summary>
Partial Public Class Receipt

    Public Property xStatus As String
    Public Property xAuthCode As String
    Public Property xBatch As String
    Public Property xEMVResponseData As String
    Public Property xTranNum As String
    Public Property xBenefitExpEBTW As String = ""

End Class
End Namespace
