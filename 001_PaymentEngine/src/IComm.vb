Namespace PaymentEngine
''' <summary>
''' Send and GetData each have a string and a byte-array overload, so implementers supply all four
''' members.
''' </summary>
Public Interface IComm
    Property ICommSettings As PaymentEngineSettings

    Sub Send(ByVal Message As String, Optional NoResponse As Boolean = False)
    Sub Send(ByVal Message() As Byte, Optional NoResponse As Boolean = False)
    Function GetData(ByVal Message As String, Optional OverrideTimeout As Integer = 0, Optional ValidResponses() As String = Nothing) As String
    Function GetData(ByVal Message() As Byte, Optional OverrideTimeout As Integer = 0, Optional ValidResponses() As String = Nothing) As Byte()

End Interface
End Namespace
