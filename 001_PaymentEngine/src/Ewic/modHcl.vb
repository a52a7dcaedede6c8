Option Strict On
Option Explicit On

Imports ralroRex.xGateway

Namespace PaymentEngine.Ewic
Module modHcl
    ''' <summary>
    ''' UpdateHCL must run before enumeration, because until then the list is Nothing.
    ''' </summary>
    Friend Class clsHcl
        Implements IEnumerable(Of HCLItem)

        Private _HotCardList As IEnumerable(Of HCLItem)
        Private HCLUpdated As Date

        ''' <summary>The state to rechard the HCL from and to store the state in.</summary>
        Private ReadOnly State As String

        Private ReadOnly Property HotCardList As IEnumerable(Of HCLItem)
            Get
                Return _HotCardList
            End Get
        End Property

        Public Sub New(State As String)
            Me.State = State
        End Sub

        ''' <remarks>This is deprecated</remarks>
        Public Sub UpdateHCL(Request As xTransaction.Request)
            ' Every call leaves an empty list, so enumeration then yields no cards.
            _HotCardList = New List(Of HCLItem)

        End Sub

        Private Sub SaveHCL()

        End Sub


        Public Function GetEnumerator() As IEnumerator(Of HCLItem) Implements IEnumerable(Of HCLItem).GetEnumerator
            Return HotCardList.GetEnumerator
        End Function

        ''' <summary>
        ''' Returns the same enumerator as the generic form, so both views stay identical.
        ''' </summary>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return HotCardList.GetEnumerator
        End Function
    End Class

    'Message Reason Codes which are important for POS entry code development are included in this table. All other reason codes have been removed at this time.
    Friend Enum MessageReasonCode_Partial
        ''' <summary>
        ''' Only these codes are defined. Other numbers still convert to this enum but match no
        ''' member.
        ''' </summary>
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

    Friend Class HCLItem
        Public RecordIdentificationCode As String 'Bytes 0-1
        Public RecordSequenceNumber As String 'Bytes 2-6
        Public MessageType As String 'Byte 7
        Public PanRecordIdentificationCode As String 'Byte 8
        Public PanLength As Integer 'Bytes 9-10
        Public Pan As String 'Bytes 11 to 18 (or longer if using longer PANs)
        ''' <summary>
        ''' These offsets assume an eight-byte PAN in bytes 11 to 18. A longer PAN shifts this field
        ''' past byte 19.
        ''' </summary>
        Public DateTimeEffective As Date 'Bytes 19-22 (DTE) = year / month / day
        Public MessageReasonCode As MessageReasonCode_Partial
    End Class

End Module
End Namespace
