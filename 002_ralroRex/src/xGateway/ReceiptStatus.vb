Option Compare Text

Namespace xGateway
''' <summary>
''' The reply fields a receipt reads that Receipt.vb and its bases leave out: the transaction
''' number, the EMV data for the device and the eWIC benefit expiry (YYYYMMDD).
''' </summary>
Partial Public Class Receipt

    Public Property xEMVResponseData As String
    Public Property xTranNum As String
    Public Property xBenefitExpEBTW As String = ""

End Class
End Namespace
