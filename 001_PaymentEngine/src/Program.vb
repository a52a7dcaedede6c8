Imports System.IO
Imports System.Threading
Imports PaymentEngine.Bbpos

Namespace PaymentEngine
''' <summary>
''' The program's start: one instance takes requests over local HTTP and pushes status to a
''' client on the status socket. Each payment window runs its own modal loop on its request's
''' thread, so the main thread only waits on the listener: under Mono all threads share one X
''' connection, and a loop here could take the X replies a window's thread waits for.
''' </summary>
Module Program

    Private Const HttpPort As Integer = 8889

    <STAThread>
    Public Sub Main()
        Try
            Logger.Log("Enter", NameOf(Main))

            Using lock As New FileLock(PaymentEngineExt.GetLockFileName())
                Try
                    lock.GetLock()
                Catch ex As IOException
                    Console.Error.WriteLine("Instance already running")
                    Environment.ExitCode = 1
                    Return
                End Try

                ' Without a settings file the service signs nothing itself: requests go with the
                ' caller's own key and software name, as when the status socket starts it.
                Dim settingsPath = PaymentEnginePath("PaymentEngineExt.xml")
                Dim settings As PaymentEngineExtSettingsBase = Nothing
                If File.Exists(settingsPath) Then
                    settings = New PaymentEngineExtSettingsBase
                    settings.Load(settingsPath)
                End If

                ' The listener is made with the settings first: a status client that connects starts
                ' the same listener by its Instance, which keeps the first call's settings.
                Dim listener = HttpListener.Instance(HttpPort, True, True, settings)
                TransactionStatusSocketServer.Instance().StartSocketListener()
                Dim listenerThread As New Thread(AddressOf listener.StartMonitoring) With {.IsBackground = True}
                listenerThread.Start()
                Console.WriteLine($"Listening on port {HttpPort}")

                listenerThread.Join()
            End Using
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Main))
            Environment.ExitCode = 1
        Finally
            Logger.Log("Exit", NameOf(Main))
        End Try
    End Sub

End Module
End Namespace
