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

    Public Sub New(responder As Func(Of Byte(), Byte()))
        Me.responder = responder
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
                Do
                    Dim count = stream.Read(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit Do
                    Dim block = buffer.Take(count).ToArray()
                    SyncLock Received
                        Received.Add(block)
                    End SyncLock
                    Dim reply = responder(block)
                    If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                Loop
            Catch ex As IO.IOException
                ' The program closed the link.
            End Try
        End Using
    End Sub

    ''' <summary>Everything received so far, as text.</summary>
    Public Function ReceivedText() As String
        SyncLock Received
            Return String.Concat(Received.Select(Function(b) Text.Encoding.ASCII.GetString(b)))
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
