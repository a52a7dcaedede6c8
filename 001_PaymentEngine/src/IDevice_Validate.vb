' Device_PVM returns its serial number and checks the terminal against the settings.
Namespace PaymentEngine
Friend Interface IDevice_Validate
    Sub Validate_Identifier()
    Function Identifier() As String
End Interface
End Namespace
