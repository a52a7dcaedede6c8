' Offline eWIC support: read a card's eWIC balance, and insert for an offline eWIC transaction
' with a TempStore for balances. A third method restores a request's balance and returns a
' Boolean.
Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Interface IDevice_SupportsOfflineEwic
    Function InsertOfflineEwic(ByVal WorkerBee As BackgroundWorker, Request As xTransaction.Request, BalanceStore As TempStore) As solvodexDictionary
    Function RestoreEwicBalance(ByVal Request As xTransaction.Request) As Boolean
    Function GetEwicBalance(ByVal WorkerBee As BackgroundWorker, Request As xTransaction.Request) As solvodexDictionary
End Interface
End Namespace
