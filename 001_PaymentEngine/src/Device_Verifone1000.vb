Namespace PaymentEngine
Module Verifone1000
    ''' <summary>
    ''' Verifone 1000 - Deprecated
    ''' </summary>
    Partial Friend Class Device_Verifone1000
        Implements IDevice,
                           IDevice_Serial, IDevice_Pin, IDevice_Cancel, IDeviceConfig_IsDeprecated
        ''' <summary>
        ''' Settings is implemented privately, so callers reach it only through IDevice.
        ''' </summary>
        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        ''' <summary>
        ''' "72" stops the pad's current prompt.
        ''' </summary>
        Private Shared ReadOnly CancelCommand As Byte() = "72".ToBytes_UTF8

        ''' <summary>
        ''' Opens the serial link (STX/ETX framed, acknowledged) and keeps it for these settings.
        ''' </summary>
        Public Sub InstantiateSerial() Implements IDevice_Serial.InstantiateSerial
            If MySettings.Internal.Debug_Comm_V2 Then
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort_v2(MySettings, True, True, CancelCommand))
            Else
                TryAddOrUpdatePinPad(MySettings, New xSerial.xSerialPort(MySettings, True, True, CancelCommand))
            End If
        End Sub

        ''' <summary>
        ''' Asks for the PIN for the card and amount ("70", card number, FS, amount) and returns the
        ''' PIN block and KSN of the reply ("71").
        ''' </summary>
        Public Function Pin(workerBee As System.ComponentModel.BackgroundWorker, amount As Decimal, cardNumber As String, isCardNumberEncrypted As Boolean, command As String) As String Implements IDevice_Pin.Pin
            workerBee.Verify
            Return xSerial.ParsePin(PinPad(MySettings).GetData($"70{cardNumber}{FS}{amount:0.00}", MySettings.Device_Timeout))
        End Function

        Public Function TryCancelRequest() As Boolean Implements IDevice_Cancel.TryCancelRequest
            Try
                PinPad(MySettings).Send(CancelCommand)
                Return True
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "TryCancelRequest")
                Return False
            End Try
        End Function
    End Class
End Module
End Namespace
