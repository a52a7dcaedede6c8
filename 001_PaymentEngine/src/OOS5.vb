' Wraps a payment device behind several device interfaces, turning gateway command types, device
' names and entry or CVM codes into the strings the payment engine uses. Option Compare Text makes
' every string comparison in the module case-insensitive, including each Select Case below.
' Settings must be assigned through IDevice before Validate_Identifier runs, because validation
' reads it along with the identifier. InstantiateOtherComm makes sure a local engine process is
' listening, launching it when the port is closed. Trans, its wrapper class and P are plain data
' holders whose values are all strings.
Option Compare Text

Namespace PaymentEngine
Module OOS5
    ''' <summary>
    ''' Use Payment Engine 5
    ''' </summary>
    Friend Class Device_OOS5
        Implements IDevice
        Implements IDevice_OtherComm
        Implements IDevice_OOS
        Implements IDevice_Validate
        Implements IDeviceConfig_IsDeprecated

        ''' <summary>
        ''' Backing store for Settings. It stays Nothing until something assigns Settings through
        ''' IDevice.
        ''' </summary>
        Dim _MySettings As PaymentEngineSettings
        ''' <summary>
        ''' Declared Private, so other code can reach it only through the IDevice interface.
        ''' </summary>
        Private Property Settings() As PaymentEngineSettings Implements IDevice.Settings
            Get
                Return _MySettings
            End Get
            Set(ByVal value As PaymentEngineSettings)
                _MySettings = value
            End Set
        End Property

        Private Function GetSerialNumber() As String
            Return ""
        End Function

        ''' <summary>
        ''' Delegates to GetSerialNumber, so the value reported here always matches the value that
        ''' Validate_Identifier checks.
        ''' </summary>
        Public Function Identifier() As String Implements IDevice_Validate.Identifier
            Return GetSerialNumber()
        End Function

        ''' <summary>
        ''' Passes the current Settings and Identifier to the shared OOS validation. If Settings was
        ''' never assigned, Nothing is passed.
        ''' </summary>
        Public Sub Validate_Identifier() Implements IDevice_Validate.Validate_Identifier
            ValidateOOSIdentifier(Settings, Identifier())
        End Sub

        ''' <summary>
        ''' Launches the executable only when the port check on the loopback address reports the
        ''' port closed, so repeated calls do not start a second process while one is already
        ''' listening.
        ''' </summary>
        Friend Sub InstantiateOtherComm() Implements IDevice_OtherComm.InstantiateOtherComm
            If Not ralroRex.xIO.PortOpen(System.Net.IPAddress.Parse("127.0.0.1"), 8123) Then
                ralroRex.xIO.Process_Start("C:\SVN\solvodex\Misc\DalsafenPOS\trunk\PaymentEngine5\PaymentEngine5.exe", "", "", 1000, True)
                ' Blocks the calling thread one more second after the launch call returns, giving
                ' the new process time before anything tries to connect. Without it, an immediate
                ' connection could still find the port closed.
                System.Threading.Thread.Sleep(1000)
            End If
        End Sub

        ''' <summary>
        ''' Returns the fixed text "-1" whatever Command holds.
        ''' </summary>
        Public Function SendCommand(ByVal Command As String) As String Implements IDevice_OOS.SendCommand
            Return "-1"
        End Function

        ''' <summary>
        ''' Every property is a String, so amounts and identifiers are carried as text with no
        ''' parsing or range checks.
        ''' </summary>
        Class Trans
            Public Property Identifier As String
            Public Property Action As String
            Public Property Amount As String
            Public Property Laneid As String
            Public Property Nsf As String
            Public Property Ordernum As String
            Public Property Password As String
            Public Property U_Action As String
            Public Property U_Device As String
            Public Property U_Deviceidlemessage As String
            Public Property U_Devicetype As String
            Public Property UId As String
            Public Property Username As String
        End Class

        ''' <summary>
        ''' The parameterless constructor leaves Trans as Nothing; only the overload below sets it.
        ''' </summary>
        Class MonetraTrans
            Public Property Trans As Trans
            Public Sub New()

            End Sub
            Public Sub New(setTrans As Trans)
                Trans = setTrans
            End Sub
        End Class

        ''' <summary>
        ''' Returns a newly created dictionary, and nothing is added to it before it is returned.
        ''' </summary>
        Public Function Transaction(WorkerBee As ComponentModel.BackgroundWorker, Request As xTransaction.Request, ByVal IsDebit As Boolean) As ralroRex.solvodexDictionary Implements IDevice_OOS.Transaction

            Dim Response As New ralroRex.solvodexDictionary

            Return Response

        End Function

        ''' <summary>
        ''' Maps each supported command type to its engine verb. For example, CC_Credit becomes
        ''' "return" and CC_AuthOnly becomes "preauth". Any other type throws, with the type name in
        ''' the message.
        ''' </summary>
        Private Function GetCommand(ByVal CommandType As ralroRex.xGateway.EnumCommandType) As String
            Select Case CommandType
                Case ralroRex.xGateway.EnumCommandType.CC_Sale
                    Return "sale"
                Case ralroRex.xGateway.EnumCommandType.CC_Credit
                    Return "return"
                Case ralroRex.xGateway.EnumCommandType.Ebtfs_Sale
                    Return "ebtfssale"
                Case ralroRex.xGateway.EnumCommandType.Ebtfs_Return
                    Return "ebtfsreturn"
                Case ralroRex.xGateway.EnumCommandType.Ebtcb_Sale
                    Return "ebtcbsale"
                Case ralroRex.xGateway.EnumCommandType.RefundEBTCash
                    Return "ebtcbcash"
                Case ralroRex.xGateway.EnumCommandType.CC_AuthOnly
                    Return "preauth"
                Case Else
                    Throw New Exception("Unsupported Type: " & CommandType.ToString)
            End Select
        End Function

        ''' <summary>
        ''' Accepts exactly the seven types that GetCommand accepts and maps all of them to
        ''' "txnrequest", so both functions succeed or throw for the same inputs.
        ''' </summary>
        Private Function GetUCommand(ByVal CommandType As ralroRex.xGateway.EnumCommandType) As String
            Select Case CommandType
                Case ralroRex.xGateway.EnumCommandType.CC_Sale,
                    ralroRex.xGateway.EnumCommandType.CC_AuthOnly,
                    ralroRex.xGateway.EnumCommandType.CC_Credit,
                     ralroRex.xGateway.EnumCommandType.Ebtfs_Sale,
                     ralroRex.xGateway.EnumCommandType.Ebtfs_Return,
                     ralroRex.xGateway.EnumCommandType.Ebtcb_Sale,
                     ralroRex.xGateway.EnumCommandType.RefundEBTCash
                    Return "txnrequest"
                Case Else
                    Throw New Exception("Unsupported Type: " & CommandType.ToString)
            End Select
        End Function

        ''' <summary>
        ''' Under Option Compare Text, "verifone_vx805.5" also matches. Any other name throws, with
        ''' the name in the message.
        ''' </summary>
        Private Function GetDeviceType(ByVal DeviceName As String) As String
            If DeviceName = "Verifone_Vx805.5" Then
                Return "verifone_vx"
            Else
                Throw New Exception("Unsupported Device: " & DeviceName)
            End If
        End Function

        ''' <summary>
        ''' This never throws. "unknown", an empty code and any unlisted code all fall through to
        ''' EnumCVM.Unknown.
        ''' </summary>
        Function GetCVM(ByVal CVMCode As String) As ralroRex.xEMV.EnumCVM
            ' Because of Option Compare Text, "PIN" and "Sig" match the lowercase cases too.
            ' "None" returns Unknown explicitly, which gives the same result as the fall-through.
            Select Case CVMCode
                Case "None"
                    Return ralroRex.xEMV.EnumCVM.Unknown
                Case "sig"
                    Return ralroRex.xEMV.EnumCVM.Signature
                Case "pin"
                    Return ralroRex.xEMV.EnumCVM.VerifiedByPin
                Case "pinsig"
                    Return ralroRex.xEMV.EnumCVM.VerifiedByPinAndSignature
                Case "unknown"
                Case Else
            End Select

            Return ralroRex.xEMV.EnumCVM.Unknown
        End Function

        ''' <summary>
        ''' Turns a one-letter entry code into a display label, matched case-insensitively, so "c"
        ''' also gives "Chip". Unlike the command mappers it never throws: any other input,
        ''' including longer strings, yields "Unknown Entry Mode".
        ''' </summary>
        Function GetCardEntryMode(ByVal EntryMode As String) As String
            Select Case EntryMode
                Case "G"
                    Return "Keyed (EMV Fallback)"
                Case "M"
                    Return "Keyed"
                Case "T"
                    Return "Contactless"
                Case "C"
                    Return "Chip"
                Case "F"
                    Return "Swipe (EMV Fallback)"
                Case "R"
                    Return "MSD Contactless"
                Case "S"
                    Return "Swipe"
                Case "I"
                    Return "MICR Check Read"
                Case Else
                    Return "Unknown Entry Mode"
            End Select
        End Function

        ''' <summary>
        ''' Keeps only the digit characters of the computer name and then the last two of them. For
        ''' example, "REG-0123" collects "0123", which is trimmed to "23", while "LANE7" gives "7".
        ''' </summary>
        Private Function GetLaneID() As String
            Dim LaneID As String = ""

            If ralroRex.solvodexCore.ComputerName() <> "" Then
                For Each character As String In ralroRex.solvodexCore.ComputerName().ToCharArray
                    If ralroRex.solvodexCore.IsNumeric_0to9(character) Then
                        LaneID += character
                    End If
                Next
            End If

            ' Trims from the left so the last two digits are kept. Names with two or fewer digits
            ' are returned unchanged.
            If LaneID.Length > 2 Then
                LaneID = LaneID.Substring(LaneID.Length - 2)
            End If

            Return LaneID
        End Function


    End Class

    ''' <summary>
    ''' Holds only public String fields and no logic, so every value it carries stays unparsed text.
    ''' </summary>
    Private Class P
        Public timestamp As String
        Public code As String
        Public batch As String
        Public rcpt_emv_ac As String
        Public rcpt_host_ts As String
        Public rcpt_emv_tvr As String
        Public ttid As String
        Public rcpt_emv_aid As String
        Public merch_proc As String
        Public msoft_code As String
        Public phard_code As String
        Public u_errorcode As String
        Public auth As String
        Public rcpt_emv_cvm As String
        Public rcpt_emv_tsi As String
        Public rcpt_entry_mode As String
        Public cardtype As String
        Public account As String
        Public pclevel As String
        Public rcpt_emv_name As String
        Public verbiage As String
        Public rcpt_emv_actype As String
        Public language As String
        Public item As String
        Public cardholdername As String
    End Class
End Module
End Namespace
