' Holds one PaymentEngineSettings object and lets callers fill in its device connection details,
' either for a serial port or for a network address, through the constructors or Device_Set. The
' device operations then read those settings. Each operation logs on entry and exit. The signature
' methods build an xTransaction.Request that carries this object's Settings; on an exception they
' log it and return an empty string. IsCancelable and ResolveSerialNumberToIp log the exception
' and rethrow it. The device has to be set before any operation is called, because every operation
' reads Settings.
Imports ralroRex
Imports ralroRex.modLogger

Namespace PaymentEngine
    Public Class DeviceFunctions

        ''' <summary>
        ''' Field initializers run before each constructor body, so every overload's Settings.Set
        ''' call acts on this object, which the factory has already built.
        ''' </summary>
        Public Settings As New PaymentEngineSettings(modPaymentEngine.SettingsXml.Factory)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The port, baud, parity and data-bit values arrive as strings and go to Settings.Set
        ''' unparsed, so any conversion or validation happens there.
        ''' </summary>
        Public Sub New(setDevice As String, setComPort As String, setBaud As String, setParity As String, setDataBits As String)
            Settings.Set(setDevice, setComPort, setBaud, setParity, setDataBits)

        End Sub

        Public Sub New(setDevice As String, setIP As String, setPort As String)
            Settings.Set(setDevice, setIP, setPort)
        End Sub

        Public Sub Device_Set(setDevice As String, setComPort As String, setBaud As String, setParity As String, setDataBits As String)
            Settings.Set(setDevice, setComPort, setBaud, setParity, setDataBits)
        End Sub

        Public Sub Device_Set(setDevice As String, setIP As String, setPort As String)
            Settings.Set(setDevice, setIP, setPort)
        End Sub

        ''' <summary>
        ''' Calls the network overload of Set with an empty address and then stores the serial
        ''' number. ResolveSerialNumberToIp later reads these same settings for its lookup.
        ''' </summary>
        Public Sub DeviceSetSerialNumber(setDevice As String, setSerialNumber As String, setPort As String)
            Settings.Set(setDevice, "", setPort)
            Settings.Device_SerialNumber = setSerialNumber

        End Sub

        ''' <summary>
        ''' On any exception this returns an empty string instead of throwing, so a caller sees a
        ''' failure only as that empty result and the log entry.
        ''' </summary>
        Public Function GetSignature(Optional Message As String = "") As String
            Try
                Logger.Log("Enter", "GetSignature")


                ' A new request is built on each call and given this instance's Settings, so
                ' earlier calls to Device_Set decide which device is used.
                Dim req As New xTransaction.Request With {
                    .Settings = Settings
                }

                Return req.GetSignature(Message)

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GetSignature")

                Return ""

            Finally
                Logger.Log("Exit", "GetSignature")
            End Try

        End Function

        ''' <summary>
        ''' This uses the same error rule as GetSignature, returning an empty string on failure.
        ''' Overwrite is True unless the caller passes False.
        ''' </summary>
        Public Function GetSignatureAndSaveToFile(FileName As String, Optional Overwrite As Boolean = True, Optional Message As String = "") As String
            Try
                Logger.Log("Enter", "GetSignatureAndSaveToFile")


                Dim req As New xTransaction.Request With {
                    .Settings = Settings
                }

                Return req.GetSignatureAndSaveToFile(FileName, Overwrite, Message)

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GetSignatureAndSaveToFile")

                Return ""

            Finally
                Logger.Log("Exit", "GetSignatureAndSaveToFile")
            End Try


        End Function

        ''' <summary>
        ''' Unlike the signature methods, this rethrows after logging. The answer depends only on
        ''' Settings.Device_Name.
        ''' </summary>
        Public Function IsCancelable() As Boolean
            Try
                Logger.Log("Enter", "IsCancelable")

                Return modIDevice.IsIDevice_Cancel(Settings.Device_Name)

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "IsCancelable")

                Throw

            Finally
                Logger.Log("Exit", "IsCancelable")
            End Try

        End Function

        ''' <summary>
        ''' The stored IP address is cleared before the lookup, so the request runs without any
        ''' earlier address. The result is whatever GetDeviceData returns, and the remaining
        ''' arguments are passed as zero, Nothing or empty values.
        ''' </summary>
        Public Function ResolveSerialNumberToIp() As String
            Try
                Logger.Log("Enter", "ResolveSerialNumberToIp")

                Settings.Device_IP_Address = ""

                Return modDevice.GetDeviceData(EnumRequestTypes.ResolveSerialNumberToIp, Settings.Merchant_Key, Settings, False, 0D, Nothing, "", Nothing, "")

            Catch ex As Exception
                Logger.LogException(ex, "ResolveSerialNumberToIp")

                Throw

            Finally
                Logger.Log("Exit", "ResolveSerialNumberToIp")
            End Try

        End Function

    End Class

End Namespace
