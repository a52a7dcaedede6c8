''' <summary>
''' This is ralroRex.ISerializable, a separate type from System.Runtime.Serialization.ISerializable.
''' </summary>
Public Interface ISerializable
    Function Serialize() As String
    Sub Deserialize(ByVal data As String)
End Interface
