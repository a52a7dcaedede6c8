' Carries a payment device's messages over a TCP socket for the xComm_v2 base class, using reads
' that never wait. Receive returns an empty array when nothing is pending, and otherwise it takes
' what one non-blocking receive yields. Initialize and IOpen create and connect the socket, and
' IClose tears it down and clears the receive state. When length prefixes are on, MyPendingBytes
' carries the unread length of the current message from one Receive to the next, so only the first
' read of a message strips the two-byte header. Sends and receives both take MySocketLock, so the
' two never overlap on the socket.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports ralroRex

Namespace PaymentEngine.xIP
    Friend Class IP_v2
        Inherits xComm_v2

        Private MySocket As Socket
        Private MyEndPoint As IPEndPoint
        Private MyPrefixLength_2Bytes As Boolean

        ''' <summary>
        ''' True only while WriteData is sending. Receive yields for 1 ms when it sees this flag,
        ''' before it contends for the lock.
        ''' </summary>
        Private MyWriting As Boolean
        Private MySocketDidConnect As Boolean
        ''' <summary>
        ''' Data bytes of the current prefixed message that are still to come. Zero means the next
        ''' Receive expects a fresh header. IClose resets it.
        ''' </summary>
        Private MyPendingBytes As Integer
        Private ReadOnly MySocketLock As New Object

        Public Sub New(ByVal Settings As PaymentEngineSettings, STX_ETX As Boolean, ACK_EOT As Boolean, PrefixLength_2Bytes As Boolean, CancelCommand As Byte())
            MyBase.New(Settings, 2000, 2000, STX_ETX, ACK_EOT, 15, CancelCommand)
            MyPrefixLength_2Bytes = PrefixLength_2Bytes
        End Sub

        ''' <summary>
        ''' Builds a new socket for the device's address and port; Open connects it.
        ''' </summary>
        Protected Friend Overrides Sub Initialize()
            Try
                Logger.Log("Enter", "Initialize")

                MyEndPoint = DeviceEndPoint()
                MySocket = New Socket(MyEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp) With {
                    .ReceiveTimeout = MyReadTimeout,
                    .SendTimeout = MyWriteTimeout
                }
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Initialize")
            Finally
                Logger.Log("Exit", "Initialize")
            End Try

        End Sub

        Protected Friend Overrides Sub IOpen()
            Try
                If MySocket Is Nothing Then
                    Logger.Log("New", "IOpen")

                    Initialize()
                End If

                If MySocket.Connected = False Then
                    If MySocketDidConnect Then
                        Logger.Log("Socket was connected in the past", "IOpen")

                        ' IClose also clears MyPendingBytes, so a reconnected socket never
                        ' continues a partial message.
                        IClose()
                        Initialize()
                    End If

                    Logger.Log("Connect", "IOpen")

                    MySocket.Connect(MyEndPoint)
                    MySocketDidConnect = True
                End If
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "IOpen")
            End Try

        End Sub

        Protected Friend Overrides Function ReadByte() As Integer
            Try
                Logger.Log("Enter", "ReadByte")

                Dim MyBuffer As Byte() = Receive(1)

                If MyBuffer.Length <> 1 Then
                    Throw New Exception("Expected 1 Byte. Received: " & MyBuffer.Length)
                End If

                Return NzInt(MyBuffer(0), 0)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "ReadByte")
            Finally
                Logger.Log("Exit", "ReadByte")
            End Try

        End Function

        Protected Friend Overrides Function BytesToRead() As Integer
            Try
                Return MySocket.ReceiveBufferSize()
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "BytesToRead")
            End Try

        End Function

        Protected Friend Overrides Function Read() As Byte()
            Try
                ' Can return an empty array, since Receive does not wait for data.
                Return Receive(BytesToRead())
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Read")
            End Try

        End Function

        Protected Friend Overrides Sub WriteData(Data() As Byte, Token As Threading.CancellationToken)
            Try
                Logger.Log("Enter", "WriteData")

                If MyPrefixLength_2Bytes Then
                    Dim MyBufferLength As Integer = Data.Length

                    ReDim Preserve Data(MyBufferLength + 2 - 1)

                    Buffer.BlockCopy(Data, 0, Data, 2, MyBufferLength)

                    ' Big-endian length header. For example, 300 bytes become 1, 44.
                    Data(0) = MyBufferLength \ 256
                    Data(1) = MyBufferLength Mod 256
                End If

                solvodexCore.xThrowIfCancellationRequested(Token)

                MyWriting = True
                ' The lock keeps this Send from running while Receive has the socket switched to
                ' non-blocking mode.
                SyncLock MySocketLock
                    MySocket.Send(Data)
                End SyncLock
                MyWriting = False
            Catch ex As Exception
                MyWriting = False

                Throw Logger.LogException_LogOnly(ex, "WriteData")
            Finally
                Logger.Log("Exit", "WriteData")
            End Try

        End Sub

        Protected Friend Function Receive(Size As Integer) As Byte()
            Try
                Dim MyPrefixLength As Integer

                ' A header is expected only at the start of a message. While MyPendingBytes is
                ' above zero, the read continues the current message's body.
                If MyPrefixLength_2Bytes AndAlso MyPendingBytes = 0 Then
                    MyPrefixLength = 2
                End If

                If MySocket Is Nothing Then Throw New Exception("Uninitialized Connection")

                ' Returning empty here, rather than blocking, leaves the waiting and any timeout
                ' to the caller.
                If MySocket.Available = 0 Then
                    Return New Byte() {}
                End If

                ' When a message is being continued, the read is capped at the bytes still owed,
                ' so it stops at the message boundary: 3 pending with a larger Size gives a 3-byte
                ' buffer. Otherwise the buffer holds Size plus the header.
                Dim MyBuffer As Byte() = New Byte(If(MyPendingBytes > 0, Math.Min(Size, MyPendingBytes), Size) + MyPrefixLength - 1) {}

                If MyWriting Then
                    Sleep(1)
                End If

                Dim MyBytesRead As Integer
                SyncLock MySocketLock
                    MySocket.Blocking = False
                    ' Takes at most the buffer's length of whatever is already buffered. Bytes
                    ' beyond that stay for the next call.
                    MyBytesRead = MySocket.Receive(MyBuffer)
                    MySocket.Blocking = True
                End SyncLock

                Logger.Log("Received: " & MyBytesRead & IIfNotZero("-", MyPrefixLength, ""), "Receive")

                If MyBytesRead = 0 Then
                    Return New Byte() {}
                End If

                ' A read that starts a reply begins with its prefix. A prefix read on its own
                ' waits for its data in the next read, and an empty message throws. Example: 7
                ' bytes read give 5 data bytes. Later reads of the same reply carry no prefix.
                If MyBytesRead = 0 + MyPrefixLength Then
                    ' The header is read high byte first, so bytes 0, 10 give 10.
                    MyPendingBytes = MyBuffer(0) * 256 + MyBuffer(1)
                    If MyPendingBytes > 0 Then Return New Byte() {}
                    Throw New Exception("Receive Failed (Prefix)")
                End If

                If MyPrefixLength > 0 Then
                    ' From that example, a header of 10 leaves 10 - 5 = 5 pending. The next call
                    ' then reads with no header into a buffer of up to 5 bytes. Math.Max keeps the
                    ' count from going below zero when the read runs past the message.
                    MyPendingBytes = Math.Max(0, MyBuffer(0) * 256 + MyBuffer(1) - (MyBytesRead - MyPrefixLength))
                ElseIf MyPrefixLength_2Bytes Then
                    ' Continuation reads count down the bytes still owed. When the count reaches
                    ' zero, the next read starts with a header again.
                    MyPendingBytes -= MyBytesRead
                End If

                Dim MyData As Byte() = New Byte(MyBytesRead - MyPrefixLength - 1) {}

                Buffer.BlockCopy(MyBuffer, MyPrefixLength, MyData, 0, MyBytesRead - MyPrefixLength)

                Return MyData
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Receive")
            End Try

        End Function

        Protected Friend Overrides Sub IClose()
            Try
                Logger.Log("Enter", "IClose")

                If MySocket IsNot Nothing Then
                    If MySocket.Connected Then
                        Try
                            Logger.Log("Shutdown", "IClose")

                            MySocket.Shutdown(SocketShutdown.Both)
                        Catch ex As Exception
                            Logger.LogException_LogOnly(ex, "IClose")
                        End Try
                    End If

                    Try
                        Logger.Log("Close", "IClose")

                        MySocket.Close()
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "IClose")
                    End Try
                End If

                Logger.Log("Nothing", "IClose")

                MySocket = Nothing
                MySocketDidConnect = False
                MyPendingBytes = 0
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "IClose")
            Finally
                Logger.Log("Exit", "IClose")
            End Try

        End Sub

    End Class

End Namespace
