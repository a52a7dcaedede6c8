' Drives a serial port for the payment engine and decodes some device replies. xSerialPort and
' xSerialPort_v2 each wrap one SerialPort for the xComm and xComm_v2 bases. The port is built from
' the device settings through xSerialCore.NewSerialPort on the first open, opened under a lock
' with a retry fallback, used for writes and buffered reads, and set to Nothing on close so the
' next open rebuilds it. modSerial turns PIN replies into the pin group followed by a padded ksn
' group, and maps error codes to names. Option Compare Text makes every = and Select Case string
' comparison here case-insensitive.
Option Compare Text

Imports System.IO.Ports
Imports ralroRex
Imports System.Text.RegularExpressions

Namespace PaymentEngine.xSerial

''' <summary>
''' Serial transport for xComm, built on one SerialPort that is replaced after each Close.
''' </summary>
Class xSerialPort
    Inherits xComm

    ''' <summary>
    ''' SP is Nothing before the first Open and after every Close, and only Open rebuilds it through
    ''' Initialize. Until then, every member except Open, Close, DiscardInBuffer and SetWriteTimeout
    ''' throws a NullReferenceException.
    ''' </summary>
    Private SP As SerialPort

    Private MyEnableSerialPortFixer As Boolean
    ''' <summary>
    ''' Shared by Open and Close so one thread cannot set SP to Nothing while another is building or
    ''' opening it; reads and writes do not take this lock.
    ''' </summary>
    Private lockOpenClose As Object

    Public Sub New(Settings As PaymentEngineSettings, STX_ETX As Boolean, ACK_EOT As Boolean, CancelCommand As Byte())
        MyBase.New(Settings, 4000, 4000, STX_ETX, ACK_EOT, 15, CancelCommand)
        lockOpenClose = New Object
    End Sub

    ''' <summary>
    ''' Builds the port from the device settings; Open opens it.
    ''' </summary>
    Protected Friend Overrides Sub Initialize()
        SP = xSerialCore.NewSerialPort(CommSettings, MyReadTimeout, MyWriteTimeout)
    End Sub

    ''' <summary>
    ''' Opens the port once: if it is already open, nothing happens but logging, so repeated calls
    ''' are harmless.
    ''' </summary>
    Protected Friend Overrides Sub Open()
        Try
            Logger.Log("Enter", "Open")

            SyncLock lockOpenClose
                ' A port dropped by Close is rebuilt here, so settings changed since the last open
                ' take effect on the next Open.
                If SP Is Nothing Then Initialize() 'Note: SP should only be set to nothing by itself.

                If (Not SP.IsOpen) Then
                    CommLog("Open")

                    Try
                        SP.Open()

                        'Don't DtrEnable, RtsEnable, discardinbuffer, etc! You get in strange errors.
                        'Try these on new Threads.
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "Open")

                        Logger.Log("Error Opening Port: " & SP.PortName, "Open")

                        ' The retry path is taken only when the system lists the port name;
                        ' otherwise the bare Throw passes on the original exception from SP.Open.
                        If xSerialCore.IsAvailable(SP) Then
                            ' TryOpen may set DTR and RTS on its way, which this path allows even
                            ' though the direct open above avoids them.
                            If xSerialCore.TryOpen(SP, 5) Then
                                'We did it!! :)
                            Else
                                Throw
                            End If
                        Else
                            Throw
                        End If
                    End Try

                    ' Runs only after a successful open (either path), giving the device time
                    ' before the first write.
                    Threading.Thread.Sleep(DeviceWait() \ 2)
                End If

            End SyncLock
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "Open")
        Finally
            Logger.Log("Exit", "Open")
        End Try

    End Sub

    Protected Friend Overrides Sub DiscardInBuffer()
        Try
            Logger.Log("Enter", "DiscardInBuffer")

            CommLog("DiscardInBuffer")
            ' The null-conditional call makes this a no-op before the first Open or after Close.
            SP?.DiscardInBuffer()

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "DiscardInBuffer")
        Finally
            Logger.Log("Exit", "DiscardInBuffer")
        End Try
    End Sub

    Protected Friend Overrides Sub SetReadTimeout(ReadTimeout As Integer)
        Try
            Logger.Log("Enter", "SetReadTimeout")

            ' Throws a NullReferenceException when called before Open, because SP is Nothing then.
            SP.ReadTimeout = ReadTimeout
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "SetReadTimeout")
        Finally
            Logger.Log("Exit", "SetReadTimeout")
        End Try
    End Sub

    Protected Friend Overrides Sub SetWriteTimeout(WriteTimeout As Integer)
        Try
            Logger.Log("Enter", "SetWriteTimeout")

            ' The base constructor calls this before the port exists; Initialize then sets the
            ' same timeout on the new port.
            If SP IsNot Nothing Then SP.WriteTimeout = WriteTimeout
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "SetWriteTimeout")
        Finally
            Logger.Log("Exit", "SetWriteTimeout")
        End Try
    End Sub

    Protected Friend Overrides Sub WriteData(Data() As Byte, Token As Threading.CancellationToken)
        Try
            Logger.Log("Enter", "WriteData")

            ' Cancellation is checked once before writing; a write already under way is not
            ' stopped by the token, and SerialPort.Write throws TimeoutException after
            ' WriteTimeout instead.
            Token.xThrowIfCancellationRequested() 'Confirm we weren't cancelled.
            SP.Write(Data, 0, Data.Length)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "WriteData")
        Finally
            Logger.Log("Exit", "WriteData")
        End Try
    End Sub

    ''' <summary>
    ''' Count of bytes already in the driver's receive buffer; ReadOffset uses it to size the read
    ''' so it does not wait for more data.
    ''' </summary>
    Protected Friend Overrides Function BytesToRead() As Integer
        Try
            Return SP.BytesToRead
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "BytesToRead")
        End Try
    End Function

    Protected Friend Overrides Function ReadByte() As Integer
        Try
            Logger.Log("Enter", "ReadByte")

            ' A non-positive timeout includes SerialPort.InfiniteTimeout (-1), under which
            ' ReadByte blocks until a byte arrives.
            If SP.ReadTimeout <= 0 Then Logger.Log("Read Timeout: " & SP.ReadTimeout, "ReadByte") 'Whatfor? to find a problem.
            Return SP.ReadByte()
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "ReadByte")
        Finally
            Logger.Log("Exit", "ReadByte")
        End Try
    End Function

    Protected Friend Overrides Function ReadOffset(ByRef Data() As Byte) As Integer
        Try
            If SP.ReadTimeout <= 0 Then Logger.Log("Read Timeout: " & SP.ReadTimeout, "ReadOffset") 'Whatfor? to find a problem.

            Dim bytes As Integer = BytesToRead()
            ' With 4 bytes in Data and 6 waiting, Data grows to 10 and the read fills indexes 4 to
            ' 9. The array is cut back to the bytes actually read.
            ReDim Preserve Data(0 To Data.Length + bytes - 1)
            ' The offset is the old length, so existing bytes stay in front and the new ones are
            ' appended.
            Dim count As Integer = SP.Read(Data, Data.Length - bytes, bytes)
            ReDim Preserve Data(0 To Data.Length - bytes + count - 1)
            Return count
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "ReadOffset")
        End Try
    End Function

    Protected Friend Overrides Sub Close()
        Try
            Logger.Log("Enter", "Close")

            SyncLock lockOpenClose
                ' A port that was built but never opened is skipped here yet still set to Nothing
                ' below.
                If (Not SP Is Nothing AndAlso SP.IsOpen) Then
                    Threading.Thread.Sleep(DeviceWait() \ 2)

                    CommLog("Close")
                    SP.Close()
                End If

                Logger.Log("Nothing", "Close")
                ' Set even when the port was not open, so the next Open always starts from a
                ' freshly built port.
                SP = Nothing

            End SyncLock
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "Close")
        Finally
            Logger.Log("Exit", "Close")
        End Try
    End Sub
End Class

''' <summary>
''' Serial transport for xComm_v2; it follows the same open, use and close cycle as xSerialPort with
''' the IOpen and IClose names.
''' </summary>
Class xSerialPort_v2
    Inherits xComm_v2

    ''' <summary>
    ''' Nothing before the first IOpen and after every IClose; WriteData, BytesToRead, ReadByte and
    ''' Read throw a NullReferenceException in that state.
    ''' </summary>
    Private SP As SerialPort

    Private MyEnableSerialPortFixer As Boolean
    ''' <summary>
    ''' Serialises IOpen and IClose only.
    ''' </summary>
    Private lock As Object

    Public Sub New(Settings As PaymentEngineSettings, STX_ETX As Boolean, ACK_EOT As Boolean, CancelCommand As Byte())
        MyBase.New(Settings, 2000, 2000, STX_ETX, ACK_EOT, 15, CancelCommand)
        lock = New Object
    End Sub

    ''' <summary>
    ''' Builds the port from the device settings; IOpen opens it.
    ''' </summary>
    Protected Friend Overrides Sub Initialize()
        SP = xSerialCore.NewSerialPort(CommSettings, MyReadTimeout, MyWriteTimeout)
    End Sub

    Protected Friend Overrides Sub IOpen()
        Try
            Logger.Log("Enter", "IOpen")

            SyncLock lock
                If SP Is Nothing Then Initialize() 'Note: SP should only be set to nothing by itself.

                If (Not SP.IsOpen) Then
                    CommLog("Open")

                    Try
                        ' Overrides the read timeout set by Initialize with 1 ms before opening,
                        ' and no other member of this class changes it, so ReadByte throws
                        ' TimeoutException unless a byte arrives almost at once.
                        SP.ReadTimeout = 1
                        SP.Open()
                        'Don't DtrEnable, RtsEnable, discardinbuffer, etc! You get in strange errors.
                        'Try these on new Threads.
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "IOpen")

                        Logger.Log("Error Opening Port: " & SP.PortName, "IOpen")

                        ' Same fallback as xSerialPort.Open: retries only if the port name is
                        ' listed, otherwise the original exception is rethrown.
                        If xSerialCore.IsAvailable(SP) Then
                            If xSerialCore.TryOpen(SP, 5) Then
                                'We did it!! :)
                            Else
                                Throw
                            End If
                        Else
                            Throw
                        End If
                    End Try

                    Threading.Thread.Sleep(DeviceWait() \ 2)
                End If

            End SyncLock
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "IOpen")
        Finally
            Logger.Log("Exit", "IOpen")
        End Try
    End Sub

    Protected Friend Overrides Sub WriteData(Data() As Byte, Token As Threading.CancellationToken)
        Try
            Logger.Log("Enter", "WriteData")

            Token.xThrowIfCancellationRequested() 'Confirm we weren't cancelled.

            SP.Write(Data, 0, Data.Length)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "WriteData")
        Finally
            Logger.Log("Exit", "WriteData")
        End Try
    End Sub

    Protected Friend Overrides Function BytesToRead() As Integer
        Try
            Return SP.BytesToRead
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "BytesToRead")
        End Try
    End Function

    Protected Friend Overrides Function ReadByte() As Integer
        Try
            Logger.Log("Enter", "ReadByte")

            If SP.ReadTimeout <= 0 Then Logger.Log("Read Timeout: " & SP.ReadTimeout, "ReadByte") 'Whatfor? to find a problem.
            Return SP.ReadByte()
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "ReadByte")
        Finally
            Logger.Log("Exit", "ReadByte")
        End Try
    End Function

    ''' <summary>
    ''' Returns only what is already buffered: with 5 bytes waiting and 3 read, a 5-byte array is
    ''' made and cut back to 3.
    ''' </summary>
    Protected Friend Overrides Function Read() As Byte()
        Try
            If SP.ReadTimeout <= 0 Then Logger.Log("Read Timeout: " & SP.ReadTimeout, "Read") 'Whatfor? to find a problem.

            ' When nothing is waiting the bounds are 0 To -1, which gives an empty array.
            Dim tmp(0 To BytesToRead() - 1) As Byte
            Dim count As Integer = SP.Read(tmp, 0, tmp.Length)
            If count < tmp.Length Then ReDim Preserve tmp(0 To count - 1)
            Return tmp
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "Read")
        End Try
    End Function

    ''' <summary>
    ''' Unlike xSerialPort.Close, exceptions here are logged and not rethrown, so the caller always
    ''' returns normally.
    ''' </summary>
    Protected Friend Overrides Sub IClose()
        Try
            Logger.Log("Enter", "IClose")

            SyncLock lock
                If (Not SP Is Nothing AndAlso SP.IsOpen) Then
                    Threading.Thread.Sleep(DeviceWait() \ 2)

                    CommLog("Close")
                    SP.Close()
                End If

                Logger.Log("SP = Nothing", "IClose")
                SP = Nothing

            End SyncLock
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "IClose")
        Finally
            Logger.Log("Exit", "IClose")
        End Try
    End Sub
End Class

End Namespace

Namespace PaymentEngine.xSerial
Module modSerial

    ''' <summary>
    ''' Parses a PIN reply and returns the 16-character pin group followed by the ksn group, padded
    ''' to 16 or 20 characters; bad input raises InvalidValueException and is rethrown through the
    ''' logger.
    ''' </summary>
    Public Function ParsePin(data As String) As String
        Try
            Logger.Log("Enter", "ParsePin")

            ' For replies starting with 71, the character taken by xMid(3, 1) is a status:
            ' anything but 0 fails with that character in the message, otherwise only the text
            ' from xMid(4) is kept.
            If data.StartsWith("71") Then
                Dim tmp As String = data.xMid(3, 1)
                If tmp = "0" Then
                    data = data.xMid(4)
                Else
                    Logger.Log($"Pin Error {tmp}: {data}", "ParsePin")
                    Throw New InvalidValueException($"Pin Error ({tmp})")
                End If
            End If

            Dim DBDK_Match As Boolean = False
            Dim DBDK_Position As Integer = 0

            If data.StartsWith("+") Then data = data.Substring(1)

            ' Checks "73." at index 1 and then at index 0; a string shorter than four characters
            ' here makes Substring throw, which reaches the outer catch.
            If data.Substring(1, 3) = "73." Then DBDK_Position = 5
            If data.Substring(0, 3) = "73." Then DBDK_Position = 4

            If DBDK_Position <> 0 Then
                data = data.xMid(DBDK_Position)
                Dim noDBDK = data.TrimStart("0"c)
                ' DBDK_Match is set only when at least one leading zero was removed, and it later
                ' picks 0 instead of F as the pad character.
                If data <> noDBDK Then DBDK_Match = True
                data = noDBDK
            End If

            ' The ksn group is greedy, so it takes as many characters as it can, from 10 to 20,
            ' while still leaving 16 for pin: in a 30-character run the first 14 go to ksn and the
            ' last 16 to pin; with more than 36, ksn takes 20, pin takes the next 16, and the rest
            ' is ignored.
            Dim PINPat = "(?<pindata>(?<ksn>[\w\d]{10,20})(?<pin>[\w\d]{16}))"
            Dim PINMatches = Regex.Match(data, PINPat)

            If PINMatches IsNot Nothing AndAlso PINMatches.Success AndAlso PINMatches.Groups.Count >= 3 Then
                Dim ksn = PINMatches.Groups.Item("ksn").Value
                ' Example: an 11-character ksn "12345678901" becomes "0000012345678901" after a
                ' DBDK zero strip, or "FFFFF12345678901" without one; an 18-character ksn gets
                ' "FF" in front to reach 20.
                If ksn.Length <= 16 Then
                    Dim padChar As Char = If(DBDK_Match, "0"c, "F"c)
                    ksn = ksn.PadLeft(16, padChar)
                Else
                    ksn = ksn.PadLeft(20, "F"c)
                End If
                Return PINMatches.Groups.Item("pin").Value & ksn
            Else
                Throw New InvalidValueException("Error Parsing Pin")
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "ParsePin")
        Finally
            Logger.Log("Exit", "ParsePin")
        End Try
    End Function

    ''' <summary>
    ''' Joins the bytes from StartPosition to the end through ToChrW and maps the text to an error
    ''' name; a StartPosition at or beyond the array's end gives an empty code and "UNKNOWN".
    ''' </summary>
    Public Function ParseError(Data() As Byte, StartPosition As Integer) As String
        Dim str As String = ""

        For i As Integer = StartPosition To Data.Length - 1
            str &= ToChrW({Data(i)})
        Next

        Dim errMsgData As String = ""

        ' Upper-casing together with Option Compare Text means a reply text of "6a83" still
        ' matches "6A83" and yields "Fallback".
        Select Case str.ToUpper
            Case "0091" : errMsgData = "BAD_ICC_RESPONSE"
            Case "006B" : errMsgData = "CHIP_ERROR"
            Case "009D" : errMsgData = "NO_ATR"
            Case "009E" : errMsgData = "INVALID_ATR"
            Case "006D" : errMsgData = "APPL_NOT_AVAILABLE"
            Case "0095" : errMsgData = "USE_MAG_CARD"
            Case "9999" : errMsgData = "EMV_FAILURE"
            Case "0068" : errMsgData = "CARD_BLOCKED"
            Case "0069" : errMsgData = "APPL_BLOCKED"
            Case "6283" : errMsgData = "E_APP_BLOCKED"
            Case "6A83" : errMsgData = "Fallback"
            Case "006C" : errMsgData = "BAD_DATA_FORMAT"
            Case "0070" : errMsgData = "ICC_DATA_MISSING"
            Case "009C" : errMsgData = "TAG_NOT_SUPPORTED"
            Case "00D2" : errMsgData = "Too Many Taps"
            Case "910E" : errMsgData = "E_WRONG_FUNCTION_CODE"
            Case Else
                errMsgData = "UNKNOWN"
        End Select

        Logger.Log(F("ERROR MESSAGE: 0x{0}-{1}", str.ToUpper, errMsgData), "ParseError")
        Return errMsgData
    End Function

