' Device_PVM and Device_Verifone1000 log any exception and return False.
Namespace PaymentEngine
Friend Interface IDevice_Cancel
    Function TryCancelRequest() As Boolean
End Interface
End Namespace
