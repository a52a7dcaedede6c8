' Accepts TCP connections on one port and hands each connection's stream to RequestProcessor,
' trying HTTPS before plain HTTP. The constructor decides which handlers exist and stores the
' payment settings on RequestProcessor. Instance keeps one listener for the process.
' StartMonitoring loops through these steps: start the TcpListener, report through
' TransactionStatusSocketServer, accept one client, dispatch it on a background thread or inline,
' then stop the listener before the next pass.
Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports ralroRex
Imports ralroRex.modLogger
Imports PaymentEngine

Namespace PaymentEngine.Bbpos
''' <summary>
''' This class opens a TCP/IP connection and reads HTTP(S) requests from a client, handing the request to the request processor.
''' </summary>
Friend Class HttpListener
    'Initialize the PortToListen variable to port on which your sever is running 
    Public PortToListen As Integer
    ''' <summary>
    ''' When True, each client is handled on a background thread and the loop goes straight back to
    ''' accepting. When False, the next accept waits until the current request finishes.
    ''' </summary>
    Public AllowMultipleConnections As Boolean
    ''' <summary>
    ''' These stay Nothing unless the matching allow flag was passed to the constructor, and
    ''' ProcessRequest checks which ones are set to choose a protocol.
    ''' </summary>
    Public ProcessHttpHandler As Action(Of NetworkStream)
    Public ProcessHttpsHandler As Action(Of NetworkStream, EndPoint)

    Private stopListener As Boolean
    ''' <summary>
    ''' isStarted lets a repeated StartMonitoring call report success and return instead of binding
    ''' the port again.
    ''' </summary>
    Private isStarted As Boolean

    Sub New(port As Integer, allowHttpConnections As Boolean, allowHttpsConnections As Boolean, settings As PaymentEngineExtSettingsBase)
        PortToListen = port
        AllowMultipleConnections = True
        RequestProcessor.PaymentSettings = settings

        If allowHttpConnections
            ProcessHttpHandler = AddressOf RequestProcessor.ProcessHttpRequestStream
        End If
        If allowHttpsConnections
            ProcessHttpsHandler = AddressOf RequestProcessor.ProcessHttpsRequestStream
        End If
    End Sub

    Public Shared Function Instance(port As Integer, allowHttpConnections As Boolean, allowHttpsConnections As Boolean, settings As PaymentEngineExtSettingsBase) As HttpListener
        ' The Static local is built on the first call only; later calls get the same listener, and
        ' their port, flags and settings are ignored.
        Static obj As New HttpListener(port, allowHttpConnections, allowHttpsConnections, settings)
        Return obj
    End Function


    Public Sub StartMonitoring()
        Try
            Logger.Log("Enter", "StartMonitoring")
            If isStarted Then
                TransactionStatusSocketServer.Instance().SendStatus(StatusType.BBPOS, Status.Successful)
                Return
            End If
            If PortToListen <= 0 Then Throw New InvalidValueException("Invalid Port")
            'Create server with IP and Port of server 
            Dim listener As New TcpListener(IPAddress.Any, PortToListen)

            'Start listening to client request 
            'Handle the client asynchronously

            While Not stopListener
                Dim client As TcpClient
                Try
                    Logger.Log("Start: " & PortToListen, "StartMonitoring")
                    ' The listener is started again on every pass because it is stopped after each
                    ' accepted client, so a Successful status goes out once per connection.
                    listener.Start()
                    isStarted = True

                    'Send Status to WebBrowser via socket If listener is started
                    TransactionStatusSocketServer.Instance().SendStatus(StatusType.BBPOS, Status.Successful)
                Catch ex As SocketException
                    Logger.Log("Error: " & ex.ErrorCode, "StartMonitoring")
                    Logger.LogException(ex, "StartMonitoring")
                    TransactionStatusSocketServer.Instance().SendStatus(StatusType.BBPOS, Status.Unknown)
                    ' A start failure, such as the port already being in use, sets stopListener,
                    ' so the loop ends after this pass.
                    stopListener = True
                    isStarted = False
                End Try

                Try
                    Logger.Log("Accept: " & PortToListen, "StartMonitoring")
                    client = listener.AcceptTcpClient()
                    ' This check runs only after the blocking accept returns, so a stop takes
                    ' effect once a client connects, and that client is not handed to
                    ' ProcessRequest.
                    If stopListener Then
                        isStarted = False
                        Exit Sub
                    End If

                    If AllowMultipleConnections Then
                        Logger.Log("Background: " & PortToListen, "StartMonitoring")
                        Logger.BackgroundThread(AddressOf Me.ProcessRequest, client)
                    Else
                        Logger.Log("Inline: " & PortToListen, "StartMonitoring")
                        Me.ProcessRequest(client)
                    End If

                    listener.Stop()
                    isStarted = False
                Catch ex As Exception
                    Logger.LogException(ex, "StartMonitoring")
                    
                    'Send Status Unknown via Socket
                    TransactionStatusSocketServer.Instance().SendStatus(StatusType.BBPOS, Status.Unknown)
                End Try
            End While
        Catch ex As Exception
            Logger.Log(Message:=$"Error (Port {PortToListen}): {ex.Message}", "StartMonitoring")

            'Send Status Unknown via Socket
            TransactionStatusSocketServer.Instance().SendStatus(StatusType.BBPOS, Status.Unknown)
            Throw
        Finally
            Logger.Log("Exit", "StartMonitoring")
        End Try
    End Sub

    Public Sub StopMonitoring()
        stopListener = False
    End Sub

    ''' <summary>
    ''' The parameter is typed as Object so this method can be passed to Logger.BackgroundThread as
    ''' well as called inline with the TcpClient.
    ''' </summary>
    Public Sub ProcessRequest(client As Object)
        Dim tcpClient As TcpClient = Nothing
        Try
            Logger.Log("Enter", "ProcessRequest")
            tcpClient = CType(client, TcpClient)
            Dim stream = tcpClient.GetStream()
            Try

                Try
                    If ProcessHttpsHandler IsNot Nothing Then
                        Logger.Log("HTTPS: " & PortToListen, "ProcessRequest")
                        ProcessHttpsHandler(stream, tcpClient.Client.LocalEndPoint)
                    ElseIf ProcessHttpHandler IsNot Nothing Then
                        Logger.Log("HTTP: " & PortToListen, "ProcessRequest")
                        ProcessHttpHandler(stream)
                    End If
                Catch ex As AuthenticationException
                    ' A plain-HTTP client fails the TLS handshake, and the same stream is then
                    ' passed to the HTTP handler. When ProcessHttpHandler is not set, the exception is rethrown.
                    If ProcessHttpHandler Is Nothing Then Throw
                    Logger.Log("Authentication failed for https now trying for http" & ex.Message, "ProcessRequest")
                    ProcessHttpHandler(stream) 'If authentication failed try http
                Catch ex As IO.IOException
                    ' Under Option Compare Text this message comparison ignores case; any other
                    ' IOException is rethrown.
                    If ex.Message = "The handshake failed due to an unexpected packet format." AndAlso ProcessHttpHandler IsNot Nothing Then
                        Logger.Log("HTTP: " & PortToListen, "ProcessRequest")
                        ProcessHttpHandler(stream) 'If authentication failed try http
                    Else
                        Throw
                    End If
                Catch ex As Exception
                    Throw Logger.LogException_LogOnly(ex, "ProcessRequest")
                End Try

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "ProcessRequest")
            End Try
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "ProcessRequest")
        Finally
            ' The client is closed here in every case, and the stream given to the handler closes
            ' with it, so a handler must finish with the stream before it returns.
            If tcpClient IsNot Nothing Then tcpClient.Close()
            Logger.Log("Exit", "ProcessRequest")
        End Try
    End Sub
End Class
End Namespace
