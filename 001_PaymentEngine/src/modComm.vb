' Shared message text for aborting because of a thread ID.
Namespace PaymentEngine
Friend Module modComm
    Public Const MSG_Aborting_due_to_thread_ID As String = "Aborting due to thread ID"
End Module
End Namespace
