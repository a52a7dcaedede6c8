' Gateway enums for host, industry type and final-auth indicator, plus a callback delegate that
' receives a transaction's request and response.
Namespace xGateway
Public Enum eHost
    X1
    X2
    B1
    W5
    W8
    STG1
    STG_A
    E2
    W2
    W2S
    API
    DEV_API
    TST_API
    CDN
    DEV_CDN
    TST_CDN
    LB1
    None
    X1_STANDBY
    X1_GB
    B1_GB
    X1_CB
    B1_CB
    X1_L
    X1_L_STANDBY
    STG1_L
    xBeta
    solvodexHost
    PaymentEngineFirmware_Verifone
End Enum
Namespace Transaction
    ''' <summary>
    ''' Handlers receive both the request and its response together.
    ''' </summary>
    Public Delegate Sub OnTransactionComplete(ByVal request As Request, ByVal response As Response)
End Namespace
Public Enum EnumIndustryType
    none
    retail
    moto
    ecommerce
    autorental
    lodging
    restaurant
    supermarket
    fuel
    charity
End Enum
Public Enum EnumFinalAuthInd
    Unknown
    PreAuth
    Final
End Enum
End Namespace
