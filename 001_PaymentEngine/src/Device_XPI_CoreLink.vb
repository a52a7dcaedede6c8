Option Compare Text

Namespace PaymentEngine
''' <summary>
''' The device link of the XPI family: opening and closing it, the raw exchange every command goes
''' through, the Mx command forms (command name, FS, data) and the device variables.
''' </summary>
Partial Class Device_XPI_Core

    ''' <summary>
    ''' "72" stops whatever the device is doing; it also goes out when the device reports busy.
    ''' </summary>
    Private Shared ReadOnly CancelCommand As Byte() = "72".ToBytes_UTF8

    ''' <summary>
    ''' The settings this device was given, for the models built on this class.
    ''' </summary>
    Protected Friend ReadOnly Property MySettings As PaymentEngineSettings
        Get
            Return _MySettings
        End Get
    End Property

#Region "Link"
    ''' <summary>
    ''' Opens a serial link (STX/ETX framed, acknowledged) and keeps it as the link for these
    ''' settings.
    ''' </summary>
    Public Sub InstantiateSerial() Implements IDevice_Serial.InstantiateSerial
        If Settings.Internal.Debug_Comm_V2 Then
            TryAddOrUpdatePinPad(Settings, New xSerial.xSerialPort_v2(Settings, True, True, CancelCommand))
        Else
            TryAddOrUpdatePinPad(Settings, New xSerial.xSerialPort(Settings, True, True, CancelCommand))
        End If
    End Sub

    Public Sub InstantiateIP() Implements IDevice_IP.InstantiateIP
        TryAddOrUpdatePinPad(Settings, GetPinPadConnectionDetails(Settings, MyIsMx))
    End Sub

    ''' <summary>
    ''' Closes the link; the next exchange opens it again.
    ''' </summary>
    Public Sub CloseConnection() Implements IDevice_CloseConnection.CloseConnection
        TryCast(PinPad(Settings), xComm_Core)?.Close()
    End Sub

    ''' <summary>
    ''' Sends "72" to stop the device's current command. False when the device cannot be reached.
    ''' </summary>
    Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
        Try
            Logger.Log("Enter")
            Send(CancelCommand)
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return False
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Sub Send(Data() As Byte) Implements IDevice_Passthrough.Send
        PinPad(Settings).Send(Data)
    End Sub

    ''' <summary>
    ''' Sends Data (nothing when empty) and returns the next thing the device sends, waiting up to
    ''' the device timeout, since the reply may wait on the customer.
    ''' </summary>
    Public Function GetData(Data() As Byte) As Byte() Implements IDevice_Passthrough.GetData
        Return PinPad(Settings).GetData(Data, Settings.Device_Timeout)
    End Function

    ''' <summary>
    ''' Sends one command and returns its reply. A "99" reply (battery low, invalid command, busy)
    ''' throws; while busy, "72" is sent and the command tried again, MaxCommandRetries times in all.
    ''' </summary>
    Private Function GetReply(message As Byte(), Optional timeout As Integer = 0) As Byte()
        For attempt = 1 To MaxCommandRetries
            Dim reply = PinPad(Settings).GetData(message, timeout)
            Dim text = reply.ToChrW
            If Not text.StartsWith("99") Then Return reply

            Dim errorType = text.xMid(3, 3)
            If errorType <> "E99" Then Throw New Exception(Get99ResponseErrorMessage(errorType))
            If attempt = MaxCommandRetries Then Throw New DeviceBusyException(Get99ResponseErrorMessage(errorType))
            Send(CancelCommand)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs one hex-built command (the D-, C2x-commands) and checks that the reply's error code is
    ''' "00".
    ''' </summary>
    Private Sub Run(hexCommand As String, Optional timeout As Integer = 0)
        Dim reply As New EMVResponse_Standard(GetReply(hexCommand.HexToBytes, timeout))
        If reply.ErrorCode <> "00" Then Throw reply.Exception()
    End Sub
#End Region

#Region "Mx commands"
    ''' <summary>
    ''' The command name, then FS and the data when there is any.
    ''' </summary>
    Private Shared Function MxMessage(command As String, data As Byte()) As Byte()
        If data Is Nothing OrElse data.Length = 0 Then Return command.ToBytes_UTF8
        Return (command & xControlCodes.FS).ToBytes_UTF8.Concat(data).ToArray
    End Function

    ''' <summary>
    ''' Sends the command without waiting for a reply.
    ''' </summary>
    Public Sub MxSend(Command As String, Data As Byte())
        Send(MxMessage(Command, Data))
    End Sub

    ''' <summary>
    ''' Sends the command and checks the reply's second field (after the command name) against
    ''' successResponse.
    ''' </summary>
    Public Sub SimpleCommand(command As String, data As Byte(), successResponse As String, Optional timeout As Integer = 0)
        Dim reply = GetReply(MxMessage(command, data), timeout).ToChrW.Split(xControlCodes.FS)
        If reply.ElementAtOrDefault(1) <> successResponse Then Throw New Exception($"Command: {command}, Response: {reply.ToJoin(" ")}")
    End Sub

    ''' <summary>
    ''' Sends the command and returns the reply's FS fields (the command name first). A reply with
    ''' fewer than minimumFields fields throws.
    ''' </summary>
    Public Function MxGetData(command As String, data As String, minimumFields As Integer, timeout As Integer) As String()
        Dim reply = GetReply(MxMessage(command, data.ToBytes_UTF8), timeout).ToChrW.Split(xControlCodes.FS)
        If reply.Length < minimumFields Then Throw New Exception($"Command: {command}, Invalid Response: {reply.ToJoin(" ")}")
        Return reply
    End Function
#End Region

#Region "Device variables (Vx)"
    ''' <summary>
    ''' XGETVAR on an XPI device: its reply carries no command name, only the status ("00") and
    ''' "name=value".
    ''' </summary>
    Private Function XpiGetVar(varName As String) As String
        Dim reply = GetReply(MxMessage("XGETVAR", varName.ToBytes_UTF8), 5000).ToChrW.Split(xControlCodes.FS)
        If reply(0) <> "00" Then Throw New Exception($"Command: XGETVAR, Error Code: {reply(0)}")
        Return reply.ElementAtOrDefault(1).ToDictionary.TryGetValue(varName)
    End Function

    Private Sub VxSetVar(varName As String, newValue As String)
        Dim reply = GetReply(MxMessage("XSETVAR", $"{varName}={newValue}".ToBytes_UTF8), 5000).ToChrW.Split(xControlCodes.FS)
        If reply(0) <> "00" Then Throw New Exception($"Command: XSETVAR, Error Code: {reply(0)}")
    End Sub
#End Region

    ''' <summary>
    ''' The form the device starts on and returns to: the M400 has its own master form.
    ''' </summary>
    Private Function GetWelcomeFormName() As String
        Return If(Settings.Device_Name = "Verifone_M400.4", "master_m400", "master")
    End Function

End Class
End Namespace
