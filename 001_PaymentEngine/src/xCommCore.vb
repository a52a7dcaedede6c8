Imports System.Threading

Namespace PaymentEngine
''' <summary>
''' How a device link is set up and which thread owns its current exchange.
''' </summary>
Partial Friend MustInherit Class xComm_Core

    Public Sub New(settings As PaymentEngineSettings, readTimeout As Integer, writeTimeout As Integer, stx_etx As Boolean, ack_eot As Boolean, additionalDeviceWait As Integer, cancelCommand As Byte())
        MyCommSettings = settings
        MyReadTimeout = readTimeout
        MyWriteTimeout = writeTimeout
        MySTX_ETX = stx_etx
        MyACK_EOT = ack_eot
        MyAdditionalDeviceWait = additionalDeviceWait
        MyCancelCommand = cancelCommand
        MyThread = Thread.CurrentThread.ManagedThreadId
    End Sub

    ''' <summary>
    ''' Closes the link; the next exchange opens it again.
    ''' </summary>
    Protected Friend Overridable Sub Close()
    End Sub

    ''' <summary>
    ''' A new exchange (existingThread False) claims the link for the calling thread. A step of an
    ''' exchange already under way leaves the claim as it is, so a thread whose exchange has been
    ''' taken over stops at its next VerifyThread.
    ''' </summary>
    Protected Friend Sub SetCurrentThread(existingThread As Boolean)
        If Not existingThread Then MyThread = Thread.CurrentThread.ManagedThreadId
    End Sub

End Class
End Namespace
