' Carries a payment device's messages over a TCP socket by overriding members of the xComm base
' class. Initialize creates the socket and Open connects it, rebuilding it first when it was
' connected once and has since dropped. WriteData can put a two-byte length header in front of
' each message. Receive, which ReadByte and ReadOffset both go through, polls the socket every 100
' ms until enough bytes arrive, the socket goes quiet, or the receive timeout passes, and then
' strips that header. MySocket, MyEndPoint and MySocketDidConnect are shared by these methods, and
' Close resets them so the next Open starts over.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports ralroRex


Namespace PaymentEngine.xIP
    Friend Class IP
        Inherits xComm
        Private MySocket As Socket
        Private MyEndPoint As IPEndPoint
        ''' <summary>
        ''' When set, WriteData adds a two-byte big-endian length header to every outgoing message,
        ''' and Receive drops two leading bytes from what it reads.
        ''' </summary>
        Private MyPrefixLength_2Bytes As Boolean

        ''' <summary>
        ''' Set after a successful Connect and cleared by Close. Open uses it to tell a socket that
        ''' dropped from one that was never connected, because a socket that was connected once is
        ''' closed and rebuilt rather than connected again.
        ''' </summary>
        Private MySocketDidConnect As Boolean


        Public Sub New(ByVal Settings As PaymentEngineSettings, STX_ETX As Boolean, ACK_EOT As Boolean, PrefixLength_2Bytes As Boolean, CancelCommand As Byte())
            ' Initialize later copies the base's MyReadTimeout and MyWriteTimeout onto each new
            ' socket.
            MyBase.New(Settings, 4000, 4000, STX_ETX, ACK_EOT, 15, CancelCommand)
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

        Protected Friend Overrides Sub Open()
            Try
                Logger.Log("Enter", "Open")

                ' Both Close and a fresh instance leave MySocket Nothing, so the socket is built
                ' on demand here.
                If MySocket Is Nothing Then
                    Logger.Log("New", "Open")

                    Initialize()
                End If

                If MySocket.Connected = False Then
                    ' A socket that was connected and has dropped is shut down and replaced before
                    ' the new Connect. A socket that Initialize has just built skips this step.
                    If MySocketDidConnect Then
                        Logger.Log("Socket was connected in the past", "Open")

                        Close()
                        Initialize()
                    End If

                    Logger.Log("Connect", "Open")

                    ' A failed Connect is logged and rethrown, and MySocketDidConnect keeps its
                    ' old value.
                    MySocket.Connect(MyEndPoint)
                    MySocketDidConnect = True
                End If
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Open")
            Finally
                Logger.Log("Exit", "Open")
            End Try

        End Sub

        Protected Friend Overrides Sub DiscardInBuffer()
            'No Implementation
        End Sub

        Protected Friend Overrides Sub SetReadTimeout(ReadTimeout As Integer)
            Try
                Logger.Log("Enter", "SetReadTimeout")

                ' Receive reads ReceiveTimeout to set its own deadline, so a new value applies
                ' from the next Receive call.
                MySocket.ReceiveTimeout = ReadTimeout
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "SetReadTimeout")
            Finally
                Logger.Log("Exit", "SetReadTimeout")
            End Try

        End Sub

        Protected Friend Overrides Sub SetWriteTimeout(WriteTimeout As Integer)
            'No Implementation
        End Sub

        Protected Friend Overrides Function ReadByte() As Integer
            Try
                Logger.Log("Enter", "ReadByte")

                ' With the prefix on, one ReadByte takes three bytes from the socket: two header
                ' bytes, which Receive drops, and the data byte.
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
                ' Returns the socket's configured receive buffer size. ReadOffset passes it to
                ' Receive as the most it will wait for, and Receive's quiet-socket exit can end
                ' the read sooner.
                Return MySocket.ReceiveBufferSize()
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "BytesToRead")
            End Try

        End Function

        Protected Friend Overrides Function ReadOffset(ByRef Data As Byte()) As Integer
            Try
                Logger.Log("Enter", "ReadOffset")

                Dim MyBuffer As Byte() = Receive(BytesToRead())

                ' Grows Data by the received count and copies the new bytes onto its end, so
                ' repeated calls append to what the caller already holds. ByRef lets the caller
                ' see the resized array.
                ReDim Preserve Data(Data.Length + MyBuffer.Length - 1)

                Buffer.BlockCopy(MyBuffer, 0, Data, Data.Length - MyBuffer.Length, MyBuffer.Length)

                Return MyBuffer.Length
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "ReadOffset")
            Finally
                Logger.Log("Exit", "ReadOffset")
            End Try

        End Function

        Protected Friend Overrides Sub WriteData(Data() As Byte, Token As Threading.CancellationToken)
            Try
                Logger.Log("Enter", "WriteData")

                If MyPrefixLength_2Bytes Then
                    Dim MyBufferLength As Integer = Data.Length

                    ' ReDim Preserve gives the local parameter a new, longer array, so the
                    ' caller's array stays as it was. The overlapping BlockCopy then shifts the
                    ' payload two places to the right.
                    ReDim Preserve Data(MyBufferLength + 2 - 1)

                    Buffer.BlockCopy(Data, 0, Data, 2, MyBufferLength)

                    ' High byte comes first, then low byte. A 300-byte payload gets the header 1,
                    ' 44 (1 × 256 + 44). The header holds lengths up to 65535.
                    Data(0) = MyBufferLength \ 256
                    Data(1) = MyBufferLength Mod 256
                End If

                ' Cancellation is checked before the device wait and the send, so a cancelled
                ' token sends nothing.
                solvodexCore.xThrowIfCancellationRequested(Token)
                Sleep(DeviceWait())

                MySocket.Send(Data)
            Catch ex As Exception
                Logger.LogException(ex, "WriteData")

                Throw
            Finally
                Logger.Log("Exit", "WriteData")
            End Try

        End Sub

        Protected Friend Function Receive(Size As Integer) As Byte()
            Try
                Dim MyPrefixLength As Integer

                If MyPrefixLength_2Bytes Then
                    MyPrefixLength = 2
                End If

                ' The deadline covers the whole call, not each chunk. Chunks that arrive after it
                ' has passed do not extend it.
                Dim MyExpire As Date = NowLambda().AddMilliseconds(MySocket.ReceiveTimeout)
                ' Sized for the payload plus the header bytes, which are stripped at the end.
                Dim MyBuffer As Byte() = New Byte(Size + MyPrefixLength - 1) {}

                Sleep(DeviceWait())

                Dim MyTries As Integer
                Dim MySegment As Integer = 0
                Dim myBytesRead As Integer = 0

                Do
                    If MySocket Is Nothing Then Throw New Exception("Uninitialized Connection")

                    VerifyThread()
                    ' Nothing is read until bytes are pending, so the receive below returns at
                    ' once rather than blocking.
                    If MySocket?.Available > 0 Then
                        VerifyThread()

                        ' Non-blocking mode makes Receive return only what is already buffered.
                        ' Blocking is restored right after because Connect, Send and Shutdown also
                        ' run on this socket.
                        MySocket.Blocking = False

                        Dim MySegmentBuffer As Byte()

                        ' For a single byte, only the bytes still missing from 1 plus prefix are
                        ' taken and any further bytes stay in the socket for the next read.
                        ' Otherwise everything pending is taken.
                        If Size = 1 Then
                            MySegmentBuffer = New Byte(Size + MyPrefixLength - myBytesRead - 1) {}
                        Else
                            MySegmentBuffer = New Byte(MySocket.Available - 1) {}
                        End If

                        MySegment = MySocket.Receive(MySegmentBuffer)

                        MySocket.Blocking = True

                        Logger.Log("Received: " & MySegment & IIfNotZero("-", MyPrefixLength, ""), "Receive")

                        Buffer.BlockCopy(MySegmentBuffer, 0, MyBuffer, myBytesRead, MySegment)

                        myBytesRead += MySegment

                        ' myBytesRead still counts the prefix bytes, so it is compared with Size
                        ' plus the prefix.
                        If myBytesRead >= Size + MyPrefixLength Then 'Done
                            Exit Do
                        End If
                    End If

                    If NowLambda() > MyExpire Then
                        Throw New TimeoutException(F("Operation timed out (T{0})", MySocket.ReceiveTimeout))
                    End If

                    MyTries += 1
                    ' With the 100 ms sleep below, a progress line is logged about every two
                    ' seconds of waiting, numbered 1, 2, 3 and so on.
                    If MyTries Mod 20 = 0 Then
                        Logger.Log($"Waiting... ({MyTries / 20#})", "Receive")
                    End If

                    Sleep(100)

                    ' Ends early once the socket goes quiet after at least one data byte beyond
                    ' the header, so a large Size acts as an upper bound. With a 2-byte prefix and
                    ' 6 bytes read, a quiet socket ends the call with 4 data bytes.
                    If MySocket?.Available = 0 AndAlso myBytesRead > MyPrefixLength Then
                        Exit Do
                    End If
                Loop

                MySegment = myBytesRead

                Logger.Log("Total Bytes Received: " & MySegment & IIfNotZero("-", MyPrefixLength, ""), "Receive")

                ' These two checks reject a call that ended with no payload: either nothing at
                ' all, or only the header.
                If MySegment = 0 Then
                    Throw New Exception("Receive Failed")
                End If

                If MySegment = 0 + MyPrefixLength Then
                    Throw New Exception("Receive Failed (Prefix)")
                End If

                ' Drops the header. With prefix 2 and 7 bytes read, MyData gets bytes 2 to 6, five
                ' in all.
                Dim MyData As Byte() = New Byte(MySegment - MyPrefixLength - 1) {}

                Buffer.BlockCopy(MyBuffer, MyPrefixLength, MyData, 0, MySegment - MyPrefixLength)

                Return MyData
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Receive")
            End Try

        End Function

        Protected Friend Overrides Sub Close()
            Try
                Logger.Log("Enter", "Close")

                If MySocket IsNot Nothing Then
                    ' Shutdown is tried only on a connected socket. Its failure is logged but not
                    ' rethrown, so Close still runs and the fields are still cleared.
                    If MySocket.Connected Then
                        Try
                            Logger.Log("Shutdown", "Close")

                            Sleep(DeviceWait())

                            MySocket.Shutdown(SocketShutdown.Both)
                        Catch ex As Exception
                            Logger.LogException_LogOnly(ex, "Close")
                        End Try
                    End If

                    Try
                        Logger.Log("Close", "Close")

                        Sleep(DeviceWait())

                        MySocket.Close()
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "Close")
                    End Try
                End If

                Logger.Log("Nothing", "Close")

                ' Clearing both fields lets the next Open build a new socket through Initialize
                ' without taking the reconnect path.
                MySocket = Nothing
                MySocketDidConnect = False
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "Close")
            Finally
                Logger.Log("Exit", "Close")
            End Try

        End Sub

    End Class

End Namespace
