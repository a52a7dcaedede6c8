' Runs a loopback TCP server that pushes payment-device and transaction statuses as JSON to the
' most recently connected local client, and keeps them going out in status-id order. A background
' thread accepts clients one at a time, and each accepted socket replaces activeClientSocket.
' Before status N is sent, the caller blocks on the ManualResetEvent kept for N-1 in
' waitEventDict. That event is set by the client's acknowledgement for N-1, by a 500 ms timer
' thread, or when there is no client to send to. StartSocketListener must run before statuses can
' reach a client, and StopSocketListener ends the accept loop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports ralroRex.modLogger

Namespace PaymentEngine.Bbpos
Public Class TransactionStatusSocketServer
    ''' <summary>
    ''' Replaced by each accepted connection, so statuses go only to the latest client.
    ''' </summary>
    Private activeClientSocket As Socket
    Private serverSocket As Socket
    Private isListening As Boolean = False
    ''' <summary>
    ''' When False, statuses are dropped instead of sent; see the two SendStatus overloads.
    ''' </summary>
    Public EnableStatusUpdate As Boolean = True
    ''' <summary>
    ''' Signalled by AcceptCallback so the accept loop can post its next BeginAccept.
    ''' </summary>
    Private ReadOnly connectDone As ManualResetEvent = New ManualResetEvent(False)
    ''' <summary>
    ''' Maps a status id to the event that the next status waits on; an unset event means that
    ''' status still awaits its acknowledgement. Guarded by SyncLock on the dictionary itself.
    ''' </summary>
    Private waitEventDict As Dictionary(Of Integer, ManualResetEvent) = New Dictionary(Of Integer, ManualResetEvent)
    ''' <summary>
    ''' Checked once per accept cycle by StartListening and set by StopSocketListener.
    ''' </summary>
    Private stopListening As Boolean
    ''' <summary>
    ''' Milliseconds that ResetWaitingForAck sleeps before releasing an unacknowledged status.
    ''' </summary>
    Private ReadOnly messageAckTimeout As Integer = 500


    Public Shared Function Instance() As TransactionStatusSocketServer
        ' A Static local keeps one instance across calls, created on the first call.
        Static objInstance As TransactionStatusSocketServer
        If objInstance Is Nothing Then
            objInstance = New TransactionStatusSocketServer()
        End If
        Return objInstance
    End Function

    Public Function StartSocketListener() As Boolean
        Try
            Logger.Log("Enter", "StartSocketListener")
            ' Only local processes can connect, because the listener binds to the loopback address
            ' on port 8899.
            Dim localEndPoint = New IPEndPoint(IPAddress.Loopback, 8899)
            serverSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            serverSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, 1)
            serverSocket.Bind(localEndPoint)
            ' Bind above throws if the port is already in use; the catch logs it and reports
            ' False.
            serverSocket.Listen(10000)
            isListening = True
            stopListening = False
            ' The accept loop runs on its own thread, so this call returns as soon as the socket
            ' is listening.
            Dim listenerThread = New Thread(AddressOf StartListening)
            listenerThread.Start()
            Return True
        Catch exp As Exception
            Logger.LogException_LogOnly(exp, "StartSocketListener")
            isListening = False
            Return False
        Finally
            Logger.Log("Exit", "StartSocketListener")
        End Try
    End Function

    Public Function IsSocketListening() As Boolean
        If serverSocket Is Nothing Then
            Return False
        End If
        Return isListening
    End Function

    ''' <summary>
    ''' Posts a single accept and blocks until AcceptCallback signals, so at most one accept is
    ''' outstanding at a time. An exception is logged and the loop tries again.
    ''' </summary>
    Public Sub StartListening()
        While Not stopListening
            Try
                Dim acceptCallBck As AsyncCallback = New AsyncCallback(AddressOf AcceptCallback)
                ' Reset before the accept is posted: a client already waiting can complete it at
                ' once, and its signal must not be cleared afterwards.
                connectDone.Reset()
                serverSocket.BeginAccept(acceptCallBck, serverSocket)
                connectDone.WaitOne()

                Logger.Log("Status: Server is waiting for another connection ", "StartListening")
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "StartListening")
                Logger.Log("Status: Server could not accept client request", "StartListening")
            End Try
        End While
    End Sub

    Private Sub AcceptCallback(ar As IAsyncResult)
        Logger.Log("Status Server - Accepted one connection", "AcceptCallback")
        ' Signalled before EndAccept so the listener posts its next accept even if this one fails,
        ' including when StopSocketListener has closed the socket.
        connectDone.Set()
        Logger.Log("Status Server - Signalled for another connection", "AcceptCallback")
        Dim listenerSocket = CType(ar.AsyncState, Socket)
        If Not listenerSocket Is Nothing Then
            Try
                activeClientSocket = listenerSocket.EndAccept(ar)
                ' Each accepted client starts monitoring through HttpListener.Instance with port
                ' 8889, and StopSocketListener stops it.
                HttpListener.Instance(8889, True, True, Nothing).StartMonitoring()
                Logger.Log("Success in server socket", "AcceptCallback")
            Catch exp As Exception
                Logger.LogException_LogOnly(exp, "AcceptCallback")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' stopListening is set before Close so that the loop exits instead of posting a new accept on
    ''' the closed socket. Closing completes the pending accept, and its callback wakes the loop.
    ''' </summary>
    Public Sub StopSocketListener()
        If serverSocket IsNot Nothing Then
            If activeClientSocket IsNot Nothing AndAlso activeClientSocket.Connected Then
                Dim args As SocketAsyncEventArgs = New SocketAsyncEventArgs
                args.DisconnectReuseSocket = True
                HttpListener.Instance(8889, True, True, Nothing).StopMonitoring()
                ' The client is disconnected asynchronously and the reference dropped at once, so
                ' later sends take the no-client path.
                activeClientSocket.DisconnectAsync(args)
                activeClientSocket = Nothing
            End If
            stopListening = True
            serverSocket.Close()
            isListening = False
        End If
    End Sub

    ''' <summary>
    ''' Maps the color of a device message to a status and forwards it as a Device status.
    ''' </summary>
    Friend Sub DeviceStatusListener(message As String, color As Color)

        Dim newStatus As Status
        Select Case color
            Case Color.Black
                newStatus = Status.InProgress
            Case Color.Green
                newStatus = Status.Successful
            Case Color.Red
                newStatus = Status.Failure
            Case Else
                newStatus = Status.Unknown
        End Select
        SendStatus(StatusType.Device, newStatus, message)
    End Sub

    Friend Sub TransactionStatusListener(message As String, color As Color)
        Dim newStatus As Status
        Select Case color
            Case Color.Black
                newStatus = Status.InProgress
            Case Color.Green
                ' Green and Red messages produce no transaction status; only in-progress and
                ' unknown ones are forwarded.
                Return
            Case Color.Red
                Return
            Case Else
                newStatus = Status.Unknown
        End Select
        SendStatus(StatusType.Transaction, newStatus, message)
    End Sub

    Public Sub SendStatus(type As StatusType, status As Status, Optional message As String = Nothing)
        ' When disabled, this overload returns without setting any wait event.
        If Not EnableStatusUpdate Then
            Return
        End If
        SendStatusToClient(GetBbposStatus(type, status, message))
    End Sub

    Public Sub SendStatus(bbposStatusWithTxResponse As BbposStatus)
        If Not EnableStatusUpdate Then
            ' The dropped status already holds its id, and the next status waits on that id.
            GetWaitObjectFor(bbposStatusWithTxResponse.StatusId)?.Set()
            Return
        End If
        SendStatusToClient(bbposStatusWithTxResponse)
    End Sub


    Private Shared Function GetBbposStatus(type As StatusType, status As Status, message As String) As BbposStatus
        Dim statusObject = New BbposStatus With {.StatusType = type.ToString(), .Status = status.ToString(),
                                                           .Message = message}
        Return statusObject
    End Function

    ''' <summary>
    ''' Returns the event for statusId, creating it unset if it is absent. Ids of zero or less have
    ''' no event, so status 1 waits on nothing. SyncLock is re-entrant, so the helpers below may
    ''' call this while already holding the same lock.
    ''' </summary>
    Private Function GetWaitObjectFor(statusId As Integer) As ManualResetEvent
        SyncLock waitEventDict
            If statusId <= 0 Then
                Return Nothing
            End If
            If waitEventDict.ContainsKey(statusId) Then
                Dim evt As ManualResetEvent = Nothing
                If waitEventDict.TryGetValue(statusId, evt) Then
                    Return evt
                Else
                    Return Nothing
                End If
            Else
                Dim evt = New ManualResetEvent(False)
                evt.Reset()
                waitEventDict.Add(statusId, evt)
                Return evt
            End If
        End SyncLock


    End Function

    ''' <summary>
    ''' Walks down from statusId, setting and removing each event until the first id with no entry.
    ''' With entries 3, 4 and 5 and statusId 5, it removes 5, 4 and 3, stops at 2 and returns True.
    ''' False means it ran past 1.
    ''' </summary>
    Private Function RemoveWaitObjectFor(statusId As Integer) As Boolean
        SyncLock waitEventDict
            For i = statusId To 1 Step -1
                If waitEventDict.ContainsKey(i) Then
                    Dim waitObject = GetWaitObjectFor(i)
                    If Not waitObject Is Nothing Then
                        waitObject.Set()

                    End If
                    waitEventDict.Remove(i)
                Else
                    Return True
                End If
            Next

            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets, without removing, each contiguous event from BbposStatus.LastKnownStatusId downward.
    ''' At the first gap it zeroes that counter and returns True. It is used when the client is gone
    ''' or the socket failed, so that no sender stays blocked.
    ''' </summary>
    Private Function ResetAllWaitObjects() As Boolean
        SyncLock waitEventDict
            For i = BbposStatus.LastKnownStatusId To 1 Step -1
                If waitEventDict.ContainsKey(i) Then
                    Dim waitObject = GetWaitObjectFor(i)
                    If Not waitObject Is Nothing Then
                        waitObject.Set()
                    End If
                Else
                    BbposStatus.LastKnownStatusId = 0
                    Return True
                End If
            Next

            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Blocks the calling thread until status N-1 is acknowledged or timed out, clears N-1 and any
    ''' contiguous older entries, then sends N. For example, status 7 waits on event 6, which an
    ''' acknowledgement carrying StatusId 6 sets.
    ''' </summary>
    Private Sub SendStatusToClient(statusResponse As BbposStatus)
        Logger.Log("Response Object: Waiting  " & statusResponse.StatusId, "SendStatusToClient")
        Dim waitObject = GetWaitObjectFor(statusResponse.StatusId - 1)
        If Not waitObject Is Nothing Then
            waitObject.WaitOne()
        End If

        RemoveWaitObjectFor(statusResponse.StatusId - 1)
        Logger.Log("Response Object: Waiting Completed " & statusResponse.StatusId, "SendStatusToClient")

        SendMessageToClient(statusResponse)
    End Sub

    Private Sub SendMessageToClient(statusResponse As BbposStatus)
        Dim str = JsonConvert.SerializeObject(statusResponse)
        Logger.Log($"Message: {str}", "SendMessageToClient")
        If activeClientSocket IsNot Nothing AndAlso activeClientSocket.Connected Then
            Dim sendBuffer = Encoding.ASCII.GetBytes(str)
            Dim sendCallBack As AsyncCallback = New AsyncCallback(AddressOf Me.SendCallback)
            Logger.Log("SendMessageToClient in server socket " & statusResponse.StatusId, "SendMessageToClient")
            Try
                ' Resetting this status's own event makes status N+1 wait. The timer thread
                ' releases it after messageAckTimeout even if no acknowledgement arrives.
                Dim waitObject = GetWaitObjectFor(statusResponse.StatusId)
                If waitObject IsNot Nothing Then
                    waitObject.Reset()
                    Dim t = New Thread(AddressOf ResetWaitingForAck)
                    Logger.Log("SendMessageToClient- timeout started -  " & statusResponse.StatusId, "SendMessageToClient")
                    t.Start(statusResponse.StatusId)
                End If
                ' Encoding.ASCII turns non-ASCII characters in the JSON into question marks.
                activeClientSocket.BeginSend(sendBuffer, 0, sendBuffer.Length, SocketFlags.None, sendCallBack, activeClientSocket)

            Catch exp As Exception
                Logger.LogException_LogOnly(exp, "SendMessageToClient")
            End Try

        Else
            Logger.Log("Active server is null", "SendMessageToClient")
            ' With no connected client, nothing can acknowledge, so this status and all waiters are
            ' released to keep later senders from blocking.
            GetWaitObjectFor(statusResponse.StatusId)?.Set()
            ResetAllWaitObjects()
        End If

    End Sub

    Private Sub ResetWaitingForAck(parameters As Object)
        ' The id arrives boxed through Thread.Start and is parsed back from its text.
        Dim statusId As Integer = Integer.Parse(parameters.ToString())
        Logger.Log("ResetTimeout for " & statusId, "ResetWaitingForAck")
        Threading.Thread.Sleep(messageAckTimeout)
        Logger.Log("Timeout Reached for " & statusId, "ResetWaitingForAck")
        ' If the next send already removed this entry, GetWaitObjectFor recreates it and it is set
        ' here, so the else branch is reached only for ids of zero or less.
        Dim evt = GetWaitObjectFor(statusId)
        If evt IsNot Nothing Then
            Logger.Log("Timeout - Wait object exist -" & statusId, "ResetWaitingForAck")
            evt.Set()
        Else
            Logger.Log("Timeout - Wait object does not exist -" & statusId, "ResetWaitingForAck")
        End If
    End Sub

    ''' <summary>
    ''' Completes the send, then posts one receive of up to 256 bytes to read the client's
    ''' acknowledgement.
    ''' </summary>
    Private Sub SendCallback(ar As IAsyncResult)

        Dim client = CType(ar.AsyncState, Socket)
        If Not client Is Nothing Then
            Try
                Logger.Log("SendCallback in server socket ", "SendCallback")
                Dim bytesSend = client.EndSend(ar) 'will throw an error incase of socket error
                Dim state = New StateObject
                state.workSocket = client
                Dim receiveCallBack As New AsyncCallback(AddressOf Me.ReceiveCallback)
                client.BeginReceive(state.buffer, 0, 256, SocketFlags.None, receiveCallBack, state)
                Logger.Log("SendCallback Success in server socket ", "SendCallback")
            Catch ex As SocketException
                Logger.Log("SendCallback Exception " & ex.Message, "SendCallback")
            Catch ex As ObjectDisposedException
                Logger.Log("SendCallback Exception " & ex.Message, "SendCallback")
            Catch ex As NullReferenceException
                Logger.Log("SendCallback Exception " & ex.Message, "SendCallback")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Expects a JSON acknowledgement with a StatusId field and sets that id's event, which lets
    ''' the next status go. An id not yet registered gets its event created and set at once. Zero
    ''' bytes means the client closed the connection, and nothing is set.
    ''' </summary>
    Private Sub ReceiveCallback(ar As IAsyncResult)
        Logger.Log("In ReceiveCallback", "ReceiveCallback")
        Dim state = CType(ar.AsyncState, StateObject)
        If Not state Is Nothing Then
            Try
                Dim index = state.workSocket.EndReceive(ar) 'will throw exception in socket error
                If index > 0 Then
                    Dim message = Encoding.ASCII.GetString(state.buffer, 0, index)
                    Logger.Log("Received Data from client : " & message, "ReceiveCallback")
                    Dim ack = JsonConvert.DeserializeObject(Of AcknowldgementMessaqge)(message)
                    Dim waitObject = GetWaitObjectFor(ack.StautsIdNumber)
                    If waitObject IsNot Nothing Then
                        waitObject.Set()
                    End If
                End If
            Catch socketException As SocketException
                Logger.Log("Exception occured" & socketException.Message, "ReceiveCallback")
                ' A broken connection releases every waiter, since no acknowledgement can arrive.
                ResetAllWaitObjects()
            Catch ex As Exception
                Logger.Log("Exception occured" & ex.Message, "ReceiveCallback")
            End Try

        End If
    End Sub

    Private Class AcknowldgementMessaqge
        Public StatusId As String

        ''' <summary>
        ''' An unparseable id yields -1, for which GetWaitObjectFor returns no event, so the
        ''' acknowledgement is ignored.
        ''' </summary>
        Public ReadOnly Property StautsIdNumber As Integer
            Get
                Try
                    Return Integer.Parse(StatusId)
                Catch ex As Exception
                    Logger.Log(ex.Message, "StautsIdNumber")
                End Try
                Return -1
            End Get
        End Property
    End Class
End Class
End Namespace
