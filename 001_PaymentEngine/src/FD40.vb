' Builds commands for an FD40 PIN pad and sends them over a USB link shared by the whole module.
' INF, RST and TXS each join tag strings, then Command puts the command header in front of them.
' Run turns the hex text into bytes and passes it to the module-level PinPad port, whose GetData
' frames the message, waits for the acknowledgement and returns the reply. InstantiateOtherComm
' therefore has to run before Run. Swipe and Pin log entry and exit and hand back their results as
' strings.
Imports System.ComponentModel
Imports System.Reflection
Imports ralroRex
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions
Imports PaymentEngine.xUSB.modUSB
Imports PaymentEngine.modPaymentEngine

Namespace PaymentEngine
Module FD40
    ''' <summary>
    ''' Every Device_FD40 instance shares this field. It stays Nothing until InstantiateOtherComm
    ''' assigns it, and each later call to InstantiateOtherComm replaces the port.
    ''' </summary>
    Private PinPad As xUSB.modUSB.xUSBPort

    Friend Class Device_FD40
        Implements IDevice
        Implements IDevice_OtherComm
        Implements IDevice_Swipe
        Implements IDevice_Pin
        Implements IDeviceConfig_IsDeprecated

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

        ''' <summary>
        ''' Sets up the shared USB link that Run uses (it opens on first send), with the device
        ''' timeout for replies.
        ''' </summary>
        Friend Sub InstantiateOtherComm() Implements IDevice_OtherComm.InstantiateOtherComm
            PinPad = New xUSB.modUSB.xUSBPort(MySettings, MySettings.Device_Timeout)
        End Sub

        ''' <summary>
        ''' The result is the hex of Name, then the fixed byte 1E, then the length field that
        ''' HexLength16 derives from Tags, then Tags itself. INF, for example, gives the hex of
        ''' "INF", then 1E, then the length, then the DF8006 tag.
        ''' </summary>
        Private Function Command(ByVal Name As String, ByVal Tags As String) As String
            Return Name.ToHex & " 1E " & Tags.HexLength16 & Tags
        End Function

        Private Function INF() As String
            Dim Tags As String = ""
            Tags += DF8006()
            Return Command("INF", Tags)
        End Function

        Private Function RST(ByVal TerminalNumber As String) As String
            Dim Tags As String = ""
            Tags += EMV_9F1C(TerminalNumber)
            Tags += DF8006()
            Return Command("RST", Tags)
        End Function

        Private Function TXS(ByVal Amount As String) As String
            Dim Tags As String = ""
            Tags += DF8007(Amount)
            Tags += EMV_9C(0)
            Tags += DF8002()
            Tags += DF8006()
            Return Command("TXS", Tags)
        End Function


#Region "        TLVs"
        ''' <summary>
        ''' The declared length is fixed at 08, so the hex form of TerminalNumber must be eight
        ''' bytes long for the tag to agree with its length.
        ''' </summary>
        Private Function EMV_9F1C(ByVal TerminalNumber As String) As String
            Return " 9F1C-08-" & TerminalNumber.ToHex
        End Function
        Private Function EMV_9C(ByVal TransactionType As Byte) As String
            Return " 9C-01-" & TransactionType.ToHex
        End Function
        Private Function DF8002() As String 'Admin Interface 1 (Optional, zeroisable)
            Return " DF8002-01-03 " 'PED on USB Port 1
        End Function
        Private Function DF8006() As String 'This is an Optional Query
            Return " DF8006-01-01 " 'Response O(ptional) or M(andatory)
        End Function
        Private Function DF8007(ByVal Amount As String) As String 'Terminal Amount
            Return " DF8007-06-<00 00 00 00 01 01>"
        End Function
#End Region

        ''' <summary>
        ''' Prints the outgoing bytes to the console, sends them and waits for the unframed reply.
        ''' The console line labels the reply with its first seven ASCII characters, and the message
        ''' box blocks until the user closes it.
        ''' </summary>
        Private Sub Run(ByVal Hex As String)
            Console.WriteLine("Command: " & Hex.HexToBytes.ToHex)
            Dim Result As String = PinPad.GetData(Hex.HexToBytes).ToHex
            Console.WriteLine("Result:  [{0}] {1}".F(Result.HexToAscii.xLeft(7), Result))
            MsgBox(Result & vbNewLine & Result.HexToAscii)
        End Sub

        '*************************************
        '* Swipe usage
        '*************************************
        Public Function Swipe(ByVal WorkerBee As BackgroundWorker, ByVal Amount As Decimal) As String Implements IDevice_Swipe.Swipe
            ' Any exception raised inside the Try is logged and reaches the caller as "-1" rather
            ' than being thrown. The Finally logs Exit whichever way the method leaves.
            Try
                Logger.Log("Enter")


                Return "-1"
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Return "-1"
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        '*************************************
        '* Pin usage
        '*************************************
        Public Function Pin(ByVal WorkerBee As BackgroundWorker, ByVal Amount As Decimal, ByVal CardNumber As String, ByVal isCardNumberEncrypted As Boolean, ByVal Command As String) As String Implements IDevice_Pin.Pin
            ' Follows the same logging pattern as Swipe, but a caught exception comes back as an
            ' empty string instead of "-1".
            Try
                Logger.Log("Enter")


                Return "-1"
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Return ""
            Finally
                Logger.Log("Exit")
            End Try
        End Function

    End Class
End Module
End Namespace
