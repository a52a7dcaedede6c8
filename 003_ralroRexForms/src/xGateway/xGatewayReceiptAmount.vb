Imports ralroRex.xGateway

Namespace xGateway
Partial Public Module xGatewayReceipt

    ''' <summary>
    ''' Money going back to the cardholder (credits, refunds and returns) prints in parentheses.
    ''' </summary>
    Public Function ShouldWrapAmountInParentheses(r As Receipt) As Boolean
        Return r.xCommandType.In(EnumCommandType.CC_Credit, EnumCommandType.CC_Refund,
                                 EnumCommandType.Check_Credit, EnumCommandType.Check_Refund,
                                 EnumCommandType.Ebtfs_Credit, EnumCommandType.Ebtfs_Return,
                                 EnumCommandType.EbtOnline_Refund, EnumCommandType.Xfer_Refund)
    End Function

End Module
End Namespace
