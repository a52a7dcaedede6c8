' Implements the device side of a payment terminal reached over IP. It hex-encodes outbound
' command packets, decodes inbound frames into small response classes, and decides from stored
' device variables whether preferred-AID lists, PIN-bypass settings or other setup steps need
' loading. Assigning Settings must happen before anything that reads or writes device variables,
' because that setter is the only place the GetVar and SetVar delegates are chosen. Device type is
' derived from the settings name and flags and cached in the settings under a hash of its inputs.
' Option Compare Text makes every string =, <> and Select Case comparison in this file
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports PaymentEngine.Ewic
Imports ralroRex

Namespace PaymentEngine
Partial Class Device_XPI_Core
    Implements IDevice
    Implements IDevice_Serial
    Implements IDevice_IP
    Implements IDeviceIpVerifySerialNumber
    Implements IDevice_Swipe
    Implements IDevice_Pin
    Implements IDevice_Cancel
    Implements IDevice_Welcome
    Implements IDevice_ShowMessage
    Implements IDevice_CloseConnection
    Implements IDevice_Passthrough
    Implements IDevice_Validate
    Implements IDevice_Cashback
    Implements IDevice_TipPrompt
    Implements IDeviceKeyed
#Region "Member Variables"
    Protected Const MaxCommandRetries As Integer = 3
    ''' <summary>
    ''' Reads a named device variable; bound in the Settings setter. Until Settings is assigned it
    ''' is Nothing, so ShouldRunDCommands, the preferred-AID checks and ShouldLoadOnlinePin would
    ''' throw NullReferenceException. Those throws are caught only in the methods that catch
    ''' exceptions.
    ''' </summary>
    Dim GetVar As Func(Of String, String)
    ''' <summary>
    ''' Writes a named device variable; bound together with GetVar so reads and writes go through
    ''' the same device family's commands.
    ''' </summary>
    Dim SetVar As Action(Of String, String)
    ''' <summary>
    ''' Fixed by the constructor. It selects the connection options in GetPinPadConnectionDetails,
    ''' the removal prompt in SwipeFallback and the single-field versus two-field layout in I02.
    ''' </summary>
    Dim MyIsMx As Boolean
    Dim MyEnableEMV As Boolean

    ''' <summary>
    ''' Passed to S23, which writes the numeric value after a literal "0", so TipEntry (5) goes out
    ''' as "05" and ConfirmTotalAmount (7) as "07".
    ''' </summary>
    Public Enum PromptIndexArray
        ConfirmTransactionAmount = 1
        SelectAccount = 2
        EnterOnlinePIN = 3
        Cashback = 4
        TipEntry = 5
        SurchargeFee = 6
        ConfirmTotalAmount = 7
    End Enum

    Public Enum TipEntryOptions
        PresetDollar = 1
        PresetPercentage = 2
        EnterTipAmount = 3
    End Enum

    ''' <summary>
    ''' Backing store for Settings. It is written only by the setter, which binds the variable
    ''' delegates first.
    ''' </summary>
    Private _MySettings As PaymentEngineSettings

    Private Shared Mx800_OldOSVersions As String() = {"RFS00016", "RFS00017"}
    Private Shared Mx800_CurrentOSVersion As String = "RFS00018"
    Private Shared Mx900_OldOSVersions As String() = {"RFS20120625", "RFS20120625-SC-1.0.0", "RFS20120625-SC-2.0.0", "RFS20120625-SC-3.0.0", "RFS30140200", "RFS30250200", "RFS30250600"}
    Private Shared Mx900_CurrentOSVersion As String = "RFS30251000"
    Private Shared Mx900_CurrentCtlsVersion As String = "vos-ctls-4-1.30.00a6"
    ''' <summary>
    ''' Compared with the device's ctls_fw variable in ContactlessFirmwareUpdateAvailable. Any
    ''' difference, including an empty read, counts as an update being available.
    ''' </summary>
    Private Shared MyCurrentCtlsFwVersion As String = "mx900_ctls_4_011609"
