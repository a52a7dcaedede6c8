Imports ralroRex

Namespace PaymentEngine
Module PVM
    ''' <summary>
    ''' PVM - Deprecated
    ''' </summary>
    Partial Friend Class Device_PVM
        Implements IDevice,
                           IDevice_IP, IDevice_OOS, IDevice_InternalReceiptHandling,
                           IDevice_Cancel, IDevice_Validate, IDeviceConfig_IsDeprecated

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        ''' <summary>
        ''' The host is initialized before the pinpad, and the final sleep blocks the calling thread
        ''' for ten seconds.
        ''' </summary>
        Private Sub InitializeDevice()
            Logger.Log("HOST", "InitializeDevice")
            SendCommand("INITHOST")
            Logger.Log("PINPAD", "InitializeDevice")
            SendCommand("INITPINPAD")
            Threading.Thread.Sleep(10000)
        End Sub

        ''' <summary>
        ''' The reply is parsed as XML and only its ResultText entry is returned. On any error the
        ''' exception is logged and the logger's returned exception is thrown. The exit entry is
        ''' logged either way.
        ''' </summary>
        Public Function SendCommand(Command As String) As String Implements IDevice_OOS.SendCommand
            Try
                Logger.Log("Enter", "SendCommand")

                Dim _XML As New solvodexDictionary
                _XML.FromXML(PVM_GetText(Command, Nothing).ToString)
                Return _XML("ResultText")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "SendCommand")
            Finally
                Logger.Log("Exit", "SendCommand")
            End Try
        End Function


        ''' <summary>
        ''' Maps each command type to the terminal's command text. EBTFoodVoid and EBTCashVoid both
        ''' send EBTVOID, and any type not listed throws.
        ''' </summary>
        Private Function GetCommand(CommandType As xGateway.EnumCommandType) As String
            Select Case CommandType
                Case xGateway.EnumCommandType.CC_Sale
                    Return "CCSALE"
                Case xGateway.EnumCommandType.CC_Void
                    Return "CCVOID"
                Case xGateway.EnumCommandType.CC_Credit
                    Return "CCREFUND"
                Case xGateway.EnumCommandType.Ebtfs_Sale
                    Return "EBTFOODSALE"
                Case xGateway.EnumCommandType.Ebtfs_Return
                    Return "EBTFOODREFUND"
                Case xGateway.EnumCommandType.Ebtfs_Balance
                    Return "EBTFOODBALANCE"
                Case xGateway.EnumCommandType.Ebtfs_Voucher
                    Return "EBTFOODVOUCHERSALE"
                Case xGateway.EnumCommandType.Ebtfs_Void
                    Return "EBTVOID"
                Case xGateway.EnumCommandType.Ebtcb_Cash
                    Return "EBTWITHDRAWAL"
                Case xGateway.EnumCommandType.Ebtcb_Sale
                    Return "EBTCASHSALE"
                Case xGateway.EnumCommandType.Ebtcb_Balance
                    Return "EBTCASHBALANCE"
                Case xGateway.EnumCommandType.Ebtcb_Void
                    Return "EBTVOID"
                Case xGateway.EnumCommandType.CC_Settle
                    Return "BATCHCLOSE"
                Case Else
                    Throw (New Exception("Unsupported Type: " & CommandType.ToString))
            End Select
        End Function
        Public Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "9001"
        End Function

        ''' <summary>
        ''' Every reply field is held as text, including the amount and the error code.
        ''' </summary>
        Private Class P
            Public AuthAmt As String
            Public Authorization As String
            Public CardNumber As String
            Public ErrorCode As String
            Public Result As String
            Public Receipt As String
            Public ReceiptCustomer As String
            Public RecNum As String
            Public ResultText As String
            Public CardType As String
        End Class
    End Class
End Module
End Namespace
