Namespace PaymentEngine
''' <summary>Defines an SCRS device that has a keyboard</summary>
Friend Interface IDevice_Keyed

    ''' <summary>Gets keyed information, such as a ZIP code, from the device</summary>
    Function KeyedEntry(RequireCVV As Boolean) As String
End Interface
End Namespace
