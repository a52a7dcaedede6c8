' Manages the link to a payment device. A module records in a small text file whether
' communication is active for a port and address, and a settings class loads and saves its fields
' through an XML file. An abstract class hierarchy frames, sends and reads device messages. Send
' adds STX/ETX/LRC framing when that option is on, writes the message and waits for an ACK,
' retrying up to three times and sending the cancel command on a timeout; GetData sends and then
' reads the reply. xComm drives the port directly through derived overrides. xComm_v2 passes
' writes to a background writer task and takes replies from a queue that a background reader task
' fills, and the two tasks share the MyActive flag.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.File
Imports ralroRex

Namespace PaymentEngine
Module xCommActive
#Region "Constants"
    ''' <summary>
    ''' Text written to the status file. IsCommActive compares the file text only against Inactive,
    ''' so any other content counts as active.
    ''' </summary>
    Private Const Active As String = "A"
    Private Const Inactive As String = "I"
#End Region

    '------------------------------------------------------------------------------------------------------------------------------------------------
    'MODIFY BELOW
    '------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Sub TryMarkAsActive(settings As PaymentEngineSettings)
        ' Failures are logged and swallowed, so marking never throws to the caller; a failed write
        ' leaves the previous status in the file.
        Try
            WriteAllText(Filename(settings), Active)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "TryMarkAsActive")
        End Try
    End Sub
    Friend Sub TryMarkAsInactive(settings As PaymentEngineSettings)
        Try
            WriteAllText(Filename(settings), Inactive)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "TryMarkAsInactive")
        End Try
    End Sub
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Both failure paths return True, so a status file that was never written, or one that cannot
    ''' be read, counts as active.
    ''' </summary>
    Friend Function IsCommActive(settings As PaymentEngineSettings) As Boolean
        Try
            Return ReadAllText(Filename(settings)).NotIn(Inactive)
        Catch ex As FileNotFoundException
            Logger.Log(ex.Message, NameOf(IsCommActive))
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "IsCommActive")
            Return True
        End Try
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning IDE0079 ' Remove unnecessary suppression
    ''' <summary>
    ''' The COM port and the IP address are joined with no separator in front of "comm.txt", so each
    ''' port/address pair gets its own status file under PaymentEnginePath.
    ''' </summary>
    Private Function Filename(settings As PaymentEngineSettings) As String
        Return PaymentEnginePath($"{settings.Device_COM_Port}{settings.Device_IP_Address}comm.txt")
    End Function
End Module

''' <summary>
''' The constructor builds the XML handler for the named file, optionally creates the file, and then
''' loads it into this instance's fields; Save writes the current field values back.
''' </summary>
Friend Class xCommSettings
#Region "Variables"
    Private ReadOnly MySettingsXml As ISettingsXml
#End Region

#Region "Dimensions"
    ''' <summary>
    ''' Keeps its empty default until Load fills it from the XML file.
    ''' </summary>
    Public CVM_mask As String = ""
#End Region

#Region "Constructors"
    Public Sub New(fileNameWithoutExtension As String, createFile As Boolean)
        MySettingsXml = SettingsXml.Factory(PaymentEnginePath(fileNameWithoutExtension & ".xml"))
        ' Create runs before Load so that a newly requested file exists by the time it is loaded.
        If createFile Then MySettingsXml.Create(Me)
        MySettingsXml.Load(Me)
    End Sub
#End Region

    Public Sub Save()
        MySettingsXml.Save(Me)
    End Sub

End Class

Partial Friend MustInherit Class xComm_Core
    Implements IComm

    Private Property MyCommSettings As PaymentEngineSettings Implements IComm.ICommSettings
    ''' <summary>
    ''' Full read timeout in ms. xComm.Send starts with a quarter of it and raises to the full value
    ''' after a timeout; xComm_v2.Send uses it as its ACK deadline.
    ''' </summary>
    Protected Friend MyReadTimeout As Integer
    Protected Friend MyWriteTimeout As Integer
    ''' <summary>
    ''' Selects framed sending: when False, Send writes the raw message once and does not wait for
    ''' an ACK.
    ''' </summary>
    Protected Friend MySTX_ETX As Boolean
    Protected Friend MyACK_EOT As Boolean
    ''' <summary>
    ''' Managed thread id that VerifyThread requires the current thread to match.
    ''' </summary>
    Protected Friend MyThread As Integer
    Protected Friend MyAdditionalDeviceWait As Integer
    ''' <summary>
    ''' Sent after an ACK timeout unless DisableAutoCancel is set. Send compares it by reference to
    ''' avoid cancelling a cancel.
    ''' </summary>
    Protected Friend MyCancelCommand() As Byte
    Protected Friend DisableAutoCancel As Boolean

