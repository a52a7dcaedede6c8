Namespace PaymentEngine
''' <summary>
''' Send and GetData each have a string and a byte-array overload, so implementers supply all four
''' members, and SendV2 besides.
''' </summary>
Public Interface IComm
    Property ICommSettings As PaymentEngineSettings

    Sub Send(ByVal Message As String, Optional NoResponse As Boolean = False)
    Sub Send(ByVal Message() As Byte, Optional NoResponse As Boolean = False)
    Function GetData(ByVal Message As String, Optional OverrideTimeout As Integer = 0, Optional ValidResponses() As String = Nothing) As String
    Function GetData(ByVal Message() As Byte, Optional OverrideTimeout As Integer = 0, Optional ValidResponses() As String = Nothing) As Byte()
    ''' <summary>
    ''' Sends Message and reads until IsComplete accepts the link and the bytes read so far; those
    ''' bytes come back as read.
    ''' </summary>
    Function SendV2(ByVal Message() As Byte, ByVal IsComplete As Func(Of IComm, Byte(), Boolean), Optional OverrideTimeout As Integer = 0) As Byte()

End Interface
End Namespace
