' Gives a process exclusive use of a named lock file through a byte-range lock over the file,
' while other processes can still open and read it. The constructor opens or creates the file,
' GetLock takes the lock, and ReleaseLock frees it and closes the stream, so one instance serves a
' single lock cycle. Dispose closes the stream if ReleaseLock was never called.
Imports System.IO
Imports ralroRex.modLogger

Namespace PaymentEngine
Public Class FileLock
    Implements IDisposable

    Private fileStream As FileStream

    ''' <summary>
    ''' True only after Lock succeeded; it prevents locking twice and unlocking what was never
    ''' locked.
    ''' </summary>
    Private controllingLock As Boolean
    Private disposedValue As Boolean

    Sub New(ByVal lockFileName As String)
        Try
            Logger.Log("Enter", ".ctor")
            Logger.Log(lockFileName, ".ctor")

            ' Missing parent folders are created first; a bare file name has an empty directory
            ' and skips this.
            Dim name = System.IO.Path.GetDirectoryName(lockFileName)
            If Not String.IsNullOrEmpty(name) AndAlso Not System.IO.Directory.Exists(name) Then
                System.IO.Directory.CreateDirectory(name)
            End If
            'We will open in such a way that other processes (running read only operations) can read it while we write
            Me.fileStream = New FileStream(lockFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)


        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, ".ctor")
        Finally
            Logger.Log("Exit", ".ctor")
        End Try


    End Sub


    Public Sub GetLock()
        If controllingLock Then
            Logger.Log("Already controlling the lock", "GetLock")
            Return
        End If
        Try
            Logger.Log("Attempting to acquire lock at: " & fileStream.Name, "GetLock")
            ' FileStream.Lock does not wait. If another process holds an overlapping range it
            ' throws IOException at once, and that is rethrown to the caller.
            fileStream.Lock(0, Int32.MaxValue)
            controllingLock = True
            Logger.Log("Lock Aquired", "GetLock")
        Catch ex As System.IO.IOException
            Logger.Log("Failed to aquire lock", "GetLock")

            Logger.LogException(ex, "GetLock")
            Throw
        Catch ex As System.PlatformNotSupportedException
            ' Where region locks are unsupported, the error is ignored and controllingLock stays
            ' False, so the caller continues without a lock.
            Logger.LogIgnoredException(ex, "", "GetLock")
        Catch ex As Exception
            Logger.LogException(ex, "GetLock")
            Throw
        Finally
            Logger.Log("Exit", "GetLock")
        End Try
    End Sub

    Public Sub ReleaseLock()
        Try
            Logger.Log("Enter", "ReleaseLock")
            If Not controllingLock Then Return

            Logger.Log("Releasing Lock", "ReleaseLock")
            Me.fileStream.Unlock(0, Int32.MaxValue)
            controllingLock = False
            Logger.Log("Lock Released", "ReleaseLock")
        Catch ex As Exception
            Logger.Log("Failed to release lock", "ReleaseLock")
            Logger.LogException_LogOnly(ex, "ReleaseLock")
            Throw
        Finally
            ' This runs even on the early return, so after ReleaseLock this instance cannot lock
            ' again.
            Me.fileStream?.Close()
            Logger.Log("Exit", "ReleaseLock")
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                fileStream?.Close()
                fileStream = Nothing
            End If


            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