#Region "Constructors"
    Public Sub Send(Message As String, Optional NoResponse As Boolean = False) Implements IComm.Send
        ' The string overloads encode the text as UTF-8 and hand it to the byte overloads; GetData
        ' decodes the reply with ToChrW.
        Send(ToBytes_UTF8(Message), NoResponse)
    End Sub
    Public Function [GetData](Message As String, Optional OverrideTimeout As Integer = Nothing, Optional ValidResponses As String() = Nothing) As String Implements IComm.GetData
        Return GetData(ToBytes_UTF8(Message), OverrideTimeout, ValidResponses).ToChrW
    End Function
    ''' <summary>
    ''' Gets Data from the Serial Port and Retries if the Response is not one of the Valid Responses
    ''' </summary>
    Public Function [GetData](Message() As Byte, Optional OverrideTimeout As Integer = Nothing, Optional ValidResponses As String() = Nothing) As Byte() Implements IComm.GetData
        ' The first read sends the message. When ValidResponses is given, the reply must start,
        ' ignoring case, with one of the non-empty entries; otherwise the buffer is read again
        ' with no message, at most three times. For example, with {"00"} a reply of "00OK" returns
        ' at once. After three unmatched rereads, the last data read is returned anyway.
        Dim data = GetData(Message, OverrideTimeout)
        If ValidResponses IsNot Nothing Then
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
            For nAttempt = 1 To 3
                Dim dataAsString = data.ToChrW
                For Each ValidResponse In ValidResponses.ToList.RemoveEmpty
                    If dataAsString.StartsWith(ValidResponse, StringComparison.OrdinalIgnoreCase) Then Return data
                Next
                Logger.Log("Invalid Response...Reading Buffer", NameOf(GetData))

                Try
                    ' An empty message makes GetData skip sending and only open the link and read
                    ' for up to 1000 ms.
                    data = GetData(New Byte() {}, 1000) 'Read the Invalid Response from the Serial Port
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, NameOf(GetData))
                    ' If a reread fails, the previously read data is returned instead of the
                    ' exception.
                    Return data
                End Try
            Next
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning IDE0079 ' Remove unnecessary suppression
        End If
        Return data
    End Function
#End Region

#Region "Methods"
    Protected Friend MustOverride Sub Initialize()
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Protected Friend MustOverride Function ReadByte() As Integer
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    Protected Friend MustOverride Function BytesToRead() As Integer
    Protected Friend MustOverride Sub WriteData(Data() As Byte, Token As Threading.CancellationToken)
    Public MustOverride Sub Send(Message() As Byte, Optional NoResponse As Boolean = Nothing) Implements IComm.Send
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Protected Friend MustOverride Function GetData(Message() As Byte, OverrideTimeout As Integer) As Byte()
    Protected Friend MustOverride Sub Write(Data() As Byte, ExistingThread As Boolean)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' A single byte is wrapped in a one-element array.
    ''' </summary>
    Public Sub Write(Data As Byte, ExistingThread As Boolean)
        Write({Data}, ExistingThread)
    End Sub
    ''' <summary>
    ''' Reads whatever arrives within 1500 ms and drops it. xComm.Write uses it to drain the input
    ''' after a failed write.
    ''' </summary>
    Public Sub Read_Discard(Token As Threading.CancellationToken)
        Try
            Logger.Log("Enter", NameOf(Read_Discard))
            ' Checked before reading, so a cancelled token raises here and is logged and rethrown
            ' by the catch below.
            solvodexCore.xThrowIfCancellationRequested(Token)
            GetData("", 1500)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Read_Discard))
        Finally
            Logger.Log("Exit", NameOf(Read_Discard))
        End Try
    End Sub
    ''' <summary>
    ''' Throws when called from any thread other than the one stored in MyThread. Send and Write
    ''' call it between steps so that an exchange is aborted once the link belongs to another
    ''' thread.
    ''' </summary>
    Protected Friend Sub VerifyThread()
        If MyThread <> Threading.Thread.CurrentThread.ManagedThreadId Then
            Throw New Exception_Info($"{MSG_Aborting_due_to_thread_ID} {MyThread}")
        End If
    End Sub

#End Region
End Class

''' <summary>
''' Talks to the port directly through the abstract open, read, write and timeout members that
''' derived classes supply.
''' </summary>
Friend MustInherit Class xComm
    Inherits xComm_Core

#Region "Methods"
    Protected Friend MustOverride Sub Open()
    Protected Friend MustOverride Sub DiscardInBuffer()
    Protected Friend MustOverride Sub SetReadTimeout(ReadTimeout As Integer)
    Protected Friend MustOverride Sub SetWriteTimeout(ReadTimeout As Integer)
    Protected Friend MustOverride Function ReadOffset(ByRef Data() As Byte) As Integer

    Public Sub New(Settings As PaymentEngineSettings, ReadTimeout As Integer, WriteTimeout As Integer, STX_ETX As Boolean, ACK_EOT As Boolean, AdditionalDeviceWait As Integer, CancelCommand As Byte())
        MyBase.New(Settings, ReadTimeout, WriteTimeout, STX_ETX, ACK_EOT, AdditionalDeviceWait, CancelCommand)
        ' Applies the stored write timeout to the port as soon as the object is constructed.
        SetWriteTimeout(MyWriteTimeout)
    End Sub
    ''' <summary>
    ''' Sends Message (with an empty one only the link is opened) and returns the device's reply,
    ''' read for up to OverrideTimeout ms (the device timeout when 0).
    ''' </summary>
    Protected Friend Overloads Overrides Function GetData(Message() As Byte, OverrideTimeout As Integer) As Byte()
        Try
            Logger.Log("Enter", NameOf(GetData))
            ' A read with no message is an exchange of its own too, so it claims the link for this thread.
            If Message?.Length > 0 Then Send(Message) Else SetCurrentThread(False) : Open()
            Return ReadReply(OverrideTimeout)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(GetData))
        Finally
            Logger.Log("Exit", NameOf(GetData))
        End Try
    End Function
    ''' <summary>
    ''' A blocking link (TCP) waits up to Timeout ms for the first bytes; a serial port returns what
    ''' it holds at once.
    ''' </summary>
    Protected Friend Overrides Function ReadAvailable(Timeout As Integer) As Byte()
        ' ReadOffset appends into the empty array and returns the number of bytes read. ReDim then
        ' trims the array to that count: with a count of 0, data(-1) gives an empty array.
        Dim data As Byte() = {}
        SetReadTimeout(Timeout)
        Dim count = ReadOffset(data)
        ReDim Preserve data(count - 1)
        Return data
    End Function
    ''' <summary>
    ''' Claims the link for this thread, opens it, empties the input buffer and shortens the read
    ''' timeout before writing, so that no stale bytes are taken as the device's ACK.
    ''' </summary>
    Public Overloads Overrides Sub Send(Message() As Byte, Optional NoResponse As Boolean = Nothing)
        Try
            Logger.Log("Enter", NameOf(Send))
            SetCurrentThread(False)
            VerifyThread()
            Open()
            DiscardInBuffer() 'Clear out the In Buffer
            ' The first ACK wait uses a quarter of the read timeout; for example, 8000 gives 2000
            ' ms. After a timeout the catch below raises it to the full 8000 for the next attempt.
            SetReadTimeout(MyReadTimeout \ 4)

            VerifyThread()
            If MySTX_ETX = False Then
                Write(Message, False)
                Exit Sub
            End If
            Dim data = STX_ETX_LRC(Message)

            ' Up to three writes of the framed message. Each waits DeviceWait first, and retries
            ' pass ExistingThread True so that Write keeps the thread already claimed.
            For nAttempt = 1 To 3
                Threading.Thread.Sleep(DeviceWait())
                If nAttempt > 1 Then Logger.Log("Attempt: " & nAttempt, NameOf(Send))
                VerifyThread()

                Write(data, nAttempt > 1)

                Try
                    If NoResponse Then Exit Sub

                    Dim response As Integer
                    Try
                        ' A first read timeout is logged and retried once; a second timeout
                        ' reaches the TimeoutException handler below.
                        response = ReadByte()
                    Catch ex As TimeoutException
                        CommLog("Error (Retrying): " & ex.Message, Nothing)
                        Logger.Log("Error (Retrying): " & ex.Message, NameOf(Send))
                        response = ReadByte()
                    Catch ex As Exception
                        Throw
                    End Try
                    CommLog("Read", {CByte(response)})
                    VerifyThread()

                    ' ACK ends the send. NAK falls through to the next attempt. STX means the
                    ' device started a frame of its own, which is read and acknowledged before the
                    ' message is resent. Any other byte throws, and the general handler rethrows
                    ' it, ending all attempts.
                    Select Case response
                        Case &H6 'ACK
                            Exit Sub
                        Case &H15 'NAK
                            Logger.Log("Received NAK", NameOf(Send))
                        Case &H2 'STX
                            Logger.Log("Received STX...Reading Buffer", NameOf(Send))
                            Dim buffer As Byte() = {}
                            If ReadOffset(buffer) <> 0 Then
                                Logger.Log("Parsing Buffer", NameOf(Send))
                                CommLog("Read", buffer)
                                ' Only the last byte of the buffered frame is checked for a
                                ' trailing ACK.
                                response = buffer(buffer.Count - 1)
                                If response = &H6 Then
                                    Logger.Log("Received ACK", NameOf(Send))
                                    Exit Sub
                                End If
                                Logger.Log("Sending ACK...Buffer", NameOf(Send))
                                MyBase.Write(&H6, True)
                            End If
                        Case Else
                            Throw New Exception("Received: " & response)
                    End Select
                Catch ex As TimeoutException
                    CommLog("TimeoutException: " & ex.Message, Nothing)

                    If DisableAutoCancel = False AndAlso MyCancelCommand?.Count > 0 Then
                        ' The cancel is sent through GetData and so through Send; this reference
                        ' check stops a timed-out cancel from triggering another cancel and ends
                        ' the send instead.
                        If Message Is MyCancelCommand Then Throw New Exception_Info("Timeout: OnCancel")

                        Try
                            Logger.Log("Timeout: Send Cancel", NameOf(Send))
                            ' The cancel is given a 1400 ms reply window. If it fails, the input
                            ' is read for 400 ms to clear it, and that failure is only logged.
                            GetData(MyCancelCommand, 1400)
                        Catch ex0 As Exception
                            Logger.LogException_LogOnly(ex0, NameOf(Send))
                            Try
                                Logger.Log("Timeout: Clear Buffer", NameOf(Send))
                                GetData("", 400)
                            Catch ex1 As Exception
                                Logger.LogException_LogOnly(ex1, NameOf(Send))
                            End Try
                        End Try
                    End If

                    Logger.Log($"Timeout: Increase ({ex.Message})", NameOf(Send))
                    SetReadTimeout(MyReadTimeout)
                Catch ex As Exception
                    CommLog("Error: " & ex.Message, Nothing)
                    Throw Logger.LogException_LogOnly(ex, NameOf(Send))
                End Try
            Next nAttempt
            ' Reached only when all three attempts end with NAK, STX or a timeout without an ACK.
            Throw New TimeoutException("Operation timed out")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Send))
        Finally
            Logger.Log("Exit", NameOf(Send))
        End Try
    End Sub
    ''' <summary>
    ''' Runs the token overload of Write through InvokeTimeout, bounded by MyWriteTimeout. On
    ''' failure, the input is drained for up to 2000 ms before the original exception is rethrown.
    ''' </summary>
    Protected Friend Overrides Sub Write(Data() As Byte, ExistingThread As Boolean)
        Try
            Logger.Log("Enter", NameOf(Write))
            SetCurrentThread(ExistingThread)
            VerifyThread()
            Logger.Log("Length: " & Data.Length, NameOf(Write))
            CommLog("Write", Data)
            Try
                InvokeTimeout(Of Byte())(AddressOf Write, Data, MyWriteTimeout)
            Catch ex As Exception
                Try
                    InvokeTimeout(AddressOf Read_Discard, 2000)
                Catch ex0 As Exception
                    Logger.LogException_LogOnly(ex0, NameOf(Write))
                End Try
                Throw
            End Try
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Write))
        Finally
            Logger.Log("Exit", NameOf(Write))
        End Try
    End Sub
    ''' <summary>
    ''' Checks the token first, then hands the bytes to the derived WriteData.
    ''' </summary>
    Public Overloads Sub Write(Data() As Byte, Token As Threading.CancellationToken)
        Try
            Logger.Log("Enter", NameOf(Write))
            solvodexCore.xThrowIfCancellationRequested(Token)
            WriteData(Data, Token)
        Catch ex As Exception
            ' Errors here are logged and rethrown, so the caller sees a failed write.
            Throw Logger.LogException_LogOnly(ex, NameOf(Write))
        Finally
            Logger.Log("Exit", NameOf(Write))
        End Try
    End Sub
