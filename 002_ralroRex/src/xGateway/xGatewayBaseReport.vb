' Carries report values for the gateway as plain properties layered on xGatewayBase, grouped by
' the summary, detail, virtual terminal and batch comments, with no logic of its own.
Namespace xGateway
''' <summary>
''' MustInherit means this class cannot be created directly, so a derived class supplies these
''' properties together with the base members.
''' </summary>
Public MustInherit Class xGatewayBaseReport
    Inherits ralroRex.xGateway.xGatewayBase

    'Summary Report
    Public Property xAmount As String
    Public Property xRefNum As String
    Public Property xSTAN As String
    Public Property xVoid As String
    Public Property xVoidAmount As String
    Public Property xVoidable As String
    Public Property xAuthAmount As String
    Public Property xRequestAmount As String
    Public Property xIncomingRequest As String
    Public Property xOutgoingResponse As String

    'Detail Report
    Public Property xOrderID As String
    Public Property xSourceKey As String
    Public Property xFilterCommand As String
    Public Property xSecondaryKeys As String
    Public Property xGetNewest As String
    Public Property xFields As String


    'Virtual Terminal
    Public Property xCardLastFour As String
    Public Property xCardLastSeven As String

    Public Property xMaxRecords As String


    'Open batch.. hosted (and report)
    'Settle.. hosted
    Public Property xResponseBatch As String
    Public Property xResponseAuthCode As String
    Public Property xResponseAuthAmount As String

    Public Property xGatewayBaseReport As String
    Public Property xReportHash As String
    Public Property xHashValidate As String

    ''' <summary>
    ''' xAutoReversed is the only Boolean property and defaults to False until it is set.
    ''' </summary>
    Public Property xAutoReversed As Boolean

    Public Property xEbtwState As String

End Class
End Namespace
