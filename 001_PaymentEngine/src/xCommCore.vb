Imports System.Net
Imports System.Net.NetworkInformation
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

    ''' <summary>
    ''' The settings the link was made for (the cache hands a shared link the latest caller's).
    ''' </summary>
    Protected Friend ReadOnly Property CommSettings As PaymentEngineSettings
        Get
            Return MyCommSettings
        End Get
    End Property

    ''' <summary>
    ''' The device's network address and port. With no IP address set, the address is looked up
    ''' in the ARP table from the device's MAC address.
    ''' </summary>
    Protected Friend Function DeviceEndPoint() As IPEndPoint
        Dim address As IPAddress
        If CommSettings.Device_IP_Address.IsNullOrWhiteSpace Then
            address = ArpLookup.GetIpAddress(PhysicalAddress.Parse(CommSettings.Device_MacAddress))
        Else
            address = IPAddress.Parse(CommSettings.Device_IP_Address.Trim)
        End If
        Return New IPEndPoint(address, NzInt(CommSettings.Device_IP_Port, 0))
    End Function

    ''' <summary>
    ''' Returns what the device has sent since the last read, waiting at most Timeout ms where the
    ''' link reads by blocking. Nothing arrived gives an empty array or a TimeoutException.
    ''' </summary>
    Protected Friend MustOverride Function ReadAvailable(Timeout As Integer) As Byte()

    ''' <summary>
    ''' Reads the device's reply for up to Timeout ms (when 0, the device timeout of the settings, as
    ''' a reply may wait on the customer). Without STX_ETX the first bytes to arrive are the reply.
    ''' With it, the reply is the first frame from STX through ETX and the LRC that checks,
    ''' returned without them and answered with ACK; a frame that does not check is not taken, so
    ''' the read goes on until the time is up.
    ''' </summary>
    Protected Friend Function ReadReply(Timeout As Integer) As Byte()
        Try
            Logger.Log("Enter", NameOf(ReadReply))
            If Timeout <= 0 Then Timeout = If(CommSettings.Device_Timeout > 0, CommSettings.Device_Timeout, MyReadTimeout)

            Dim data = ReadUntil(AddressOf IsReplyComplete, Timeout)
            If MySTX_ETX = False Then Return data
            Write(&H6, True) 'ACK
            Return RemoveSTX_ETX_LRC(FirstFrame(data))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ReadReply))
        Finally
            Logger.Log("Exit", NameOf(ReadReply))
        End Try
    End Function

    ''' <summary>
    ''' Sends Message, then reads until IsComplete accepts what has arrived (it is given the link
    ''' and the bytes so far), for up to OverrideTimeout ms (the read timeout when 0). The bytes come
    ''' back as read, framing included.
    ''' </summary>
    Public Function SendV2(Message() As Byte, IsComplete As Func(Of IComm, Byte(), Boolean), Optional OverrideTimeout As Integer = 0) As Byte() Implements IComm.SendV2
        Try
            Logger.Log("Enter", NameOf(SendV2))
            Send(Message)
            Return ReadUntil(Function(data) IsComplete(Me, data), If(OverrideTimeout > 0, OverrideTimeout, MyReadTimeout))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(SendV2))
        Finally
            Logger.Log("Exit", NameOf(SendV2))
        End Try
    End Function

    ''' <summary>
    ''' Without framing any bytes make a reply; with framing a frame whose LRC checks must have
    ''' arrived.
    ''' </summary>
    Private Function IsReplyComplete(data As Byte()) As Boolean
        If MySTX_ETX = False Then Return data.Length <> 0
        Return IsSTX_ETX_LRC(FirstFrame(data))
    End Function

    ''' <summary>
    ''' The first frame in data, from STX through an ETX and the LRC after it. A reply may carry
    ''' binary data with ETX bytes inside, so the frame ends at an ETX whose LRC checks: the one
    ''' that ends what has arrived when it checks, else the first that does. A frame that never
    ''' checks (a damaged one the device sends again) is passed over for the next STX. When none
    ''' checks, what comes back does not check either.
    ''' </summary>
    Private Shared Function FirstFrame(data As Byte()) As Byte()
        Dim frame As Byte() = {}
        Dim nStart = Array.IndexOf(data, CByte(&H2))
        While nStart >= 0
            Dim firstChecked As Byte() = Nothing
            Dim nEnd = Array.IndexOf(data, CByte(&H3), nStart + 1)
            While nEnd >= 0 AndAlso nEnd < data.Length - 1
                frame = data.Skip(nStart).Take(nEnd - nStart + 2).ToArray
                If IsSTX_ETX_LRC(frame) Then
                    If nEnd = data.Length - 2 Then Return frame
                    If firstChecked Is Nothing Then firstChecked = frame
                End If
                nEnd = Array.IndexOf(data, CByte(&H3), nEnd + 1)
            End While
            If firstChecked IsNot Nothing Then Return firstChecked
            nStart = Array.IndexOf(data, CByte(&H2), nStart + 1)
        End While
        Return frame
    End Function

    ''' <summary>
    ''' Gathers what the device sends until IsComplete accepts it. Passing Timeout ms with that not
    ''' done throws a TimeoutException.
    ''' </summary>
    Private Function ReadUntil(IsComplete As Func(Of Byte(), Boolean), Timeout As Integer) As Byte()
        Dim data As Byte() = {}
        Dim dtExpire = NowLambda.AddMilliseconds(Timeout)
        Do
            VerifyThread()
            Dim remaining = CInt((dtExpire - NowLambda).TotalMilliseconds)
            If remaining <= 0 Then Throw New TimeoutException($"Operation timed out (G{Timeout})")

            data = data.Concat(ReadAvailable(remaining)).ToArray
            If IsComplete(data) Then Return data
            Thread.Sleep(1)
        Loop
    End Function

End Class
End Namespace
