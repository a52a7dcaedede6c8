' Gives load-finished listeners a read-only view of the engine, together with the request and the
' gateway host.
Namespace PaymentEngine
Friend Class FinishedLoadEventArgs
    Inherits EventArgs
    Friend Engine As ReadOnlyEngine
    Friend Request As xTransaction.Request
    Friend ReadOnly Property GatewayURL As ralroRex.xGateway.eHost
    Friend Sub New(ByVal eng As _Engine, ByVal req As xTransaction.Request, ByVal gatewayUrl As ralroRex.xGateway.eHost)
        ' Each construction wraps the engine in a new ReadOnlyEngine.
        Me.Engine = eng.AsReadOnly
        Me.Request = req
        _GatewayURL = gatewayUrl
    End Sub
End Class
End Namespace
