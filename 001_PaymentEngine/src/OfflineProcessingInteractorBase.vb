Imports ralroRex
Namespace PaymentEngine
''' <summary>
''' Hooks the host supplies to OfflineProcessor: the stored transaction list, deletion by key, and a
''' UI update after each replayed transaction.
''' </summary>
Public MustInherit Class OfflineProcessingInteractorBase
    Public MustOverride Function GetTransactionListDataView() As DataView
    ''' <summary>
    ''' Delete transaction entry from the database
    ''' </summary>
    ''' <param name="offlineId">Primary key of the transaction</param>
    ''' <returns>Number of affected entries</returns>
    Public MustOverride Function DeleteTransactionEntry(offlineId As Integer) As Integer
    ''' <summary>
    ''' Hook here, in order to update the UI
    ''' after a single transaction processed
    ''' </summary>
    Public MustOverride Sub OnTransactionProcessingFinished(response As modOfflineTransaction.OnlineResponse)

End Class
End Namespace
