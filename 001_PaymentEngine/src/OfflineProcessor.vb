' Sends stored offline payment transactions to the gateway and reports how each one ended. A
' caller reads the pending list through GetOfflineTransactions, passes each entry to
' ProcessOnline, and removes finished entries with DeleteTransactionEntry. All three pass storage
' and UI work to the interactor supplied at construction. ProcessOnline builds a gateway request
' from the stored XML and the settings request, then reports approval, error or connection failure
' through both the event and the interactor hook. The shared CanPerformOfflineTransaction decides
' beforehand whether a transaction may be taken offline at all.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Threading

Imports ralroRex
Imports ralroRex.Forms

Namespace PaymentEngine
Public Class OfflineProcessor

    ''' <summary>
    ''' Both dependencies are required. They are kept in read-only fields and used by every later
    ''' instance call.
    ''' </summary>
    Public Sub New(ByVal settings As xTransaction.Request, ByVal interactor As OfflineProcessingInteractorBase)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If interactor Is Nothing Then Throw New ArgumentNullException(NameOf(interactor))

        Me.settings = settings
        Me.interactor = interactor
    End Sub
    ''' <summary>
    ''' Fetching transaction list from the database
    ''' </summary>
    ''' <returns>New list of offline transactions</returns>
    Public Function GetOfflineTransactions() As DataView
        ' Exceptions from the interactor are logged and rethrown unchanged, so the caller still
        ' sees the failure. Entry and exit are logged either way.
        Try
            Logger.Log("Enter", NameOf(GetOfflineTransactions))
            Return Me.interactor.GetTransactionListDataView()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetOfflineTransactions))
            Throw
        Finally
            Logger.Log("Exit", NameOf(GetOfflineTransactions))
        End Try
    End Function
    ''' <summary>
    ''' Processing of a single transaction
    ''' </summary>
    Public Sub ProcessOnline(ByVal kvp As KeyValuePair(Of Integer, (Id As Integer, Xml As String)), cancellationToken As CancellationToken)
        ' Created before the Try so the Catch can read xFailedToConnect. If the failure comes
        ' before Process returns, such as a parse error or cancellation, this empty response is
        ' what gets checked.
        Dim pengResponse = New xGateway.Transaction.Response
        Try
            Logger.Log("Enter", NameOf(ProcessOnline))
            cancellationToken.ThrowIfCancellationRequested()
            ' Malformed XML makes Parse throw, which lands in the Catch and is reported with
            ' status Error.
            Dim xDoc = XDocument.Parse(kvp.Value.Xml)
            If xDoc Is Nothing Then Exit Sub
            ' Command, amount, payload and token come from the stored XML, and missing elements
            ' fall back through Nz or NzDec. Credentials come from settings. The description uses
            ' the tuple Id, while responses use kvp.Key.
            Dim pengRequest = New xGateway.Transaction.Request With {
                                        .xCommand = solvodexCore.Nz(xDoc.Root.Element("xCommand")?.Value, ""),
                                        .xKey = settings.xKey,
                                        .xVersion = settings.xVersion,
                                        .xSoftwareName = settings.xSoftwareName,
                                        .xSoftwareVersion = solvodexCore.ApplicationVersion(),
                                        .xAmount = solvodexCore.NzDec(xDoc.Root.Element("xAmount")?.Value),
                                        .xCardNum = solvodexCore.Nz(xDoc.Root.Element("xEncryptedPayload")?.Value, ""),
                                        .xToken = solvodexCore.Nz(xDoc.Root.Element("xToken")?.Value, ""),
                                        .xDescription = $"Offline Transaction: {kvp.Value.Id}"}
            ' Checked again just before the network call, so a cancellation raised during parsing
            ' stops the send.
            cancellationToken.ThrowIfCancellationRequested()
            pengResponse = pengRequest _
                            .Process()

            ' A decline becomes an exception so it follows the same reporting path as any other
            ' failure, with the formatted gateway response as the message.
            If Not pengResponse.Approved Then
                ' throw because of the declination (no reversals, no check for offline=True)
                Throw New ResponseException(pengResponse.FormattedResponse())
            End If

            Dim response = New OnlineResponse With {
                .Id = kvp.Key,
                .Status = OnlineStatus.Approved,
                .ErrorMessage = ""}
            ' Event subscribers are notified first, then the interactor. Both receive the same
            ' response object.
            RaiseEvent OnTransactionProcessingFinished(response)
            interactor.OnTransactionProcessingFinished(response)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ProcessOnline))
            Dim responseStatus = OnlineStatus.Error
            ' Only a connection failure flagged on the gateway response gives FailedToConnect.
            ' Every other exception, cancellation included, reports Error.
            If pengResponse.xFailedToConnect Then
                responseStatus = OnlineStatus.FailedToConnect
            End If
            Dim response = New OnlineResponse With {
                .Id = kvp.Key,
                .Status = responseStatus,
                .ErrorMessage = ex.Message}
            RaiseEvent OnTransactionProcessingFinished(response)
            interactor.OnTransactionProcessingFinished(response)
        Finally
            Logger.Log("Exit", NameOf(ProcessOnline))
        End Try
    End Sub
    ''' <summary>
    ''' Delete transaction entry from the database
    ''' </summary>
    ''' <param name="offlineId">Primary key of the transaction</param>
    ''' <returns>Number of affected entries</returns>
    Public Function DeleteTransactionEntry(ByVal offlineId As Integer) As Integer
        ' Pass-through to the interactor, which owns the storage.
        Return interactor.DeleteTransactionEntry(offlineId)
    End Function

    ''' <summary>
    ''' Validate customer selection when offline transaction is performed
    ''' </summary>
    ''' <param name="settings">Payment Engine settings</param>
    ''' <param name="request">Required to check selected customer</param>
    Private Shared Function ValidateCustomerSelection(settings As modPaymentEngine.PaymentEngineSettings, request As PaymentEngine.xTransaction.Request) As Boolean
        ' This check throws instead of returning False, so the exception reaches the caller of
        ' CanPerformOfflineTransaction. This method itself only ever returns True.
        If request.xCustomerID.IsNullOrEmpty() AndAlso settings.OfflineTransactionRequireCustomer Then
            Throw New MissingRequiredValueException("Customer is required to proceed offline transaction.")
        End If
        Return True
    End Function
    ''' <summary>
    ''' Check if transaction request satisfies configured params
    ''' </summary>
    ''' <param name="request">Peng transaction request instance</param>
    ''' <param name="settings">Payment Engine application settings</param>
    Public Shared Function CanPerformOfflineTransaction(ByVal request As PaymentEngine.xTransaction.Request,
                                 ByVal settings As modPaymentEngine.PaymentEngineSettings, Optional ownerForm As Form = Nothing) As Boolean

        ' Checks run in order and stop at the first failure. With a maximum of 100, a request of
        ' 150 returns False before any dialog is shown. The customer check runs only after the
        ' user confirms.
        If Not settings.EnableOfflineTransactions Then Return False
        If request.xAmount > settings.OfflineTransactionMaxAmount Then Return False
        ' The allowed commands are stored as one semicolon-separated setting and split here.
        If request.xCommand.NotIn(settings.OfflineTransactionAllowedCommands?.Split(";"c)) Then Return False
        If Not OfflineTransactionConfirmed(settings, ownerForm) Then Return False
        ' Check if customer attached to the transaction (if configured to do so)
        If Not ValidateCustomerSelection(settings, request) Then Return False

        Return True
    End Function

    Private Shared Function OfflineTransactionConfirmed(settings As modPaymentEngine.PaymentEngineSettings, Optional ownerForm As Form = Nothing) As Boolean
        ' When confirmation is not required the answer is yes. Otherwise only an explicit Yes in
        ' the modal box counts.
        If Not settings.OfflineTransactionRequireConfirmation Then Return True
        Return MessageBox.Show(ownerForm, "Perform Offline Transaction?",
                               "Confirm", MessageBoxButtons.YesNo) = DialogResult.Yes
    End Function
    ''' <summary>
    ''' Compares XElements
    ''' </summary>
    Private Class xmlElementComparer
        Implements IEqualityComparer(Of XElement)

        ''' <summary>
        ''' Two elements are equal when their names match, whatever their values or attributes. The
        ''' hash also uses only the name, so the two stay consistent.
        ''' </summary>
        Function Equals1(ByVal x As XElement, ByVal y As XElement) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.Xml.Linq.XElement).Equals
            Return x.Name.Equals(y.Name)
        End Function

        Function GetHashCode1(ByVal obj As XElement) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.Xml.Linq.XElement).GetHashCode
            Return obj.Name.GetHashCode
        End Function
    End Class

    Public Delegate Sub TransactionProcessingFinishedHandler(ByVal response As modOfflineTransaction.OnlineResponse)

    ''' <summary>
    ''' Raises after single transaction processing is done 
    ''' </summary>
    Public Event OnTransactionProcessingFinished As TransactionProcessingFinishedHandler
    Private ReadOnly interactor As OfflineProcessingInteractorBase
    ''' <summary>
    ''' This transaction request is used here only as the source of xKey, xVersion and xSoftwareName
    ''' for gateway requests.
    ''' </summary>
    Private ReadOnly settings As PaymentEngine.xTransaction.Request
End Class
End Namespace
