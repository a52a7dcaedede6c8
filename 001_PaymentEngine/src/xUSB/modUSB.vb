' Wraps a native USB library in a port class that sends framed messages and collects framed
' replies. Write and Read copy byte arrays into and out of unmanaged buffers for the P/Invoke
' calls. Send opens the port when needed, clears any pending input, writes the framed message and
' polls for a one-byte ACK. GetData calls Send, then polls until a valid frame arrives,
' acknowledges it and returns its payload. IsOpen is the only state kept between calls.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ralroRex
Imports ralroRex.modLogger
Imports PaymentEngine.modPaymentEngine

Namespace PaymentEngine.xUSB
Public Module modUSB
    ''' <summary>
    ''' OpenPort and ClosePort treat a return of 0 as success. Send compares the result of WriteUSB
    ''' with the number of bytes it sent, and Read uses the result of ReadUSB as the number of bytes
    ''' placed in the buffer.
    ''' </summary>
    <DllImport("USBWrapperC.dll", CallingConvention:=CallingConvention.Cdecl)> Public Function OpenUSB() As UInt32
    End Function

    <DllImport("USBWrapperC.dll", CallingConvention:=CallingConvention.Cdecl)> Public Function CloseUSB() As UInt32
    End Function

    <DllImport("USBWrapperC.dll", CallingConvention:=CallingConvention.Cdecl)> Public Function WriteUSB(ByVal dwLen As UInt32, ByVal baWrite As IntPtr) As UInt32
    End Function

    <DllImport("USBWrapperC.dll", CallingConvention:=CallingConvention.Cdecl)> Public Function ReadUSB(ByVal dwMaxLen As UInt32, ByVal baRead As IntPtr) As UInt32
    End Function


    Friend Class xUSBPort
        ''' <summary>
        ''' Set only after OpenUSB returns 0. ClosePort clears it even when CloseUSB fails, so the
        ''' next OpenPort tries a fresh open.
        ''' </summary>
        Private IsOpen As Boolean = False
        Private Const RECEIVE_BUFFER_SIZE As UInt32 = 4096
        ''' <summary>
        ''' Both timeouts are in milliseconds. The ACK wait is fixed at 5000, and the reply wait
        ''' comes from the constructor's Timeout.
        ''' </summary>
        Private MyTimeout_ACK As Integer = 5000
        Private MyTimeout_Response As Integer

        Public Sub New(ByVal Settings As PaymentEngineSettings, ByVal Timeout As Integer)
            MyTimeout_Response = Timeout
        End Sub

        Private Sub OpenPort()
            Try
                Logger.Log("Enter")
                If IsOpen Then Exit Sub

                Dim n As UInt32 = OpenUSB()
                If n = 0 Then : IsOpen = True
                Else : Throw New Exception("Open Error: " & n)
                End If
            Catch ex As Exception : Throw Logger.LogException_LogOnly(ex)
            Finally : Logger.Log("Exit")
            End Try
        End Sub

        Private Sub ClosePort()
            Try
                Logger.Log("Enter")
                If Not IsOpen Then Exit Sub

                Dim n As UInt32 = CloseUSB()
                If n <> 0 Then : Throw New Exception("Close Error: " & n)
                End If
            Catch ex As Exception : Throw Logger.LogException_LogOnly(ex)
            Finally : IsOpen = False : Logger.Log("Exit")
            End Try
        End Sub

        Public Function Write(ByVal Message() As Byte) As UInt32
            Dim dwLen As UInt32 = 0

            ' Marshal.SizeOf of a Byte is 1, so the buffer holds Message.Length bytes. Message
            ' must have at least one element, because Message(0) is read to size the buffer.
            Dim baWrite As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Message(0)) * Message.Length)
            Try
                Marshal.Copy(Message, 0, baWrite, Message.Length)
                dwLen = WriteUSB(Message.Length, baWrite)
            Finally
                Marshal.FreeHGlobal(baWrite)
            End Try

            Return dwLen
        End Function

        Public Function Read() As Byte()
            Dim PtrRead As IntPtr = Marshal.AllocHGlobal(CInt(RECEIVE_BUFFER_SIZE))

            Dim Info() As Byte = New Byte() {}
            Try
                ' The count from ReadUSB sizes the array. A count of 5 gives upper bound 4, which
                ' is five elements; a count of 0 gives upper bound -1, which is an empty array. A
                ' failure also yields an empty array, so callers see it the same as no data.
                ReDim Info(ReadUSB(RECEIVE_BUFFER_SIZE, PtrRead) - 1)
                Marshal.Copy(PtrRead, Info, 0, Info.Length)
            Catch
                ReDim Info(0 - 1)
            Finally
                Marshal.FreeHGlobal(PtrRead)
            End Try

            Return Info
        End Function


        Public Sub Send(ByVal Message() As Byte, Optional ByVal ResetPort As Boolean = False)
            Try
                Logger.Log("Enter")
                ' With ResetPort the port is closed and reopened. Otherwise OpenPort returns at
                ' once if the port is already open.
                If ResetPort Then ClosePort()
                OpenPort()

                'Add STX/ETX/LRC
                Dim Framed As Byte() = STX_ETX_LRC(Message)

                'Confirm no pending message
                Dim Discarding As Byte() = Read()
                If Discarding.Length > 0 Then Logger.Log("Discarded Bytes: " & Discarding.Length)

                'Send Message
                Logger.Log("Message: " & Framed.Length)
                Dim n As UInt32 = Write(Framed)
                If n <> Framed.Length Then
                    Throw New Exception("Send Error: " & n)
                End If

                'Wait for ACK
                Dim Timeout As Date = ralroRex.solvodexCore.NowLambda().AddMilliseconds(MyTimeout_ACK)
                ' Polls every 10 ms. An empty read keeps waiting and ACK ends Send. NAK is
                ' answered with EOT and then raised as an error; EOT, any other single byte or a
                ' read of more than one byte fails at once. The deadline exception is thrown
                ' outside the inner Try, so it reaches the outer handler instead of being
                ' swallowed.
                While True
                    Try
                        Dim Response As Byte() = Read()
                        Select Case Response.Length
                            Case 0
                            Case 1
                                Select Case Response(0)
                                    Case ralroRex.HexConstant.ACK : Exit Sub
                                    Case ralroRex.HexConstant.NAK : Write(New Byte() {ralroRex.HexConstant.EOT}) : Throw New Exception("Received NAK")
                                    Case ralroRex.HexConstant.EOT : Throw New Exception("Received EOT")
                                    Case Else : Throw New Exception("Received: " & Response(0))
                                End Select
                            Case Is > 1 : Throw New Exception("Invalid Response Length: " & Response.Length)
                        End Select
                    Catch ex As TimeoutException
                        Logger.LogException_LogOnly(ex)
                    Catch ex As Exception
                        Throw Logger.LogException_LogOnly(ex)
                    End Try
                    Thread.Sleep(10)
                    If ralroRex.solvodexCore.NowLambda() <= Timeout Then Continue While
                    Throw New TimeoutException("Operation timed out")
                End While
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Sub
        Public Function GetData(ByVal Message() As Byte) As Byte()
            Try
                Logger.Log("Enter")
                ' Because Send returns only after the ACK arrives, the response timer starts from
                ' that point.
                Call Send(Message)

                Dim Timeout As Date = ralroRex.solvodexCore.NowLambda().AddMilliseconds(MyTimeout_Response)
                While True
                    Try
                        Dim Response As Byte() = Read()
                        If Response.Length = 0 Then Exit Try
                        ' Each Read is checked on its own. A lone EOT means the device cancelled;
                        ' anything else gets a NAK and is raised as an error, with no retry.
                        If Not IsSTX_ETX_LRC(Response) Then
                            Select Case Response.Length
                                Case 1
                                    If Response(0) = ralroRex.HexConstant.EOT Then Throw New Exception("Operation cancelled")
                            End Select
                            Write(New Byte() {ralroRex.HexConstant.NAK})
                            Throw New Exception("Invalid Response: " & Response.Length)
                        End If
                        ' The ACK goes out before the frame is stripped, so the device is
                        ' acknowledged before the payload is handed back.
                        Write(New Byte() {ralroRex.HexConstant.ACK})
                        Return RemoveSTX_ETX_LRC(Response)
                    Catch ex As TimeoutException
                        Logger.LogException_LogOnly(ex)
                    Catch ex As Exception
                        Throw Logger.LogException_LogOnly(ex)
                    End Try
                    Thread.Sleep(1)
                    If ralroRex.solvodexCore.NowLambda() <= Timeout Then Continue While
                    Throw New TimeoutException("Operation timed out")
                End While
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Function
    End Class

End Module
End Namespace