#End Region
End Class

''' <summary>
''' Splits I/O across two background tasks: writes go through the BC_Write queue and a Writer task,
''' and a Reader task pushes received chunks into the BC_Read queue, from which the callers poll.
''' </summary>
Friend MustInherit Class xComm_v2
    Inherits xComm_Core

    ''' <summary>
    ''' Shared between callers and both tasks. True means the link should be open, so the reader
    ''' opens it and the writer skips reopening; False makes the reader close it and the next write
    ''' reopen it.
    ''' </summary>
    Private MyActive As Boolean

#Region "Methods"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Protected Friend MustOverride Sub IOpen()
    Protected Friend MustOverride Sub IClose()
    Protected Friend MustOverride Function Read() As Byte()
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' The flag is set only after IOpen succeeds, so a failed open leaves the link marked inactive.
    ''' </summary>
    Protected Friend Sub Open()
        Try
            Logger.Log("Enter", NameOf(Open))
            IOpen()
            MyActive = True
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Open))
        Finally
            Logger.Log("Exit", NameOf(Open))
        End Try
    End Sub
    ''' <summary>
    ''' Only clears the flag; the Reader task performs the actual IClose on its next pass.
    ''' </summary>
    Protected Friend Overrides Sub Close()
        Try
            Logger.Log("Enter", NameOf(Close))
            MyActive = False
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Close))
        Finally
            Logger.Log("Exit", NameOf(Close))
        End Try
    End Sub

    Public Sub New(Settings As PaymentEngineSettings, ReadTimeout As Integer, WriteTimeout As Integer, STX_ETX As Boolean, ACK_EOT As Boolean, AdditionalDeviceWait As Integer, CancelCommand As Byte())
        MyBase.New(Settings, ReadTimeout, WriteTimeout, STX_ETX, ACK_EOT, AdditionalDeviceWait, CancelCommand)
    End Sub
    ''' <summary>
    ''' Sends Message (with an empty one only the link is opened) and returns the device's reply,
    ''' taken from the read queue for up to OverrideTimeout ms (the device timeout when 0).
    ''' </summary>
    Protected Friend Overloads Overrides Function GetData(Message() As Byte, OverrideTimeout As Integer) As Byte()
        Try
            Logger.Log("Enter", NameOf(GetData))
            ' A read with no message is an exchange of its own too, so it claims the link for this thread.
            If Message?.Length > 0 Then Send(Message) Else SetCurrentThread(False) : Open()
            Return ReadReply(OverrideTimeout)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(GetData))
        Finally
            Logger.Log("Exit", NameOf(GetData))
        End Try
    End Function
    ''' <summary>
    ''' The reader task fills the queue, so this never waits.
    ''' </summary>
    Protected Friend Overrides Function ReadAvailable(Timeout As Integer) As Byte()
        ' Timeout is ignored. The call returns one queued chunk, or an empty array when the queue
        ' is empty.
        Return ReadFromBC()
    End Function
    Public Overloads Overrides Sub Send(Message() As Byte, Optional NoResponse As Boolean = Nothing)
        Try
            Logger.Log("Enter", NameOf(Send))
            SetCurrentThread(False)
            VerifyThread()
            If MySTX_ETX = False Then
                Write(Message, False)
                Exit Sub
            End If
            Dim data = STX_ETX_LRC(Message)

            For nAttempt = 1 To 3
                Threading.Thread.Sleep(DeviceWait())
                If nAttempt > 1 Then Logger.Log($"Attempt: {nAttempt}", NameOf(Send))
                VerifyThread()

                Write(data, nAttempt > 1)

                If NoResponse Then Exit Sub

                Try
                    Dim response As Byte()
                    ' Polls the read queue about every millisecond until a chunk arrives or
                    ' MyReadTimeout elapses. An exception the reader queued is rethrown by
                    ' ReadFromBC and goes to the general handler, ending the send.
                    Dim dtExpire = NowLambda.AddMilliseconds(MyReadTimeout)
                    Do
                        response = ReadFromBC()
                        VerifyThread()
                        Threading.Thread.Sleep(1)
                        If NowLambda > dtExpire Then
                            Throw New TimeoutException($"Operation timed out (R{MyReadTimeout})")
                        End If
                    Loop Until response.Length <> 0

                    ' Only the first byte of a chunk is examined. Because the reader splits a
                    ' leading ACK from any bytes after it, the rest stays queued for later reads.
                    Select Case response(0)
                        Case &H6 'ACK
                            Exit Sub
                        Case &H15 'NAK
                            Logger.Log("Received NAK", NameOf(Send))
                        ' On STX the device's frame is acknowledged and the next attempt resends
                        ' the message. Unlike xComm, the read deadline is not lengthened between
                        ' attempts.
                        Case &H2S 'STX
                            Logger.Log("Received STX...Reading Buffer", NameOf(Send))
                            Logger.Log("Sending ACK...Buffer", NameOf(Send))
                            Write(&H6, True)
                        Case Else
                            Throw New Exception("Received: " & response(0).ToHex)
                    End Select
                Catch ex As TimeoutException
                    Logger.LogException_LogOnly(ex, NameOf(Send))

                    If DisableAutoCancel = False AndAlso MyCancelCommand?.Count > 0 Then
                        If Message Is MyCancelCommand Then Throw New Exception_Info("Timeout: OnCancel")

                        Try
                            Logger.Log("Timeout: Send Cancel", NameOf(Send))
                            GetData(MyCancelCommand, 1400)
                        Catch ex0 As Exception
                            Logger.LogException_LogOnly(ex0, NameOf(Send))
                            Try
                                Logger.Log("Timeout: Clear Buffer", NameOf(Send))
                                GetData("", 400)
                            Catch ex1 As Exception
                                Logger.LogException_LogOnly(ex1, NameOf(Send))
                            End Try
                        End Try
                    End If

                    Logger.Log($"Timeout: Increase ({ex.Message})", NameOf(Send))
                Catch ex As Exception
                    Throw Logger.LogException_LogOnly(ex, NameOf(Send))
                End Try
            Next nAttempt
            Throw New TimeoutException("Operation timed out")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Send))
        Finally
            Logger.Log("Exit", NameOf(Send))
        End Try
    End Sub
    Protected Friend Overrides Sub Write(Data() As Byte, ExistingThread As Boolean)
        Try
            Logger.Log("Enter", NameOf(Write))
            SetCurrentThread(ExistingThread)
            VerifyThread()
            Try
                ' Queues the bytes for the Writer task, then spins in 1 ms steps, checking the
                ' thread, until the task marks the item Done. An exception the task recorded is
                ' rethrown here.
                Dim cd = New CommData(Data, MyWriteTimeout)
                BC_Write.Add(cd)
                Do
                    VerifyThread()
                    Threading.Thread.Sleep(1)
                Loop Until cd.Done
                Logger.Log("Done", NameOf(Write))
                If cd.Exception IsNot Nothing Then Throw cd.Exception
            Catch ex As Exception
                Throw
            End Try
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(Write))
        Finally
            Logger.Log("Exit", NameOf(Write))
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the Writer task through InvokeTimeout. It records any failure on the item instead of
    ''' throwing, so the waiting caller receives it through CommData.Exception.
    ''' </summary>
    Public Overloads Sub Write(Data As CommData, Token As Threading.CancellationToken)
        Try
            Logger.Log("Enter", NameOf(Write))
            solvodexCore.xThrowIfCancellationRequested(Token)
            WriteData(Data.Data, Token)
            Data.Done = True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Write))
            Data.Exception = ex
            Data.Done = True
        Finally
            Logger.Log("Exit", NameOf(Write))
        End Try
    End Sub
