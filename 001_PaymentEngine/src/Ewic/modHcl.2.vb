' Holds a state's hot card list in memory and exposes it as an enumerable of HCLItem. UpdateHCL
' replaces the list with a new empty list, and both enumerators return that list's enumerator, so
' UpdateHCL must run before any iteration while the field is still Nothing.
Imports ralroRex.solvodexCore
Imports Newtonsoft.Json
Imports ralroRex.solvodexExtensions
Imports ralroRex.xWeb

Namespace PaymentEngine.eWic
Public Module modHcl

    Public Class clsHcl
        Implements IEnumerable(Of HCLItem)

        Private _HotCardList As IEnumerable(Of HCLItem)
        Private ReadOnly Property HotCardList() As IEnumerable(Of HCLItem)
            Get
                Return _HotCardList
            End Get
        End Property

        Private HCLUpdated As Date

        Private ReadOnly State As [String]

        Public Sub New(State As [String])
            Me.State = State
        End Sub

        Public Sub UpdateHCL(Request As PaymentEngine.xTransaction.Request)
            _HotCardList = New List(Of HCLItem)()
        End Sub

        Private Sub SaveHCL()
        End Sub


        Public Function GetEnumerator() As IEnumerator(Of HCLItem) _
            Implements IEnumerable(Of HCLItem).GetEnumerator
            Return HotCardList.GetEnumerator()
        End Function

        ''' <summary>
        ''' The non-generic interface returns the same list's enumerator, so untyped For Each loops
        ''' see the same items.
        ''' </summary>
        Private Function GetEnumeratorI() As IEnumerator Implements IEnumerable.GetEnumerator
            Return HotCardList.GetEnumerator()
        End Function
    End Class

    Public Class HCLItem
        Public RecordIdentificationCode As [String]
        Public RecordSequenceNumber As [String]
        Public MessageType As [String]
        Public PanRecordIdentificationCode As [String]
        Public PanLength As Int32
        Public Pan As [String]
        Public DateTimeEffective As Date
        Public MessageReasonCode As MessageReasonCode_Partial
    End Class

    ''' <summary>
    ''' Members carry explicit numeric values; converting an unlisted number to this enum gives an
    ''' unnamed value rather than an error.
    ''' </summary>
    Public Enum MessageReasonCode_Partial
        Lost = 3000
        Stolen = 3001
        Undelivered = 3002
        Counterfeit = 3003
        Other = 3004
        FailedPrior = 3700
        Missing = 3701
        DamagedPrior = 3702
        Damaged = 3703
        Failed = 3704
        DualParticipation = 3705
        AdministrativeLock = 3706
        Change = 3707
    End Enum
End Module
End Namespace