End Module
End Namespace

Namespace PaymentEngine
Module xSerialCore

    ''' <summary>
    ''' A port for the device's COM settings. Parity is stored as its name or first letter ("E" is
    ''' Even); an empty one is None. One stop bit.
    ''' </summary>
    Friend Function NewSerialPort(settings As PaymentEngineSettings, readTimeout As Integer, writeTimeout As Integer) As IO.Ports.SerialPort
        ' Picks the first Parity name that starts with the trimmed setting. The names None, Odd,
        ' Even, Mark and Space have distinct first letters, so one letter picks exactly one. A
        ' setting that matches no name, such as "Q", makes First throw InvalidOperationException.
        Dim parity = [Enum].GetNames(GetType(IO.Ports.Parity)).First(Function(name) name.StartsWith(settings.Device_COM_Parity.Trim, StringComparison.OrdinalIgnoreCase))
        Return New IO.Ports.SerialPort(settings.Device_COM_Port, NzInt(settings.Device_COM_Baud, 0), [Enum].Parse(GetType(IO.Ports.Parity), parity), NzInt(settings.Device_COM_DataBits, 0), IO.Ports.StopBits.One) With {
            .ReadTimeout = readTimeout,
            .WriteTimeout = writeTimeout
        }
    End Function

    ''' <summary>
    ''' True when the system's port list contains this port's name. Under Option Compare Text,
    ''' "com3" matches "COM3". The loop goes on after a match, so every listed name is logged.
    ''' </summary>
    Friend Function IsAvailable(port As IO.Ports.SerialPort) As Boolean
        Try
            Logger.Log("Enter", "IsAvailable")

            Dim bAvailable As Boolean

            For Each comName As String In IO.Ports.SerialPort.GetPortNames
                Logger.Log("Available Ports: " & comName, "IsAvailable")

                If comName = port.PortName Then bAvailable = True
            Next

            Return bAvailable
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "IsAvailable")
            Throw
        Finally
            Logger.Log("Exit", "IsAvailable")
        End Try
    End Function

    ''' <summary>
    ''' Makes up to retries open attempts, each after a 500 ms wait, so five retries wait about 2.5
    ''' s in all. A retries value of zero or less tries nothing and returns False.
    ''' </summary>
    Friend Function TryOpen(port As IO.Ports.SerialPort, retries As Integer) As Boolean
        Try
            Logger.Log("Enter", "TryOpen")

            For i As Integer = 1 To retries
                Logger.Log("Waiting...", "TryOpen")
                Threading.Thread.Sleep(500)
                Logger.Log($"Retry attempt: {i} of {retries}", "TryOpen")

                Try
                    port.Open()
                    Return True
                Catch ex As Exception
                    Logger.Log(ex.Message, "TryOpen")
                End Try

                Try
                    ' After the first failed attempt, DTR and RTS are turned on for every later
                    ' attempt; errors while setting them are only logged.
                    If i = 1 Then
                        Logger.Log($"DtrEnabled: {port.DtrEnable}", "TryOpen")
                        Logger.Log($"RtsEnabled: {port.RtsEnable}", "TryOpen")
                        port.DtrEnable = True
                        port.RtsEnable = True
                    End If
                Catch ex As Exception
                    Logger.Log(ex.Message, "TryOpen")
                End Try
            Next

            Return False
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "TryOpen")
            ' Any unexpected error is turned into False, so callers see a failed open rather than
            ' an exception.
            Return False
        Finally
            Logger.Log("Exit", "TryOpen")
        End Try
    End Function

End Module
End Namespace
