Namespace PaymentEngine

Friend Interface IDevice_IP
    Sub InstantiateIP() 'Open the ports. Typically also suppress the status popups that tell you about connecting
    Function DefaultPort() As String 'Return a string with the default port used by this device IP device
End Interface

''' <summary>
''' This inherits IDevice and IDevice_IP, so implementers also supply Settings, InstantiateIP and
''' DefaultPort.
''' </summary>
Friend Interface IDeviceIpVerifySerialNumber : Inherits IDevice, IDevice_IP
    Function VerifySerialNumber(serialNumber As String, ipAddress As String) As Boolean
End Interface
End Namespace