#End Region

#Region "Queue Methods Read"
    ''' <summary>
    ''' Appends one queued chunk to Data and returns its length. For example, with Data holding 2
    ''' bytes and a 3-byte chunk, Data grows to 5 bytes, the chunk is copied in at offset 2, and 3
    ''' is returned.
    ''' </summary>
    Private Function ReadOffset(ByRef Data() As Byte) As Integer
        Try
            Dim MyData = ReadFromBC()
            ReDim Preserve Data(Data.Length + MyData.Length - 1)
            Buffer.BlockCopy(MyData, 0, Data, Data.Length - MyData.Length, MyData.Length)
            ReadOffset = MyData.Length
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ReadOffset))
        End Try
    End Function
#End Region

#Region "Method"
    ''' <summary>
    ''' The queue is created lazily, and the first access starts the Writer task. The Static local
    ''' lives per instance, so each link has its own queue and task.
    ''' </summary>
    Private ReadOnly Property BC_Write As BlockingCollection(Of CommData)
        Get
            Static BC_Write_ As BlockingCollection(Of CommData)
            Try
                If BC_Write_ IsNot Nothing Then Return BC_Write_
                BC_Write_ = New BlockingCollection(Of CommData)
                StartTask(AddressOf Writer, Nothing)
                Return BC_Write_
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Created lazily like BC_Write; the first access starts the Reader task that fills this queue.
    ''' </summary>
    Private ReadOnly Property BC_Read As BlockingCollection(Of CommData)
        Get
            Static BC_Read_ As BlockingCollection(Of CommData)
            Try
                If BC_Read_ IsNot Nothing Then Return BC_Read_
                BC_Read_ = New BlockingCollection(Of CommData)
                StartTask(AddressOf Reader, Nothing)
                Return BC_Read_
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Loops for the life of the process, waiting up to 10 s at a time for queued writes. Errors
    ''' for one item are recorded on that item, and the loop continues.
    ''' </summary>
    Private Sub Writer()
        Try
            Logger.Log("Enter", NameOf(Writer))
            Do
                Try
                    Dim cd As CommData = Nothing
                    If BC_Write.TryTake(cd, 10000) Then
                        Try
                            ' When the link is inactive, it is opened first. Then, three times,
                            ' the task waits 50 ms and removes up to 101 queued read chunks, so
                            ' that data from before the reopen is not taken as the reply to this
                            ' write.
                            If MyActive = False Then
                                If BC_Read.Count <> 0 Then
                                    Logger.Log($"Inactive Read Cache: {BC_Read.Count}", NameOf(Writer))
                                End If
                                Open()
                                MyActive = True
                                For nAttempt = 1 To 3
                                    Logger.Log("Waiting...", NameOf(Writer))
                                    Threading.Thread.Sleep(50)
                                    If BC_Read.Count <> 0 Then
                                        Logger.Log($"Clearing Read Cache: {BC_Read.Count}", NameOf(Writer))
                                        For n = 0 To 100
                                            Dim cd2 As CommData = Nothing
                                            BC_Read.TryTake(cd2, 1)
                                        Next
                                    End If
                                Next
                            End If
                            CommLog(NameOf(Write), cd.Data)
                            If BC_Read.Count <> 0 Then Logger.Log($"Read Cache: {BC_Read.Count}", NameOf(Writer))
                            ' The write is bounded by the item's own timeout, which comes from
                            ' MyWriteTimeout.
                            InvokeTimeout(Of CommData)(AddressOf Write, cd, cd.Timeout)
                        Catch ex As Exception
                            Logger.LogException_LogOnly(ex, NameOf(Writer))
                            cd.Exception = ex
                        End Try
                        ' A failed write (a link the device dropped) makes the link inactive, so the
                        ' reader closes it and the next write opens it again.
                        If cd.Exception IsNot Nothing Then MyActive = False
                        ' Done is set only after Exception, so a caller that sees Done also sees
                        ' any failure.
                        cd.Done = True
                    End If
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, NameOf(Writer))
                End Try
            Loop
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Writer))
        Finally
            Logger.Log("Exit", NameOf(Writer))
        End Try
    End Sub
    ''' <summary>
    ''' PortClosed tracks whether this task has the link open. While MyActive is set, the task opens
    ''' the link once and then reads in a loop; when the flag clears, it closes the link once. A
    ''' read error is queued as an empty item carrying the exception, so that the next ReadFromBC
    ''' rethrows it to the caller, and the task then pauses 100 ms.
    ''' </summary>
    Private Sub Reader()
        Try
            Logger.Log("Enter", NameOf(Reader))
            Dim PortClosed = True
            Do
                Try
                    If MyActive Then
                        If PortClosed Then
                            PortClosed = False
                            Open()
                        End If
                        Dim Data = Read()
                        If Data.Length <> 0 Then
                            CommLog(NameOf(Read), Data)
                            ' A chunk that starts with ACK and holds more bytes is queued as two
                            ' items. For example, {06, 02, 41} becomes {06} and {02, 41}, so Send
                            ' sees the ACK alone.
                            If Data.Length > 1 AndAlso Data(0) = &H6S Then
                                Dim d1 = {Data(0)}
                                Dim d2 = Data.Skip(1).ToArray
                                CommLog("Read Part 1", d1)
                                CommLog("Read Part 2", d2)
                                BC_Read.Add(New CommData(d1, 0))
                                BC_Read.Add(New CommData(d2, 0))
                            Else
                                BC_Read.Add(New CommData(Data, 0))
                            End If
                        End If
                    ElseIf Not PortClosed Then
                        IClose()
                        PortClosed = True
                    End If
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, NameOf(Reader))
                    Try
                        BC_Read.Add(New CommData(New Byte() {}, 0) With {.Exception = ex})
                        Threading.Thread.Sleep(100)
                    Catch ex0 As Exception
                        Logger.LogException_LogOnly(ex0, NameOf(Reader))
                    End Try
                End Try
                Threading.Thread.Sleep(1)
            Loop
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Reader))
        Finally
            Logger.Log("Exit", NameOf(Reader))
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A non-blocking take that returns an empty array when nothing is queued and rethrows an
    ''' exception carried by the item. A Nothing payload is returned as an empty array.
    ''' </summary>
    Private Function ReadFromBC() As Byte()
        Try
            Dim cd As CommData = Nothing
            If BC_Read.TryTake(cd) Then
                If cd.Exception IsNot Nothing Then Throw cd.Exception
                Return If(cd.Data, New Byte() {})
            End If
            Return New Byte() {}
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ReadFromBC))
        End Try
    End Function
End Class
''' <summary>
''' The unit passed between callers and the background tasks. Write items carry a timeout and are
''' signalled through Done and Exception; read items use a timeout of 0. Timestamp records when the
''' item was created.
''' </summary>
Public Class CommData
    Public Timestamp As Date
    Public Data() As Byte
    Public Timeout As Integer
    Public Exception As Exception
    Public Done As Boolean
    Public Sub New(Data() As Byte, Optional Timeout As Integer = Nothing)
        Me.Timestamp = NowLambda()
        Me.Data = Data
        Me.Timeout = Timeout
    End Sub
End Class
End Namespace
