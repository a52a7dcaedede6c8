Imports ralroRex

Namespace PaymentEngine.Bbpos
''' <summary>
''' This class formats a Bbpos status forBbpos transaction.  The caller can pattern match on Status to do different things based on what the status means. The message contains a caller-friendly error message. The response item contains the full response for a successful request.
''' </summary>
Public Class BbposStatus
    Private Shared knownStatusId As Integer = 0

    Public StatusId As Integer
    Public StatusType As String
    Public Status As String
    Public Message As String
    Public Response As solvodexDictionary

    ''' <summary>
    ''' Each instance takes the next number from a counter shared by all instances, so ids rise
    ''' across the process. After LastKnownStatusId is set to 10, the next status gets 11.
    ''' </summary>
    Public Sub New()
        knownStatusId += 1
        StatusId = knownStatusId
    End Sub

    Public Shared Property LastKnownStatusId As Integer
        Get
            Return knownStatusId
        End Get
        Set(value As Integer)
            knownStatusId = value
        End Set
    End Property
End Class
End Namespace