#End Region

    ''' <summary>
    ''' Both flags are fixed for the life of the instance. Settings is supplied separately through
    ''' the IDevice.Settings property.
    ''' </summary>
    Sub New(IsMx As Boolean, EnableEMV As Boolean)
        Me.MyIsMx = IsMx
        Me.MyEnableEMV = EnableEMV
    End Sub

    ''' <summary>
    ''' Exposed only through IDevice.Settings. The setter chooses the variable-access delegates from
    ''' the device name before storing the settings object.
    ''' </summary>
    Private Property Settings As PaymentEngineSettings Implements IDevice.Settings
        Get
            Return _MySettings
        End Get
        Set(value As PaymentEngineSettings)
            ' Names beginning with the vx prefix read through XpiGetVar and write through
            ' VxSetVar; every other name uses the Mx pair. If Device_Name is Nothing, ToLower
            ' throws before anything is assigned, so both the old delegates and the old settings
            ' stay in place.
            If value.Device_Name.ToLower.StartsWith("verifone_vx") Then
                GetVar = AddressOf XpiGetVar
                SetVar = AddressOf VxSetVar
            Else
                GetVar = AddressOf MxGetVar
                SetVar = AddressOf MxSetVar
            End If
            _MySettings = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the transport object from the settings and the family flag.
    ''' ClearSocketBufferOnConnect is on for Mx or for names IsEngageDeviceName accepts, the
    ''' network-stream option follows isMx only, and the TcpClient option is always off. Ending is
    ''' the UTF-8 bytes of the two characters "72", passed unchanged. Debug_Comm_V2 picks IP_v2 over
    ''' IP with identical arguments.
    ''' </summary>
    Private Shared Function GetPinPadConnectionDetails(settings As PaymentEngineSettings, isMx As Boolean) As IComm
        Dim ClearSocketBufferOnConnect As Boolean = isMx OrElse modDeviceNames.IsEngageDeviceName(settings.Device_Name)
        Dim UseTcpClient As Boolean = False
        Dim UseNetworkStream As Boolean = isMx
        Dim Ending As Byte() = "72".ToBytes_UTF8

        If settings.Internal.Debug_Comm_V2 Then
            Return New xIP.IP_v2(settings, ClearSocketBufferOnConnect, UseTcpClient, UseNetworkStream, Ending)
        Else
            Return New xIP.IP(settings, ClearSocketBufferOnConnect, UseTcpClient, UseNetworkStream, Ending)
        End If
    End Function


    ''' <summary>
    ''' Sends "E10" followed by the mode text as the command, with the key index as decimal text for
    ''' the data. For example, mode "1" with index 2 sends command "E101" and data "2". Failures are
    ''' logged and rethrown with their original stack.
    ''' </summary>
    Private Sub SetEncryptionMode(EncryptionMode As String, Optional EncryptionKeyIndex As Integer = 0)
        Try
            Logger.Log("Enter")

            Dim Command As String = $"E10{EncryptionMode}"
            Me.MxSend(Command, EncryptionKeyIndex.ToString)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    ''' <summary>
    ''' Returns a text box layout for the listed model names; both groups share the same flag set
    ''' and font list. Option Compare Text makes the Select Case match names in any letter case. Any
    ''' unlisted name throws, so callers must only use this for the two model groups.
    ''' </summary>
    Private Function GetDefaultDisplayTextOptions(DeviceName As String) As FormAgentClient.DisplayTextOptions
        Dim ReturnValue As New FormAgentClient.DisplayTextOptions
        Dim OptionFlags As FormAgentClient.DisplayTextOptionFlags = FormAgentClient.DisplayTextOptionFlags.Visible _
                                                                    Or FormAgentClient.DisplayTextOptionFlags.StripLeadingBlanks _
                                                                    Or FormAgentClient.DisplayTextOptionFlags.WrapText _
                                                                    Or FormAgentClient.DisplayTextOptionFlags.TransparentBackground
        Select Case DeviceName
            Case "Verifone_Mx860", "Verifone_Mx860.4", "Verifone_Mx860.7", "Verifone_Mx915", "Verifone_Mx915.4", "Verifone_Mx915.7"
                ReturnValue.X = 55
                ReturnValue.Y = 90
                ReturnValue.Height = 45
                ReturnValue.Width = 370
                ReturnValue.FontSize = 36
                ReturnValue.OptionFlags = OptionFlags
                ReturnValue.Fonts = {"Calibri"}
            Case "Verifone_Mx925", "Verifone_Mx925.4", "Verifone_Mx925.7"
                ReturnValue.X = 165
                ReturnValue.Y = 160
                ReturnValue.Height = 60
                ReturnValue.Width = 480
                ReturnValue.FontSize = 48
                ReturnValue.OptionFlags = OptionFlags
                ReturnValue.Fonts = {"Calibri"}
            Case Else
                Throw New Exception("Device not supported")
        End Select

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lists the tags from the auth list, then the settlement list, that have no "xTag"+tag key in
    ''' Data, joined by single spaces. For example, if Data holds "xTag9F02", tag 9F02 is left out.
    ''' When Data is Nothing, the empty dictionary created first means every listed tag is returned.
    ''' </summary>
    Public Function GetRequiredTagsString(Data As solvodexDictionary) As String
        Try
            Logger.Log("Enter")

            Dim d As New solvodexDictionary
            ' Works on what ToCopy returns rather than on Data, so the lookups below never touch
            ' the caller's dictionary.
            If Data IsNot Nothing Then d = Data.ToCopy(True)

            Dim RequiredTags As New solvodexList
            For Each Tag In xEMV.RequiredTags_FD_Auth
                If d Is Nothing OrElse (d IsNot Nothing AndAlso Not d.ContainsKey("xTag" & Tag)) Then
                    RequiredTags.Add(Tag)
                End If
            Next

            For Each Tag In xEMV.RequiredTags_FD_Settlement
                If d Is Nothing OrElse (d IsNot Nothing AndAlso Not d.ContainsKey("xTag" & Tag)) Then
                    RequiredTags.Add(Tag)
                End If
            Next

            Return Nz(RequiredTags.ToJoin(" "))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function


    ''' <summary>
    ''' Used after a chip read fails. It first asks for the card to be removed (with a swipe prompt
    ''' only on Mx), then runs a swipe with 0 and False, flattens the result to a field dictionary
    ''' and adds xPOSEntryMode "80" before returning it.
    ''' </summary>
    Private Function SwipeFallback(workerBee As BackgroundWorker, request As xTransaction.Request) As solvodexDictionary
        Try
            Logger.Log("Enter")
            If MyIsMx Then
                RemoveCard_EMV("Swipe Card After Removal", "", False)
            Else
                RemoveCard_EMV("", "", False)
            End If

            ' Swipe's result is converted with the Fields list type, so only field members end up
            ' as keys in the returned dictionary.
            Dim ReturnValue As solvodexDictionary = Swipe(workerBee, request, 0, False).ToDictionary(solvodexDictionary.EnumListTypes.Fields).ToCopy(True)

            ReturnValue.Add("xPOSEntryMode", "80")

            Return ReturnValue
        Catch ex As Exception
            Logger.LogException(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' A command starting with ewic or ebt, in any case, decides the slot before the card number is
    ''' looked at. For example, "EBT_Sale" gives "ebt". A Nothing command makes both ?. checks yield
    ''' Nothing, which If treats as False, so the card type lookup is used.
    ''' </summary>
    Private Function GetSlotType(CardNumber As String, Command As String) As String
        Try
            Logger.Log("Enter")
            Dim ReturnValue As String = ""

            If Command?.ToLower().StartsWith("ewic") Then
                ReturnValue = "ewic"
            ElseIf Command?.ToLower().StartsWith("ebt") Then
                ReturnValue = "ebt"
            Else
                ReturnValue = Nz(CreditCards.CreditCardType(CardNumber))
            End If

            Return ReturnValue.ToLower
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Asks solvodexParse whether the input is a magstripe, parses it as one or as a bare number
    ''' accordingly, and returns only the card number. Nz covers a missing result.
    ''' </summary>
    Friend Function GetCreditCardNumber(CardNumberOrMagstripe As String) As String
        Try
            Logger.Log("Enter")

            Return Nz(solvodexParse.solvodexParse.CreditCard(CardNumberOrMagstripe, solvodexParse.solvodexParse.IsMagstripe(CardNumberOrMagstripe)).CardNumber)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Only the three 99-packet codes are mapped; any other value throws, so callers must pass an
    ''' error type already read from such a packet.
    ''' </summary>
    Private Function Get99ResponseErrorMessage(ErrorType As String) As String
        Select Case ErrorType
            Case "E97"
                Return "Device Battery Low (E97)."
            Case "E98"
                Return "Invalid Command (E98)."
            Case "E99"
                Return "Device Busy (E99)."
            Case Else
                Throw New Exception($"Invalid 99 Packet ErrorType: ({ErrorType}).")
        End Select
    End Function

#Region "Response Data Encoding Functions"
    ''' <summary>
    ''' Wraps hex data as "&lt;C1 n hex&gt;", where n is HexLength8 of the data. The tag text comes
    ''' from the method's own name through reflection, so renaming this method changes the bytes put
    ''' on the wire; the same holds for every builder below that uses GetCurrentMethod.
    ''' </summary>
    Private Function C1(HexData As String) As String
        Return "<" & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & HexData.HexLength8 & " " & HexData & ">"
    End Function
    ''' <summary>
    ''' Same wrapping as C1 but tagged with the name E1; C36 uses it to carry a tag list.
    ''' </summary>
    Private Function E1(HexData As String) As String
        Return "<" & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & HexData.HexLength8 & " " & HexData & ">"
    End Function
    ''' <summary>
    ''' Returns only the hex of the method name, with no length or payload.
    ''' </summary>
    Private Function E06() As String
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex
    End Function
#End Region
#Region "Request Data Encoding Functions"
    ''' <summary>
    ''' Concatenates ten C1 fields: fixed values, the date and time from one NowLambda reading (so
    ''' both come from the same instant), the transaction type, the amount and the contactless type.
    ''' The result is prefixed with the hex name and HexLength16 of the body.
    ''' </summary>
    Private Function C30(Amount As Decimal, ContactlessTransactionType As String, transactionType As String) As String
        Dim d = NowLambda()
        Dim ReturnValue As String = ""
        ReturnValue &= C1("78")
        ReturnValue &= C1("00")
        ReturnValue &= C1(d.ToString("yy-MM-dd")) 'xTag9A = Date
        ReturnValue &= C1(d.ToString("HH-mm-ss")) 'xTag9F21 = Time
        ReturnValue &= C1(transactionType)
        ReturnValue &= C1("31")
        ReturnValue &= C1("")
        ' The amount is rounded to cents, multiplied by 100 and written as uppercase hex. For
        ' example, 12.34 becomes 1234 and then "4D2", which PadLeftHex pads.
        ReturnValue &= C1(NzLng(NzDec_Round(Amount, 2, 0) * 100).ToString("X").PadLeftHex()) 'xTag9F02 = Amount (hex)
        ReturnValue &= C1("00")
        ReturnValue &= C1(ContactlessTransactionType)
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue.HexLength16 & ReturnValue
    End Function
    ''' <summary>
    ''' Packs the space-separated tag list into one E1 field, then prefixes it with the hex name and
    ''' HexLength16 like C30.
    ''' </summary>
    Private Function C36(Tags As String) As String
        Dim ReturnValue As String = ""
        ReturnValue &= E1(Tags)
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue.HexLength16 & ReturnValue
    End Function
    ''' <summary>
    ''' Unlike C30 and C36, this writes no length after the name. The amount in cents is padded to
    ''' 12 digits, so 5.00 becomes "000000000500" inside tag 9F02 before the whole tag is
    ''' hex-encoded.
    ''' </summary>
    Private Function C21(Amount As Decimal) As String
        Dim ReturnValue As String = ""
        ReturnValue &= "01".ToHex
        ReturnValue &= xEMV.BuildTag("9F02", Nz(NzInt(NzDec_Round(Amount, 2, 0) * 100, 0), "").PadLeft(12, "0"c), 3).ToHex
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    ''' <summary>
    ''' The separators "-", "-&lt;" and "&gt;" are appended as plain text while each field is
    ''' hex-encoded. The length field counts bytes of the decoded script: "AABB" gives 2, written
    ''' "002". The script text itself is then hex-encoded again as characters.
    ''' </summary>
    Private Function C25(ScriptTagName As String, ScriptTagData As String) As String
        Dim ReturnValue As String = ""
        ReturnValue &= ScriptTagName.ToHex
        ReturnValue &= "-" & 0.ToString("0").ToHex
        ReturnValue &= "-" & 1.ToString("00").ToHex
        ReturnValue &= "-<" & ScriptTagData.HexToBytes.Length.ToString("000").ToHex & ">"
        ReturnValue &= "-<" & ScriptTagData.ToHex & ">"
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    ''' <summary>
    ''' Always starts with "1". On Mx both lines become one FS-led field, trimmed and cut to 40
    ''' characters, so "TOTAL" and "$5.00" give FS+"TOTAL $5.00". Other devices get one FS-led field
    ''' per non-empty line, each cut to 16 characters. With both lines empty, only "1" is sent.
    ''' </summary>
    Private Function I02(Optional Line1 As String = "", Optional Line2 As String = "") As String
        Dim ReturnValue As String = ""
        ReturnValue &= "1".ToHex
        If MyIsMx Then
            If Line1 & Line2 <> "" Then
                ReturnValue &= (xControlCodes.FS & Trim(Line1 & " " & Line2).xLeft(40)).ToHex
            End If
        Else
            If Line1 <> "" Then ReturnValue &= (xControlCodes.FS & Line1.xLeft(16)).ToHex
            If Line2 <> "" Then ReturnValue &= (xControlCodes.FS & Line2.xLeft(16)).ToHex
        End If
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    Private Function I05() As String
        Dim ReturnValue As String = ""
        ReturnValue &= "0".ToHex
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    ''' <summary>
    ''' Two caller bytes, then byte 28 (the ASCII file separator) and "0", each hex-encoded behind
    ''' the hex name.
    ''' </summary>
    Private Function S00(ScreenDirective As Byte, EMV_Fallback As Byte) As String
        Dim ReturnValue As String = ""
        ReturnValue &= ScreenDirective.ToHex
        ReturnValue &= EMV_Fallback.ToHex
        ReturnValue &= CByte(28).ToHex
        ReturnValue &= "0".ToHex
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    ''' <summary>
    ''' Each of the four lines is closed by FS even when empty, so the device always sees four text
    ''' fields. The timeout is zero-padded to five digits, so 60 becomes "00060".
    ''' </summary>
    Private Function S14(Line1 As String, Optional Line2 As String = "", Optional Line3 As String = "", Optional Line4 As String = "", Optional Timeout As Integer = 60) As String
        Dim ReturnValue As String = ""
        ReturnValue &= (Line1 & xControlCodes.FS).ToHex
        ReturnValue &= (Line2 & xControlCodes.FS).ToHex
        ReturnValue &= (Line3 & xControlCodes.FS).ToHex
        ReturnValue &= (Line4 & xControlCodes.FS).ToHex
        ReturnValue &= Timeout.ToString("00000").ToHex
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function

    ''' <summary>
    ''' Unlike most builders, the "S16" prefix here is part of the text that gets hex-encoded. The
    ''' layout is track type, FS, four flag characters, FS, expiration flag, FS, expected track, FS,
    ''' timeout. Only the idle screen and Luhn flags vary. The timeout is padded to three digits, so
    ''' 45 becomes "045", while 1000 would widen the field to four digits.
    ''' </summary>
    Private Shared Function S16SwipeOnly(timeoutSeconds As Integer, doLuhnCheck As Boolean, Optional displayIdleScreen As Boolean = True) As String
        Dim TrackDataTypes As String = "0"
        Dim DisplayIdleScreenFlag As String = If(displayIdleScreen, "1", "0")
        Dim InputCorrectPan As String = "0"
        Dim ValidateCardNumber As String = If(doLuhnCheck, "1", "0")
        Dim ValidateCardNumberLine2 As String = "2"
        Dim ValidateExpiration As String = "0"
        Dim ExpectedTrack As String = "1"

        Dim TimeoutSec As String = timeoutSeconds.ToString("000")
        Return $"S16{TrackDataTypes}{xControlCodes.FS}{DisplayIdleScreenFlag}{InputCorrectPan}{ValidateCardNumber}{ValidateCardNumberLine2}{xControlCodes.FS}{ValidateExpiration}{xControlCodes.FS}{ExpectedTrack}{xControlCodes.FS}{TimeoutSec}".ToHex
    End Function


    ''' <summary>
    ''' Same layout as S16SwipeOnly, but InputCorrectPan is "1" and the second validation flag is
    ''' "1". The expiration flag becomes "1" when CVV is required and "2" otherwise.
    ''' </summary>
    Private Function S16Legacy(requireCvv As Boolean, timeoutSeconds As Integer, doLuhnCheck As Boolean) As String

        Dim TrackDataTypes As String = "0" 'PC-240
        Dim DisplayIdleScreen As String = "1"
        Dim InputCorrectPan As String = "1" 'PC-240
        Dim ValidateCardNumber As String = If(doLuhnCheck, "1", "0") 'PC-240
        Dim ValidateCardNumberLine2 As String = "1"
        Dim ValidateExpiration As String = If(requireCvv, "1", "2")
        Dim ExpectedTrack As String = "1"
        Dim TimeoutSec As String = timeoutSeconds.ToString("000")
        Return $"S16{TrackDataTypes}{xControlCodes.FS}{DisplayIdleScreen}{InputCorrectPan}{ValidateCardNumber}{ValidateCardNumberLine2}{xControlCodes.FS}{ValidateExpiration}{xControlCodes.FS}{ExpectedTrack}{xControlCodes.FS}{TimeoutSec}".ToHex
    End Function

    ''' <param name="timeoutSeconds">Suggested value: 90 (oos says 45s)</param>
    Private Shared Function S16GetCardNumber(timeoutSeconds As Integer, doLuhnCheck As Boolean) As String
        ' Same layout again, with InputCorrectPan and the expiration flag both "0" and the idle
        ' screen always on. Only the Luhn flag and the timeout vary.
        Dim TrackDataTypes As String = "0"
        Dim DisplayIdleScreen As String = "1"
        Dim InputCorrectPan As String = "0"
        Dim ValidateCardNumber As String = If(doLuhnCheck, "1", "0")
        Dim ValidateCardNumberLine2 As String = "1"
        Dim ValidateExpiration As String = "0"
        Dim ExpectedTrack As String = "1"
        Dim TimeoutSec As String = timeoutSeconds.ToString("000")
        Return $"S16{TrackDataTypes}{xControlCodes.FS}{DisplayIdleScreen}{InputCorrectPan}{ValidateCardNumber}{ValidateCardNumberLine2}{xControlCodes.FS}{ValidateExpiration}{xControlCodes.FS}{ExpectedTrack}{xControlCodes.FS}{TimeoutSec}".ToHex
    End Function

    ''' <summary>
    ''' Display a Verifone Pay At Table Menu Screen
    ''' </summary>
    ''' <param name="Amount"></param>
    ''' <param name="PromptForTip"></param>
    ''' <param name="PromptForCashback"></param>
    Private Function S21(Amount As Decimal, PromptForTip As Boolean, PromptForCashback As Boolean, PromptForSurcharge As Boolean, SurchargeAmount As Decimal) As String
        Dim PrintBatchTotals As String = "0"
        Dim TransactionAmount As String = Amount.ToString("0.00")
        Dim ShowTip As String = If(PromptForTip, "1", "0")
        Dim ShowCashback As String = If(PromptForCashback, "1", "0")
        Dim ShowSurchargeFee As String = If(PromptForSurcharge, "1", "0")
        Dim SurchargeFee As Decimal = SurchargeAmount

        Return System.Reflection.MethodBase.GetCurrentMethod().Name & PrintBatchTotals & TransactionAmount & xControlCodes.FS & ShowTip & ShowCashback & ShowSurchargeFee & xControlCodes.FS & SurchargeFee
    End Function
    ''' <summary>
    ''' Display A Verifone Post-Transaction Menu Screen
    ''' </summary>
    ''' <param name="amount">6</param>
    ''' <param name="promptOption">Confirm transaction amount Select account? Enter Online PIN? (Debit Only) Cash Back? (Debit Only) Enter Tip (Credit Only)</param>
    ''' <param name="transactionId">1</param>
    ''' <param name="tipPresetDollarAmount">3</param>
    ''' <param name="accountNumber">5</param>
    ''' <param name="tipPresetPercentageAmount">4</param>
    Private Shared Function S23(amount As Decimal, promptOption As PromptIndexArray, accountNumber As String, Optional transactionId As String = "1", Optional tipPresetDollarAmount As String = "", Optional tipPresetPercentageAmount As String = "") As String
        ' Builds a plain-text S23 frame from nine FS-separated fields. The preset field becomes
        ' "1*dollar*percent" only when both presets are present, for example "1*2*15", and "0"
        ' when either is missing. The amount uses default Decimal formatting.
        Dim PrintBatchTotals As String = "0"
        Dim dollar_percentage As String = $"1*{tipPresetDollarAmount}*{tipPresetPercentageAmount}"
        If tipPresetDollarAmount.IsNullOrEmpty OrElse tipPresetPercentageAmount.IsNullOrEmpty Then
            dollar_percentage = "0"
        End If

        Return $"S23{PrintBatchTotals}{xControlCodes.FS}{transactionId}{xControlCodes.FS}0{Convert.ToInt16(promptOption).ToString}{xControlCodes.FS}{amount}{xControlCodes.FS}{accountNumber}{xControlCodes.FS}{dollar_percentage}{xControlCodes.FS}0{xControlCodes.FS}1{xControlCodes.FS}0"
    End Function
    ''' <summary>
    ''' Three C1 fields: "00", the amount in cents as hex (same conversion as C30) and "00". They
    ''' are prefixed with the hex name and HexLength16 of the body.
    ''' </summary>
    Private Function U00(Amount As Decimal) As String
        Dim ReturnValue As String = ""
        ReturnValue &= C1("00") 'xTag9F04 = 00
        ReturnValue &= C1(NzLng(NzDec_Round(Amount, 2, 0) * 100).ToString("X").PadLeftHex()) 'xTag9F02 = Amount (hex)
        ReturnValue &= C1("00") 'xTag9C = 00
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue.HexLength16 & ReturnValue
    End Function
    ''' <summary>
    ''' Each AID becomes a C1 field holding a 4F tag with its HexLength8 length. The outer prefix
    ''' uses HexLength8, not HexLength16. An empty list sends just the name and the length of an
    ''' empty body.
    ''' </summary>
    Private Function U01(AIDs As List(Of String)) As String
        Dim ReturnValue As String = ""
        For Each aidHex In AIDs
            ReturnValue &= C1("4F" & aidHex.HexLength8 & aidHex)
        Next
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue.HexLength8 & ReturnValue
    End Function
    ''' <summary>
    ''' The method name, including the "_9FA006" suffix, is what gets hex-encoded as the command.
    ''' The body is tag 9FA006 with HexLength8 and a single byte 1.
    ''' </summary>
    Private Function U02_9FA006() As String
        Dim ReturnValue As String = CByte(1).ToHex
        ReturnValue = "9FA006" & ReturnValue.HexLength8 & ReturnValue
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function
    ''' <summary>
    ''' Same shape as U02_9FA006, carrying the hex of the text "I-----" under tag 9FA007.
    ''' </summary>
    Private Function U02_9FA007() As String
        Dim ReturnValue As String = "I-----".ToHex
        ReturnValue = "9FA007" & ReturnValue.HexLength8 & ReturnValue
        Return System.Reflection.MethodBase.GetCurrentMethod().Name.ToHex & ReturnValue
    End Function

#End Region

    ''' <summary>
    ''' Overridable, so a subclass can report a different port.
    ''' </summary>
    Public Overridable Function DefaultPort() As String Implements IDevice_IP.DefaultPort
        Return "9001"
    End Function

    ''' <summary>
    ''' Gives local text for the private 999x codes and defers every other code to the shared Ewic
    ''' message table.
    ''' </summary>
    Private Function GetErrorCodeMessage(ErrorCode As Ewic.modEnums.EnumWSPIReturnCode) As String
        Select Case ErrorCode
            Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9998
                Return "No state modules installed"
            Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9997
                Return "Inserted card does not belong to any state module"
            Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9996
                Return "State mismatch in the WIC message"
            Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9995
                Return "No active state module to forward"
            Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9994
                Return "Timeout waiting for card to be inserted"
            Case Else
                Return Ewic.modEnums.GetErrorCodeMessage(ErrorCode)
        End Select
    End Function

    ''' <summary>
    ''' Overrides the text for result codes _04 and _05 only; other codes use the shared Ewic table.
    ''' </summary>
    Friend Function GetPinResultMessage(pinResultCode As Ewic.modEnums.EnumPinResultCode) As String
        Select Case pinResultCode
            Case Ewic.modEnums.EnumPinResultCode._04
                Return "The original balances were not restored due to the unavailability of reversible data"
            Case Ewic.modEnums.EnumPinResultCode._05
                Return "The original balances were not restored due to the length of the request being incorrect"
            Case Else
                Return Ewic.modEnums.GetPinResultMessage(pinResultCode)
        End Select
    End Function

    ''' <summary>
    ''' A code in CodesToIgnore returns silently even when it is an error. Both timeout codes raise
    ''' TimeoutException, so callers can tell a timeout apart from other failures, which raise a
    ''' plain Exception.
    ''' </summary>
    Private Sub ThrowEwicErrors(ErrorCode As Ewic.modEnums.EnumWSPIReturnCode, Command As String, CodesToIgnore As Ewic.modEnums.EnumWSPIReturnCode())
        If Not ErrorCode.In(CodesToIgnore) Then
            Select Case ErrorCode
                Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_OK
                'Success - Do nothing
                Case Ewic.modEnums.EnumWSPIReturnCode.WSPI_TIMEOUT_ERROR, Ewic.modEnums.EnumWSPIReturnCode.WSPI_PRIVATE_9994
                    Throw New TimeoutException(GetErrorCodeMessage(ErrorCode))
                Case Else
                    Throw New Exception(GetErrorCodeMessage(ErrorCode))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' True whenever the stored dcommands variable differs from the given hash, including when the
    ''' variable is empty or unset.
    ''' </summary>
    Private Function ShouldRunDCommands(commandHash As String) As Boolean
        Return GetVar(DCommandsVarName) <> commandHash
    End Function

    ''' <summary>
    ''' Reads through MxGetVar directly rather than the GetVar delegate. Any read error is logged
    ''' and reported as no update.
    ''' </summary>
    Private Function ContactlessFirmwareUpdateAvailable() As Boolean
        Try
            Logger.Log("Enter")
            Return MxGetVar("ctls_fw") <> MyCurrentCtlsFwVersion
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return False
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#Region "SUB Class"
    ''' <summary>
    ''' Splits one device frame into a command name plus fields. The byte offsets depend on the
    ''' command, as handled in the Select below.
    ''' </summary>
    Private Class Response
        Public Command As String = ""
        Public ErrorCode As String = ""
        Public Length As Integer = 0
        Public TLVs As New solvodexDictionary
        Public U01_TLVs As New List(Of solvodexDictionary)
        Public ErrorMessage As String = ""
        Public ResponseCode As String = ""

        ''' <summary>
        ''' ToBytes_UTF8 turns the text's characters into bytes; it does not decode hex pairs.
        ''' </summary>
        Public Sub New(HexData As String, Optional ContainsTagName As Boolean = True)
            Me.New(HexData.ToBytes_UTF8, ContainsTagName)
        End Sub
        Public Sub New(Data As Byte(), Optional ContainsTagName As Boolean = True)
            ' The command is three characters, or four when the frame starts with XEV. With
            ' ContainsTagName False, the whole buffer is parsed as tags from offset 0.
            If ContainsTagName Then
                If Data.Length < 3 Then
                    Me.Command = Data.ToChrW
                Else
                    If CStr(Data.ToChrW).StartsWith("XEV") Then
                        Me.Command = {Data(0), Data(1), Data(2), Data(3)}.ToChrW
                    Else
                        Me.Command = {Data(0), Data(1), Data(2)}.ToChrW
                    End If
                End If

                Select Case Me.Command
                    Case "I02", "I05"
                        If Data.Length >= 4 Then
                            Me.ResponseCode = ChrW(Data(3))
                        End If
                    ' Bytes 3 and 4 form a big-endian length, so 0x01 and 0x20 give 288. Tags
                    ' start at byte 5.
                    Case "U00"
                        If Data.Length >= 5 Then
                            Me.Length = CInt(Data(3) * 256 + Data(4))
                            Me.TLVs = solvodexParse.EMV.ParseTags(Data, 5, "xTag")
                        End If
                    ' The first tag set is kept in U01_TLVs. Suffix then counts from empty to "1",
                    ' "2" and so on, and each C2 key found is hex-decoded and parsed as a further
                    ' tag set. The loop stops at the first missing key. TLVs is cleared at the
                    ' end, so U01 consumers must read U01_TLVs.
                    Case "U01"
                        If Data.Length >= 7 Then
                            Me.TLVs = solvodexParse.EMV.ParseTags(Data, 7, "xTag")
                            Me.U01_TLVs.Add(Me.TLVs.ToCopy(False))
                            Dim Suffix As String = ""
                            While (Me.TLVs.ContainsKey("xTagC2" & IIfNotNull("_", Suffix, "")))
                                Dim MyDic = solvodexParse.EMV.ParseTags(Me.TLVs("xTagC2" & IIfNotNull("_", Suffix, "")).HexToBytes, 0, "xTag")
                                Me.U01_TLVs.Add(MyDic.ToCopy(False))
                                Suffix = Nz(NzInt(Suffix, 0) + 1)
                            End While
                            Me.TLVs.Clear()
                        End If
                    Case "U02"
                        If Data.Length >= 4 Then
                            Me.TLVs = solvodexParse.EMV.ParseTags(Data, 3, "xTag")
                        End If
                    Case "XEVT"
                        If Data.Length >= 4 Then
                            'EMV Card Removed Event Msg (Format: XEV)

                        End If
                    ' Other commands carry a two-character error code at bytes 3 and 4 and a
                    ' big-endian length at bytes 5 and 6. For codes 22, 24, 99, 42 and 81 the rest
                    ' is error text; for any other code it is parsed as tags.
                    Case Else
                        If Data.Length >= 5 Then
                            Me.ErrorCode = {Data(3), Data(4)}.ToChrW
                            If Data.Length >= 7 Then
                                Me.Length = CInt(Data(5) * 256 + Data(6))
                                Select Case Me.ErrorCode
                                    Case "22", "24", "99"
                                        Me.ErrorMessage = xSerial.modSerial.ParseError(Data, 7)
                                    Case "42"
                                        Me.ErrorMessage = xSerial.modSerial.ParseError(Data, 7)
                                    Case "81"
                                        Me.ErrorMessage = xSerial.modSerial.ParseError(Data, 7)
                                    Case Else
                                        Me.TLVs = solvodexParse.EMV.ParseTags(Data, 7, "xTag")
                                End Select
                            End If
                        End If
                End Select
            Else
                Me.TLVs = solvodexParse.EMV.ParseTags(Data, 0, "xTag")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Parses the device information reply in one of two layouts, chosen by the caller's flag. Any
    ''' error code other than "00" throws InvalidValueException.
    ''' </summary>
    Private Class EMVResponse_S95
        Public Command As String = ""
        Public ErrorCode As String = ""
        Public TerminalName As String = ""
        Public AppVersion As String = ""
        Public CoreLibraryVersion As String = ""
        Public EMVKernelVersion As String = ""
        Public SerialNumber As String = ""
        Public OSVersion As String = ""
        Public CTLSFirmwareVersion As String = ""
        Public Sub New(data As Byte(), isEngage As Boolean)
            If isEngage Then
                ParseEngage(data)
            Else
                ParseXpi(data)
            End If
        End Sub
        ''' <summary>
        ''' The command occupies bytes 0 to 2 and the error code bytes 3 and 4. On "00", the text
        ''' from xMid(7) is split on FS, each piece is keyed by its first two characters, and its
        ''' value is taken from xMid(3). Keys 18 to 22 are skipped without logging; any other
        ''' unknown key is logged.
        ''' </summary>
        Private Sub ParseEngage(data As Byte())
            If data.Length < 3 Then
                Me.Command = data.ToChrW
            Else
                Me.Command = {data(0), data(1), data(2)}.ToChrW
            End If

            If data.Length >= 5 Then
                Me.ErrorCode = {data(3), data(4)}.ToChrW
                Select Case Me.ErrorCode
                    Case "00"
                        If data.Length >= 6 Then
                            Dim Splitter() As String = data.GetString.xMid(7).Split(xControlCodes.FS)
                            For Each Line In Splitter
                                Select Case Line.xLeft(2)
                                    Case "11"
                                        Me.TerminalName = Line.xMid(3)
                                    Case "12"
                                        Me.AppVersion = Line.xMid(3)
                                    Case "13"
                                        Me.CoreLibraryVersion = Line.xMid(3)
                                    Case "14"
                                        Me.EMVKernelVersion = Line.xMid(3)
                                    Case "15"
                                        Me.SerialNumber = Line.xMid(3)
                                    Case "16"
                                        Me.OSVersion = Line.xMid(3)
                                    Case "17"
                                        Me.CTLSFirmwareVersion = Line.xMid(3)
                                    Case "18", "19", "20", "21", "22"
                                        'Wifi Version
                                    Case Else
                                        Logger.Log("Unknown Reponse Data: " & Line)
                                End Select
                            Next
                        End If
                    Case Else
                        Throw New InvalidValueException($"Command: S95, Error Code: {Me.ErrorCode}")
                End Select
            End If
        End Sub
        ''' <summary>
        ''' This layout has no command prefix; the error code is in bytes 0 and 1. Each field is
        ''' read at a fixed offset and width, for example the serial number as 16 characters from
        ''' byte 46.
        ''' </summary>
        Private Sub ParseXpi(data As Byte())
            If data.Length < 2 Then
                Me.ErrorCode = data.ToChrW
            Else
                Me.ErrorCode = {data(0), data(1)}.ToChrW
            End If

            Select Case Me.ErrorCode
                Case "00"
                    Me.TerminalName = solvodexParse.EMV.GetCharW(data, 2, 16)
                    Me.AppVersion = solvodexParse.EMV.GetCharW(data, 19, 8)
                    Me.CoreLibraryVersion = solvodexParse.EMV.GetCharW(data, 28, 9)
                    Me.EMVKernelVersion = solvodexParse.EMV.GetCharW(data, 37, 9)
                    Me.SerialNumber = solvodexParse.EMV.GetCharW(data, 46, 16)
                    Me.OSVersion = solvodexParse.EMV.GetCharW(data, 63, 9)
                    Me.CTLSFirmwareVersion = solvodexParse.EMV.GetCharW(data, 72, 20)
                Case Else
                    Throw New InvalidValueException($"Command: S95, Error Code: {Me.ErrorCode}")
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Holds the result of an S16 card read: either track data, or keyed card number, expiry and
    ''' CVV. The response code and the encrypted blob are marked xNonSerialized.
    ''' </summary>
    Private Class S16Response
        Implements IymwDictionary
        Public Property AdditionalParameters As solvodexDictionary Implements IymwDictionary.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes Implements IymwDictionary.ListType
        <xNonSerialized> Public ResponseCode As String
        <xNonSerialized> Public EncryptedBlob As String
        Public fakeCardNumber As String
        Public xCardnum As String 'S16.1
        Public xMagstripe As String 'S16.2
        Public xExp As String
        Public xCVV As String 'S16.4


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Null or empty data leaves every field Nothing. One or two bytes set only the response
        ''' code. Longer data is split on FS. A non-blank third field is treated as track data;
        ''' otherwise the first field (after its two-character code) is the card number, the second
        ''' field is the expiry and the fourth is the CVV.
        ''' </summary>
        Public Sub New(ByVal Data() As Byte)
            If Data Is Nothing OrElse Data.Length = 0 Then
                'do nothing
            ElseIf Data.Length < 2 Then
                Me.ResponseCode = Data.ToChrW
            Else
                Me.ResponseCode = {Data(0), Data(1)}.ToChrW
                If Data.Length = 2 Then

                Else
                    Dim Splitter = Data.ToChrW.Split(xControlCodes.FS)
                    If Splitter.Length > 2 AndAlso Not Splitter(2).IsNullOrWhiteSpace Then
                        Me.xMagstripe = ParseS16TrackData(Splitter(2))
                        ' Falls back to scanning all fields from the third onward as raw ISO track
                        ' text, but only when C2 decoding found nothing and no C2 marker was
                        ' present.
                        If Me.xMagstripe.IsNullOrWhiteSpace AndAlso Not RawContainsS16C2TrackTag(Splitter(2)) Then
                            Dim combinedRaw As String = ""
                            For i = 2 To Splitter.Length - 1
                                If Not Splitter(i).IsNullOrWhiteSpace Then
                                    combinedRaw &= Splitter(i)
                                End If
                            Next
                            Me.xMagstripe = ExtractIsoTracksFromRaw(combinedRaw)
                        End If
                    Else
                        If Splitter(0).Length > 2 Then Me.xCardnum = Splitter(0).Substring(2)
                        ' The expiry is reordered from its first four characters: "1225" gives
                        ' "25" followed by "12", so "2512". Four or more characters are needed.
                        If Splitter.Length > 1 AndAlso Splitter(1).Length > 3 Then Me.xExp = $"{Splitter(1).Substring(2)}{Splitter(1).Substring(0, 2)}"
                        If Splitter.Length > 3 Then Me.xCVV = Splitter(3)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Looks for U+00C2, the character whose code matches the C2 tag byte value, as a sign the
        ''' field uses C2 chunks.
        ''' </summary>
        Private Shared Function RawContainsS16C2TrackTag(raw As String) As Boolean
            Return raw.Contains("Â"c)
        End Function

        ''' <summary>
        ''' Reconstructs ISO track text from a concatenated chunk stream (e.g. stream after removing extra S16 C2 tag bytes),
        ''' matching <see cref="ParseS16TrackData"/> output shape.
        ''' </summary>
        Private Shared Function ExtractIsoTracksFromRaw(combinedRaw As String) As String
            ' Blank input is returned unchanged. Otherwise the result is track1 followed by
            ' track2, each found by AssignIsoTracksFromChunk.
            If combinedRaw.IsNullOrWhiteSpace Then Return combinedRaw
            Dim result As String = ""
            Dim track1 As String = ""
            Dim track2 As String = ""
            AssignIsoTracksFromChunk(combinedRaw, track1, track2)
            result = track1 & track2
            Return result
        End Function

        ''' <summary>
        ''' Scans for the C2 marker. The next character's code, masked to 8 bits, is the chunk
        ''' length, and that many characters are handed to AssignIsoTracksFromChunk. For example,
        ''' marker, chr(5), ";123?" yields track2 ";123?". Characters outside chunks are skipped. A
        ''' zero or overrunning length is logged and ends the scan, keeping whatever was gathered so
        ''' far.
        ''' </summary>
        Private Shared Function ParseS16TrackData(raw As String) As String
            If raw.IsNullOrWhiteSpace Then Return raw

            ' Decode tag C2 length-delimited chunks: C2 <len8> <data>
            ' Also supports multiple C2 payload chunks: C2 <len8> <track1 chunk> C2 <len8> <track2 chunk>
            Dim value As String = raw
            Dim i As Integer = 0

            Dim track1 As String = ""
            Dim track2 As String = ""

            Do While i < value.Length
                ' A marker as the last character is not treated as a chunk and falls through to
                ' the plain advance below.
                If value(i) = "Â"c AndAlso (i + 1) < value.Length Then
                    i += 1
                    Dim dataLen As Integer = AscW(value(i)) And 255
                    i += 1
                    If dataLen > 0 AndAlso (i + dataLen) <= value.Length Then
                        Dim chunkText As String = value.Substring(i, dataLen)
                        AssignIsoTracksFromChunk(chunkText, track1, track2)
                        i += dataLen
                        Continue Do
                    End If

                    Logger.Log("Invalid track data chunk length: " & CStr(dataLen), "ParseS16TrackData")
                    Exit Do
                End If
                i += 1
            Loop

            ' Track 1 always comes first in the output, whatever order the chunks arrived in.
            Return track1 & track2
        End Function

        ''' <summary>
        ''' Pulls at most one leading ISO track segment per marker, in order ;PAN…? then %…^ECP^?
        ''' (chunks may use CR/LF before the next '%' or ';'). Non-track text before those markers is ignored.
        ''' </summary>
        Private Shared Sub AssignIsoTracksFromChunk(chunk As String, ByRef track1 As String, ByRef track2 As String)
            ' The first ";" starts track2 and the first "%" starts track1. Each runs through its
            ' terminator, so "%AB?\r\n;12?" gives "%AB?" and ";12?". Because the outputs are
            ' ByRef, a chunk without a marker leaves that track as an earlier chunk set it.
            If chunk.IsNullOrWhiteSpace Then Return

            Dim pos2 As Integer = chunk.IndexOf(";", StringComparison.Ordinal)
            If pos2 >= 0 Then
                Dim endAt As Integer = IndexOfIsoTrackEnd(chunk, pos2)
                track2 = chunk.Substring(pos2, endAt - pos2 + 1)
            End If

            Dim pos1 As Integer = chunk.IndexOf("%", StringComparison.Ordinal)
            If pos1 >= 0 Then
                Dim endAt As Integer = IndexOfIsoTrackEnd(chunk, pos1)
                track1 = chunk.Substring(pos1, endAt - pos1 + 1)
            End If
        End Sub

        ''' <summary>
        ''' Returns the index of the first "?" or "." at or after start, inclusive. Without one it
        ''' returns the last index, so the track runs to the end of the text.
        ''' </summary>
        Private Shared Function IndexOfIsoTrackEnd(trackChars As String, start As Integer) As Integer
            For i As Integer = start To trackChars.Length - 1
                Dim c As Char = trackChars(i)
                If c = "?"c OrElse c = "."c Then Return i
            Next

            Return trackChars.Length - 1
        End Function


    End Class

    ''' <summary>
    ''' Reads the command from bytes 0 to 2, the error code from 3 and 4, the encryption type from 5
    ''' and 6 and the payment type from 8 and 9. Byte 7 is not read.
    ''' </summary>
    Private Class VSDEncryption_Response
        <xNonSerialized> Public Command As String
        <xNonSerialized> Public ErrorCode As String
        <xNonSerialized> Public EncryptionTypeCode As String
        <xNonSerialized> Public PaymentTypeCode As String
        <xNonSerialized> Public Blob1 As String

        ''' <summary>
        ''' Maps the two-character code to a short label; unlisted codes give "Unknown".
        ''' </summary>
        Friend ReadOnly Property EncryptionType As String
            Get
                Select Case EncryptionTypeCode
                    Case "00"
                        Return "NOE"
                    Case "01"
                        Return "VSP"
                    Case "02"
                        Return "PKI"
                    Case "05"
                        Return "VSD"
                    Case Else
                        Return "Unknown"
                End Select
            End Get
        End Property

        Friend ReadOnly Property PaymentType As String
            Get
                Select Case PaymentTypeCode
                    Case "01"
                        Return "Track Data"
                    Case "02"
                        Return "EMV Data"
                    Case "03"
                        Return "Manual Entry Data"
                    Case Else
                        Return "Unknown"
                End Select
            End Get
        End Property

        Public Sub New(HexData As String)
            Me.New(HexData.ToBytes_UTF8)
        End Sub
        Public Sub New(Data As Byte())
            If Data.Length < 3 Then
                Me.Command = Data.ToChrW
            Else
                Me.Command = {Data(0), Data(1), Data(2)}.ToChrW
            End If

            If Data.Length >= 5 Then
                Me.ErrorCode = {Data(3), Data(4)}.ToChrW
                If Data.Length >= 7 Then
                    Me.EncryptionTypeCode = {Data(5), Data(6)}.ToChrW
                    If Data.Length >= 10 Then
                        Me.PaymentTypeCode = {Data(8), Data(9)}.ToChrW
                        ' The blob is the last FS-separated field, Base64-decoded and written as
                        ' hex. It is set only when at least three fields exist.
                        Dim Splitter = Data.GetString.Split(xControlCodes.FS)
                        If Splitter.Length >= 3 Then
                            Me.Blob1 = Splitter.Last.Base64ToBytes.ToHex.RemoveHexWhitespace
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds but does not throw the exception, so the caller decides whether to raise it.
        ''' </summary>
        Friend Function Exception() As Exception
            Return New Exception($"Command: {Me.Command}, Error Code: {Me.ErrorCode}")
        End Function
    End Class

    ''' <summary>
    ''' Wraps Response and copies every parsed tag into the field with the same name through
    ''' ToClass; tags without a matching field go to UndefinedTags. Nested tags inside E2 are parsed
    ''' and mapped the same way afterwards.
    ''' </summary>
    Private Class EMVResponse_Standard
        <xNonSerialized> Public RawResponse As Response
        <xNonSerialized> Public Command As String
        <xNonSerialized> Public ErrorCode As String
        <xNonSerialized> Public ErrorMessage As String
        <xNonSerialized> Public ResponseCode As String
        <xNonSerialized> Public UndefinedTags As New solvodexDictionary

        <xNonSerialized> Public EndByte As String
        Public xTag91 As String 'XPI only
        Public xTag71 As String 'XPI only
        Public xTag72 As String 'XPI only
        <xNonSerialized> Public xTagC2 As String
        <xNonSerialized> Public xTagC2_1 As String
        <xNonSerialized> Public xTagC2_2 As String
        <xNonSerialized> Public xTagE2 As String

        Public xTag4F As String 'AID
        Public xTag9F12 As String 'AID
        Public xTag50 As String 'AID
        Public xTag5F30 As String 'AID (PaymentEngine uses XPI\xTD6.EXE tags and requires AID info)
        Public xTag5F20 As String
        Public xTag57 As String
        Public xTag5A As String
        Public xTag5F25 As String
        Public xTag5F28 As String
        Public xTag5F2D As String
        Public xTag5F56 As String
        Public xTag9B As String
        Public xTag8A As String
        Public xTag9FA005 As String
        Public xTag82 As String
        Public xTag95 As String
        Public xTag9A As String
        Public xTag9C As String
        Public xTag5F24 As String
        Public xTag5F2A As String
        Public xTag5F34 As String
        Public xTag9F02 As String
        Public xTag9F03 As String
        Public xTag9F06 As String
        Public xTag9F09 As String
        Public xTag9F1A As String
        Public xTag9F1E As String
        Public xTag9F26 As String
        Public xTag9F27 As String
        Public xTag9F33 As String
        Public xTag9F34 As String
        Public xTag9F35 As String
        Public xTag9F36 As String
        Public xTag9F37 As String
        Public xTag9F66 As String
        Public xTag9F39 As String
        Public xTag9F41 As String
        Public xTag9F53 As String
        Public xTag84 As String
        Public xTag9F10 As String

        Public xTag9F6E As String 'XPI Only
        Public xTag9F40 As String 'XPI Only
        Public xTag9F07 As String 'XPI Only
        Public xTag9F0D As String 'XPI Only
        Public xTag9F0E As String 'XPI Only
        Public xTag9F0F As String 'XPI Only
        Public xTag9F11 As String 'XPI Only
        Public xTag9F21 As String 'XPI Only
        Public xTag9F71 As String 'XPI Only




        Public Sub New(HexData As String, Optional ContainsTagName As Boolean = True)
            Me.New(HexData.ToBytes_UTF8, ContainsTagName)
        End Sub
        Public Sub New(Data As Byte(), Optional containsTagName As Boolean = True)
            ' A frame of exactly two bytes is taken as the command text alone, so RawResponse
            ' stays Nothing.
            If Data.Length = 2 Then
                Me.Command = Data.ToChrW
            Else
                Me.RawResponse = New Response(Data, containsTagName)
                Me.Command = Me.RawResponse.Command
                Me.ErrorCode = Me.RawResponse.ErrorCode
                Me.ResponseCode = Me.RawResponse.ResponseCode
                Me.ErrorMessage = Me.RawResponse.ErrorMessage

                ' When 9F39 is "02" or "90" and C2 arrived without 57, xTag57 is built from C2's
                ' decoded text up to and including the first "?". With no "?", IndexOf returns -1
                ' and xTag57 becomes empty.
                If Me.RawResponse.TLVs.TryGetValue("xTag9F39").In({"02", "90"}) Then
                    If Me.RawResponse.TLVs.ContainsKey($"xTagC2") AndAlso Not Me.RawResponse.TLVs.ContainsKey("xTag57") Then
                        Dim xTag57 As String = Me.RawResponse.TLVs($"xTagC2").HexToBytes.GetString
                        xTag57 = xTag57.Substring(0, xTag57.IndexOf("?") + 1)
                        Me.RawResponse.TLVs("xTag57") = xTag57
                    End If
                End If
                If Me.RawResponse.TLVs IsNot Nothing Then
                    Me.RawResponse.TLVs.ToClass(Me, Me.UndefinedTags, solvodexDictionary.EnumListTypes.Fields)
                    If Me.xTagE2 <> "" Then solvodexParse.EMV.ParseTags(Me.xTagE2.HexToBytes, 0, "xTag").ToClass(Me, Me.UndefinedTags, solvodexDictionary.EnumListTypes.Fields)
                End If
            End If
        End Sub
        ''' <summary>
        ''' SetSerialNum runs first and may throw, which stops the rest. The missing 9F09 and 9F33
        ''' are then filled from the first configured AID whose upper-cased key starts with the
        ''' longest of 4F, 9F06 and 84. When all three are empty, the prefix is empty and the first
        ''' entry matches. DirectCast throws InvalidCastException if an entry is not of the expected
        ''' class.
        ''' </summary>
        Public Sub SetStandardTags(Settings As PaymentEngineSettings)
            Me.SetSerialNum(Settings)
            If Me.xTag9F09 = "" OrElse Me.xTag9F33 = "" Then
                For Each aidEntry In Settings.Internal.AID
                    Dim AID_Mask As String = aidEntry.Key.ToUpper
                    If AID_Mask.StartsWith(Nz({Me.xTag4F, Me.xTag9F06, Me.xTag84}.OrderByDescending(Function(s) s?.Length).First, "")) Then
                        If Me.xTag9F09 = "" Then Me.xTag9F09 = DirectCast(aidEntry.Value, xEMV.clsCertParams_CardBrand).AVN_Primary
                        If Me.xTag9F33 = "" Then
                            ' Contactless entry methods take the contactless terminal
                            ' capabilities; every other entry method takes the contact value.
                            If xEMV.xTag9F39ToEntryMethod(Me.xTag9F39).In(xEMV.EnumEntryMethod.Contactless_EMV, xEMV.EnumEntryMethod.Contactless_MSD) Then
                                Me.xTag9F33 = DirectCast(aidEntry.Value, xEMV.clsCertParams).CtlsTermCap
                            Else
                                Me.xTag9F33 = DirectCast(aidEntry.Value, xEMV.clsCertParams).TermCap
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
            ' The defaults apply only when the device sent nothing, because = "" is also true for
            ' Nothing.
            If Me.xTag9F35 = "" Then Me.xTag9F35 = "22"
            If Me.xTag9F41 = "" Then Me.xTag9F41 = "00"
            If Me.xTag9F53 = "" Then Me.xTag9F53 = "R".ToHex

        End Sub
        ''' <summary>
        ''' An empty device serial adopts the stored one. A serial that differs only before its last
        ''' 8 characters throws a retry message and changes nothing. Any other mismatch marks the
        ''' device as needing initialization, saves the settings and then throws.
        ''' </summary>
        Public Sub SetSerialNum(Settings As PaymentEngineSettings)
            Try
                Logger.Log("Enter")
                Logger.Log($"SerialNum: '{Me.xTag9F1E}'")
                If Me.xTag9F1E = "" Then
                    Me.xTag9F1E = Settings.Internal.xTag9F1E
                ElseIf Me.xTag9F1E <> Settings.Internal.xTag9F1E Then
                    Logger.Log("Internal SN: " & Settings.Internal.xTag9F1E)
                    If Me.xTag9F1E.xRight(8) = Settings.Internal.xTag9F1E.xRight(8) Then
                        Throw New Exception("Please Retry (SN: Partial Mismatch)")
                    Else
                        Settings.SetDevice_Initialization_Required("SN: Mismatch")
                        Settings.Internal.Save()
                        Throw New Exception("Device Serial Number Mismatch. Initialization Required")
                    End If
                End If
            Catch ex As Exception
                Throw Logger.LogException(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Sub
        ''' <summary>
        ''' Date is a value type, so Nothing returns the default DateTime rather than a null.
        ''' </summary>
        Public Function ExpDate_Card() As Date
            If Me.xTag5F24 <> "" Then
                Return YYMMDDtoDate(Me.xTag5F24)
            Else
                Return Nothing
            End If
        End Function
        Public Function ExpDate_App() As Date
            If Me.xTag5F25 <> "" Then
                Return YYMMDDtoDate(Me.xTag5F25)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' The century comes from the first two digits of the current year and the input supplies
        ''' YY, MM and DD. A month of 13 or a day of 00 makes the DateTime constructor throw.
        ''' </summary>
        Private Function YYMMDDtoDate(Date_YYMMDD As String) As Date
            Dim Year As Integer = NzInt(Nz(NowLambda.Year).Substring(0, 2) & Date_YYMMDD.Substring(0, 2), 0)
            Dim Month As Integer = NzInt(Date_YYMMDD.Substring(2, 2), 0)
            Dim Day As Integer = NzInt(Date_YYMMDD.Substring(4, 2), 0)
            Return New DateTime(Year, Month, Day)
        End Function

        ''' <summary>
        ''' On error code "00" the track comes from tag 57. Otherwise it is C2_1 followed by C2,
        ''' each hex-decoded, trimmed of "." and cleaned.
        ''' </summary>
        Public Function Magstripe() As String
            If Me.ErrorCode = "00" Then
                Return solvodexParse.solvodexParse.xTag57ToMagstripe(Me.xTag57)
            Else
                Return solvodexParse.solvodexParse.CleanEMVTrackData(xTagC2_1.HexToAscii.Trim("."c)) & solvodexParse.solvodexParse.CleanEMVTrackData(xTagC2.HexToAscii.Trim("."c))
            End If
        End Function

        ''' <summary>
        ''' Returns "" when 9FA005 is empty. Otherwise it hex-decodes the tag, strips FS characters
        ''' and passes the text to xSerial.ParsePin.
        ''' </summary>
        Public Function DUKPT() As String
            If Me.xTag9FA005 = "" Then
                Return ""
            Else
                Return xSerial.ParsePin(Me.xTag9FA005.HexToAscii.Replace(xControlCodes.FS, ""))
            End If
        End Function

        Public Function Exception() As Exception
            Return New Exception($"Command: {Me.Command}, Error Code: {Me.ErrorCode}")
        End Function

        ''' <summary>
        ''' Fills only xTag fields that are still empty, so values already parsed from the device
        ''' win over Data. C2 and E2 are excluded on both sides. Under Option Compare Text the name
        ''' match ignores case.
        ''' </summary>
        Public Sub Merge(Data As solvodexDictionary)
            For Each fld As Reflection.FieldInfo In Me.GetType.GetFields()
                'make sure the field is xtag, but not xtagC2 or xtagE2, since those should only exist in the raw response.
                If fld.Name.ToLower.StartsWith("xtag") AndAlso Not fld.Name.ToLower.StartsWith("xtagc2") AndAlso Not fld.Name.ToLower.StartsWith("xtage2") Then
                    For Each item As KeyValuePair(Of String, String) In Data
                        If item.Key.ToLower.StartsWith("xtag") AndAlso Not item.Key.ToLower.StartsWith("xtagc2") AndAlso Not item.Key.ToLower.StartsWith("xtage2") Then
                            If fld.Name = item.Key Then
                                If Nz(fld.GetValue(Me), "") = "" AndAlso item.Value <> "" Then
                                    fld.SetValue(Me, item.Value)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End Sub


    End Class


#End Region
#Region "Preferred AID"
    ''' <summary>
    ''' False when the merchant uses the common debit list, or on Vx types without the Cxpi app.
    ''' Otherwise it is true when the variable is unset, or when it reads as true so the common list
    ''' must be replaced. The flag test makes this the opposite of
    ''' ShouldLoadCommonPreferredAIDsList, so at most one of the two is true. Errors give False.
    ''' </summary>
    Private Function ShouldLoadEmptyPreferredAIDsList(deviceType As XPI_D.EnumXpi, internal As InternalSettings) As Boolean
        Try
            'Disable Common AID Preferred List (since AID list is shrunk for Debit AIDs)
            If internal.Merchant_SupportsCommonDebitAIDPreferred Then Return False
            If deviceType = XPI_D.EnumXpi.XPI_Vx_Ctls OrElse deviceType = XPI_D.EnumXpi.XPI_Vx Then
                If Not internal.Device_CxpiAppLoaded Then Return False
            End If
            Dim preferredAidsLoadedVar As String = GetVar(CommonDebitPreferredVarName)
            If preferredAidsLoadedVar.IsNullOrWhiteSpace Then
                Return True
            End If
            Return NzBool(preferredAidsLoadedVar, False)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return False
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    ''' <summary>
    ''' Requires merchant support and, on Vx types, the Cxpi app. It is true unless the device
    ''' variable already reads true. Errors give False.
    ''' </summary>
    Private Function ShouldLoadCommonPreferredAIDsList(deviceType As XPI_D.EnumXpi, internal As InternalSettings) As Boolean
        Try
            Logger.Log("Enter")
            'Disable Common AID Preferred List (since AID list is shrunk for Debit AIDs)
            If Not internal.Merchant_SupportsCommonDebitAIDPreferred Then Return False
            If deviceType = XPI_D.EnumXpi.XPI_Vx_Ctls OrElse deviceType = XPI_D.EnumXpi.XPI_Vx Then
                If Not internal.Device_CxpiAppLoaded Then Return False
            End If
            Return Not NzBool(GetVar(CommonDebitPreferredVarName), False)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return False
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    ''' <summary>
    ''' Device variable names read through GetVar and written through SetVar; the keys must match
    ''' what earlier runs stored.
    ''' </summary>
    Private Const DCommandsVarName As String = "dcommands"
    Private Const PinBypassVarName As String = "supportspinbypass"
    Private Const CommonDebitPreferredVarName As String = "commondebitpreferred"
    ''' <summary>
    ''' Downloads the INI text as PreferredAIDs.INI and sets the variable to "1" only after MxDld
    ''' returns. A failed download leaves the variable unchanged, so the next check asks for the
    ''' load again. Exceptions are logged and give False.
    ''' </summary>
    Private Function LoadCommonPreferredAIDsList() As Boolean
        Try
            Dim s As String = GetPreferredAidsFile()
            MxDld(s.ToBytes_UTF8, "PreferredAIDs.INI", True, 30000, True)
            SetVar(CommonDebitPreferredVarName, "1")
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The Static text is built once per process and shared by every caller, since the function is
    ''' Shared. It holds a merchant-selection section and a preferred-AID section.
    ''' </summary>
    Public Shared Function GetPreferredAidsFile() As String
        Try
            Logger.Log("Enter")
            Static thisValue As String = "[MerchantSelection]" & ControlChars.NewLine &
                                         "  ModifyAIDList=ON" & ControlChars.NewLine &
                                         ControlChars.NewLine &
                                         ControlChars.NewLine &
                                         " [PreferredAIDs]" & ControlChars.NewLine &
                                         " PAID1=A0000000980840" & ControlChars.NewLine &
                                         " PAID2=A0000000042203" & ControlChars.NewLine &
                                         " PAID3=A0000001524010" & ControlChars.NewLine &
                                         " PAID4=A0000006200620" & ControlChars.NewLine &
                                         ControlChars.NewLine &
                                         ControlChars.NewLine &
                                         "    "
            Return thisValue
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
        Return ""
    End Function
#End Region

    ''' <summary>
    ''' True when the pin-bypass variable is unset, or when its boolean value differs from the
    ''' merchant setting. For example, a merchant allowing bypass with the variable at "0" gives
    ''' True. Vx types without the Cxpi app and any error give False.
    ''' </summary>
    Private Function ShouldLoadOnlinePin(deviceType As XPI_D.EnumXpi, internal As InternalSettings) As Boolean
        Try
            If deviceType = XPI_D.EnumXpi.XPI_Vx_Ctls OrElse deviceType = XPI_D.EnumXpi.XPI_Vx Then
                If Not internal.Device_CxpiAppLoaded Then Return False
            End If
            Dim PinBypassVar As String = GetVar(PinBypassVarName)
            Return (internal.Merchant_SupportsPinBypass <> NzBool(PinBypassVar, False)) OrElse PinBypassVar.IsNullOrWhiteSpace
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return False
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    ''' <summary>
    ''' Reuses the stored type when the MD5 of name, contactless flag and key still matches and the
    ''' stored text parses as the enum. Otherwise the type is derived from the mx8, mx9 or vx name
    ''' prefix or IsEngageDeviceName, then the type and a fresh hash are stored and saved. Changing
    ''' any of the three hashed inputs forces re-derivation; an unrecognized name throws
    ''' InvalidValueException.
    ''' </summary>
    Public Function GetDeviceType(internal As InternalSettings) As XPI_D.EnumXpi
        Try
            Dim thisValue As XPI_D.EnumXpi
            Dim GetHash = Function() MD5({internal.Device_V_Name, internal.Device_Contactless_Enabled.ToString, internal.Device_V_Key}.ToJoin_)
            If internal.Device_Type_Hash = GetHash() AndAlso internal.Device_Type.TryToEnumItem(thisValue) Then
                Return thisValue
            ElseIf internal.Device_V_Name.ToLower.StartsWith("verifone_mx8") Then
                thisValue = XPI_D.EnumXpi.XPI_Mx800
            ElseIf internal.Device_V_Name.ToLower.StartsWith("verifone_mx9") Then
                ' Need a more reliable test to tell Mx900 CTL vs. non-CTL; expecially if we won't enable non-FE3 till 2Q23 or so (after all OemFe3 are replace, except for MX8100).
                ' OemFe3 become capable of Contactless in Jan19.
                If internal.Device_Contactless_Enabled AndAlso internal.Device_XpiAppVersionAtLeast5300 Then
                    thisValue = XPI_D.EnumXpi.XPI_Mx900_Ctls
                Else
                    thisValue = XPI_D.EnumXpi.XPI_Mx900
                End If
            ElseIf internal.Device_V_Name.ToLower.StartsWith("verifone_vx") Then
                'force reload loads correct app
                If internal.Device_Contactless_Enabled AndAlso internal.Device_CxpiAppLoaded Then
                    thisValue = XPI_D.EnumXpi.XPI_Vx_Ctls
                Else
                    thisValue = XPI_D.EnumXpi.XPI_Vx
                End If
            ElseIf modDeviceNames.IsEngageDeviceName(internal.Device_V_Name) Then
                If internal.Device_Contactless_Enabled Then
                    thisValue = XPI_D.EnumXpi.CAM_Engage_Ctls
                Else
                    thisValue = XPI_D.EnumXpi.CAM_Engage
                End If
            Else
                Throw New InvalidValueException("Device Type Not Recognized")
            End If
            internal.Device_Type = thisValue.ToString
            internal.Device_Type_Hash = GetHash()
            internal.Save()
            Return thisValue
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs each D14 command produced for the CVM mask and device type in order. Verify is called
    ''' with the worker before every Run. The For Each source, including the GetDeviceType call, is
    ''' evaluated once.
    ''' </summary>
    Private Sub EMV_Initialize_FD_PreInsert(Internal As InternalSettings, CVM_Mask As String, WorkerBee As BackgroundWorker)
        Dim Device_Initialize As Device_XPI_Initialize = New Device_XPI_Initialize(Internal)
        For Each thisCommand In Device_Initialize.D14s_UpdateMVT(CVM_Mask, GetDeviceType(Internal))
            Verify(WorkerBee)
            Run(thisCommand)
        Next
    End Sub

#Region "Request Data Option Functions"
    ''' <summary>
    ''' Both overloads treat "1" as the success response.
    ''' </summary>
    Public Sub MxCommand(command As String, data As String)
        Me.SimpleCommand(command, data, "1")
    End Sub
    Public Sub MxCommand(command As String, data As Byte())
        Me.SimpleCommand(command, data, "1")
    End Sub
    Public Sub SimpleCommand(command As String, data As String, successResponse As String)
        Me.SimpleCommand(command, data.ToBytes_UTF8, successResponse)
    End Sub
    Public Sub MxSend(Command As String, Data As String)
        Me.MxSend(Command, Data.ToBytes_UTF8)
    End Sub
    ''' <summary>
    ''' Sends "name=value" with XSETVAR; the value is not escaped, so an "=" inside it is passed
    ''' through as is.
    ''' </summary>
    Public Sub MxSetVar(varName As String, newValue As String)
        Me.MxCommand("XSETVAR", $"{varName}={newValue}")
    End Sub
    ''' <summary>
    ''' Sends XGETVAR, takes the reply element at index 1, turns it into a dictionary and looks up
    ''' the same name.
    ''' </summary>
    Public Function MxGetVar(varName As String) As String
        Return Me.MxGetData("XGETVAR", varName, 2, 5000).ElementAtOrDefault(1).ToDictionary.TryGetValue(varName)
    End Function

    Private Function GetPEFormsValue(FormType As String) As String
        Try
            Logger.Log("Enter")

            ' ToLower plus Option Compare Text means any letter case of the two master names
            ' returns "190628"; every other form type returns "".
            Select Case FormType.ToLower
                Case "master", "master_m400"
                    Logger.Log($"{FormType}: 190628")
                    Return "190628"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function


    ''' <summary>
    ''' The two stream settings sit in their own Try, so a failure there is logged and the rest
    ''' still run. A failure in any later MxSetVar aborts the remaining settings and is rethrown.
    ''' startupform takes the name from GetWelcomeFormName.
    ''' </summary>
    Private Sub SetDeviceVariables()
        Try
            Logger.Log("Enter")
            Try
                Logger.Log("Enter")
                'dat is required to be 0 (XPI App handles loading forms)
                Me.MxSetVar("sflxdat", "0")
                Me.MxSetVar("sflstream", "0")
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
            Me.MxSetVar("startupform", GetWelcomeFormName)
            Me.MxSetVar("tcpip_disconnect_display", "0")
            Me.MxSetVar("trans_lang", "EN")
            Me.MxSetVar("xdtxresp", "0") 'stops device from sent S99 after certain S text commands.

            Me.MxSetVar("show_fa_info_at_startup", "0")
            Me.MxSetVar("c30event_enbl", "0") 'stops device sending C30 command as an event (device should send the event as a response only for non-core apps).
            Me.MxSetVar("xifm_addmodelprefix", "0")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

#End Region


    Private Sub SetSigBoxLocation(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Try
            Logger.Log("Enter")

            ' Each coordinate is zero-padded to three digits, so (10, 20, 300, 150) gives
            ' "010020300150". With the trailing "1", the command sent is "S040100203001501" with
            ' empty data.
            Dim Borders As String = x1.PadWithZeroesToLength(3) & y1.PadWithZeroesToLength(3) & x2.PadWithZeroesToLength(3) & y2.PadWithZeroesToLength(3)

            Dim Command As String = "S04" & Borders & "1"
            Me.MxSend(Command, "")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

End Class
End Namespace
