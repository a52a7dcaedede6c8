' Holds a main status and a sub-status that several threads may change, each guarded by its own
' lock so that updating one never waits on the other.
Namespace PaymentEngine
Friend Class PeStatus
    Private subStatusLockObject As Object = New Object
    Private _status As modPaymentEngine.PeMainStatus
    Private _subStatus As modPaymentEngine.PeSubStatus
    Private statusLockObject As Object = New Object

    Public Property Status As modPaymentEngine.PeMainStatus
        Get
            Return Me._status
        End Get
        Set(value As modPaymentEngine.PeMainStatus)
            ' Because the predicate always returns True, the setter becomes an unconditional write
            ' that still takes the lock.
            StatusCompareExchange(Function(x) True, value)
        End Set
    End Property

    Public Property SubStatus As modPaymentEngine.PeSubStatus
        Get
            Return Me._subStatus
        End Get
        Set(value As modPaymentEngine.PeSubStatus)
            SubStatusCompareExchange(Function(x) True, value)
        End Set
    End Property

    ''' <summary>
    ''' The predicate is tested against the current value and the value is replaced only when it
    ''' returns True, both inside the lock, so no other exchange can interleave; the result reports
    ''' whether the write happened.
    ''' </summary>
    Public Function SubStatusCompareExchange(comparand As Func(Of modPaymentEngine.PeSubStatus, Boolean), newValue As modPaymentEngine.PeSubStatus) As Boolean

        SyncLock Me.subStatusLockObject
            If comparand(Me._subStatus) Then
                Me._subStatus = newValue
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

    Public Function StatusCompareExchange(comparand As Func(Of modPaymentEngine.PeMainStatus, Boolean), newValue As modPaymentEngine.PeMainStatus) As Boolean

        SyncLock Me.statusLockObject
            If comparand(Me._status) Then
                Me._status = newValue
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

End Class
End Namespace
