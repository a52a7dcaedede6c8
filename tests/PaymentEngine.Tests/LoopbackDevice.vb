Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A payment device's peer on a loopback port, run by a test: it records each block of bytes the
''' program sends and answers it with what the test's responder returns (Nothing sends nothing).
''' </summary>
Public Class LoopbackDevice
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Received As New List(Of Byte())
    Private ReadOnly listener As TcpListener
    Private ReadOnly responder As Func(Of Byte(), Byte())
    Private ReadOnly greeting As String
    ''' <summary>When set, each reply goes out as its first this many bytes and, a moment later, the rest.</summary>
    Public SplitAfter As Integer

    ''' <param name="greeting">What the peer says first on each link, as a mail server does.</param>
    Public Sub New(responder As Func(Of Byte(), Byte()), Optional greeting As String = Nothing)
        Me.responder = responder
        Me.greeting = greeting
        listener = New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim thread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim client = listener.AcceptTcpClient()
                Dim reader As New Threading.Thread(Sub() Answer(client)) With {.IsBackground = True}
                reader.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Answer(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim buffer(8191) As Byte
            Try
                If greeting IsNot Nothing Then stream.Write(Text.Encoding.ASCII.GetBytes(greeting), 0, greeting.Length)
                Do
                    Dim count = stream.Read(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit Do
                    Dim block = buffer.Take(count).ToArray()
                    SyncLock Received
                        Received.Add(block)
                    End SyncLock
                    Dim reply = responder(block)
                    If reply IsNot Nothing AndAlso SplitAfter > 0 AndAlso reply.Length > SplitAfter Then
                        stream.Write(reply, 0, SplitAfter)
                        Threading.Thread.Sleep(200)
                        stream.Write(reply, SplitAfter, reply.Length - SplitAfter)
                    ElseIf reply IsNot Nothing Then
                        stream.Write(reply, 0, reply.Length)
                    End If
                Loop
            Catch ex As IO.IOException
                ' The program closed the link.
            End Try
        End Using
    End Sub

    ''' <summary>A loopback port that nothing listens on (free when asked).</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>Everything received so far, as text.</summary>
    Public Function ReceivedText() As String
        SyncLock Received
            Return String.Concat(Received.Select(Function(b) Text.Encoding.ASCII.GetString(b)))
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

    ''' <summary>
    ''' A terminal that takes STX/ETX/LRC frames: each message is kept in sent (when given) and
    ''' acknowledged, then answered with the frame of what answer gives (nothing more when it gives
    ''' Nothing). The program's own ACKs get no answer.
    ''' </summary>
    Public Shared Function Framed(answer As Func(Of String, String), Optional sent As List(Of String) = Nothing) As LoopbackDevice
        Return New LoopbackDevice(
            Function(block)
                If block.Length = 1 Then Return Nothing
                Dim message = Text.Encoding.ASCII.GetString(block, 1, block.Length - 3)
                If sent IsNot Nothing Then
                    SyncLock sent
                        sent.Add(message)
                    End SyncLock
                End If
                Dim reply = answer(message)
                Return If(reply Is Nothing, {CByte(6)}, {CByte(6)}.Concat(Frame(reply)).ToArray)
            End Function)
    End Function

    ''' <summary>STX, the message, ETX, then the LRC: the Xor of the message and ETX.</summary>
    Public Shared Function Frame(message As String) As Byte()
        Dim body = Text.Encoding.ASCII.GetBytes(message).Concat({CByte(3)}).ToArray
        Return {CByte(2)}.Concat(body).Concat({body.Aggregate(CByte(0), Function(lrc, b) lrc Xor b)}).ToArray
    End Function

    ''' <summary>
    ''' The program keeps one device link per COM port and address for the whole run (modDevice's
    ''' cache); dropping them all before and after a test keeps a driver from inheriting another
    ''' test's link to 127.0.0.1.
    ''' </summary>
    Public Shared Sub ForgetDeviceLinks()
        Dim cache = GetType(PaymentEngine.BaseRequest).Assembly.GetType("PaymentEngine.modDevice").GetField("MyPinPad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim links = DirectCast(cache.GetValue(Nothing), Concurrent.ConcurrentDictionary(Of String, PaymentEngine.IComm))
        For Each link In links.Values
            TryCast(link, PaymentEngine.xComm_Core)?.Close()
        Next
        links.Clear()
    End Sub

    ''' <summary>Settings files that are neither read nor written.</summary>
    Public Class NoSettingsFile
        Implements PaymentEngine.modPaymentEngine.ISettingsXml

        Public Shared Function Factory(fileName As String) As PaymentEngine.modPaymentEngine.ISettingsXml
            Return New NoSettingsFile
        End Function
        Public Sub Create(settings As Object) Implements PaymentEngine.modPaymentEngine.ISettingsXml.Create
        End Sub
        Public Sub Load(settings As Object) Implements PaymentEngine.modPaymentEngine.ISettingsXml.Load
        End Sub
        Public Sub Save(settings As Object) Implements PaymentEngine.modPaymentEngine.ISettingsXml.Save
        End Sub
    End Class
End Class
