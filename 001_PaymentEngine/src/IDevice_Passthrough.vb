' Raw bytes to the device: send only, or exchange them for returned bytes.
Namespace PaymentEngine
Friend Interface IDevice_Passthrough
    Sub Send(ByVal Data() As Byte)
    Function GetData(ByVal Data() As Byte) As Byte()
End Interface
End Namespace
