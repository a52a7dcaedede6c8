' Two enums: a status running from Unknown to Failure, and three kinds of status.
Namespace PaymentEngine.Bbpos
    Public Enum Status
        Unknown
        InProgress
        Successful
        Failure
    End Enum

    Public Enum StatusType
        Transaction
        Device
        BBPOS
    End Enum
End Namespace
