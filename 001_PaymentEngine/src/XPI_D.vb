' Builds command strings that configure payment terminals, with functions named by command code
' from D11 to D25 plus the D50 file upload, and classifies the device types these commands depend
' on. Each builder appends its fields to a hex string in a fixed order: numeric fields come from
' BitConverter or formatted digits, and text fields are padded to fixed widths by
' ToHexNullPadRight. The command code is then converted by ToHex and placed in front, and most
' commands also get a HexLength16 length. Records refer to each other by number: D19 takes an MVT
' index, D17 an EMVT record number, and D21 and D23 an EEST record number. Option Compare Text
' makes every string comparison in this file case-insensitive, including the AID match in D19.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
Module XPI_D

    ''' <summary>
    ''' Device families known to the builders. From the predicates below, the Ctls members (for Vx,
    ''' Mx900 and Engage) are contactless, only the two Vx members are not form agents, and only the
    ''' two CAM_Engage members are Engage.
    ''' </summary>
    Friend Enum EnumXpi
        XPI_Vx
        XPI_Vx_Ctls
        XPI_Mx800
        XPI_Mx900
        XPI_Mx900_Ctls
        CAM_Engage
        CAM_Engage_Ctls
    End Enum

    ''' <summary>
    ''' This predicate and the two after it use the same pattern. Every listed member maps to a
    ''' fixed answer. Any other value, such as an integer cast to EnumXpi, raises
    ''' NotSupportedException inside the Try.
    ''' </summary>
    Friend Function IsContactless(deviceType As EnumXpi) As Boolean
        Try
            Select Case deviceType
                Case EnumXpi.XPI_Vx_Ctls, EnumXpi.XPI_Mx900_Ctls, EnumXpi.CAM_Engage_Ctls
                    Return True
                Case EnumXpi.XPI_Vx, EnumXpi.XPI_Mx800, EnumXpi.XPI_Mx900, EnumXpi.CAM_Engage
                    Return False
                Case Else
                    Throw New NotSupportedException("Device not supported.")
            End Select
        Catch ex As Exception
            ' The Catch passes the exception to Logger.LogException_LogOnly and throws whatever
            ' that call returns, so callers still see a failure.
            Throw Logger.LogException_LogOnly(ex, "IsContactless")
        End Try
    End Function

    ''' <summary>
    ''' True for both Mx800 and Mx900 and both Engage members, false only for XPI_Vx and
    ''' XPI_Vx_Ctls.
    ''' </summary>
    Friend Function IsFormAgent(deviceType As EnumXpi) As Boolean
        Try
            Select Case deviceType
                Case EnumXpi.XPI_Vx, EnumXpi.XPI_Vx_Ctls
                    Return False
                Case EnumXpi.XPI_Mx800, EnumXpi.XPI_Mx900, EnumXpi.XPI_Mx900_Ctls, EnumXpi.CAM_Engage, EnumXpi.CAM_Engage_Ctls
                    Return True
                Case Else
                    Throw New NotSupportedException("Device not supported.")
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "IsFormAgent")
        End Try
    End Function

    ''' <summary>
    ''' True only for CAM_Engage and CAM_Engage_Ctls. The other five members return False.
    ''' </summary>
    Friend Function IsEngage(deviceType As EnumXpi) As Boolean
        Try
            Select Case deviceType
                Case EnumXpi.XPI_Vx, EnumXpi.XPI_Vx_Ctls, EnumXpi.XPI_Mx800, EnumXpi.XPI_Mx900, EnumXpi.XPI_Mx900_Ctls
                    Return False
                Case EnumXpi.CAM_Engage, EnumXpi.CAM_Engage_Ctls
                    Return True
                Case Else
                    Throw New NotSupportedException("Device not supported.")
            End Select
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "IsEngage")
        End Try
    End Function

#Region " Configuration Commands "
    ''' <summary>
    ''' Builds a CA public key record: the RID, key index, modulus and exponent, each preceded by
    ''' its length, then the checksum, then an optional expiry suffix.
    ''' </summary>
    Friend Function D11_CreateCAPKFile(capk As xEMV.clsCAPK) As String
        Dim command As String = ""
        ' Each length is three-digit decimal text, so a 10-character RID becomes "010" before
        ' ToHex.
        command &= CStr(capk.RID.Length.ToString("000")).ToHex
        command &= capk.RID.ToHex
        command &= capk.PKIndex.Length.ToString("000").ToHex
        command &= capk.PKIndex.ToHex
        ' The modulus and exponent are hex text, so their length counts bytes: 256 hex characters
        ' give 128 bytes, written as "128". Both are then appended unchanged because they are
        ' already hex.
        command &= capk.Modulus.HexToBytes.Length.ToString("000").ToHex
        command &= capk.Modulus
        command &= capk.Exponent.HexToBytes.Length.ToString("000").ToHex
        command &= capk.Exponent
        command &= capk.Checksum
        ' A 40-character checksum (20 bytes) is the only case that gets the expiry suffix.
        ' Checksums of any other length end the record right after the checksum.
        If capk.Checksum.Length = 40 Then
            'ICVSS Append
            Dim icvssText As String = "3112{0}"
            ' Only the two-digit year of NowLambda plus ten years is used, appended to the fixed
            ' "3112" text.
            Dim certExpDate As Date = NowLambda.AddYears(10)
            icvssText = String.Format(icvssText, certExpDate.ToString("yy"))
            ' "1C" is appended without ToHex because the command already holds hex, so it becomes
            ' a single separator byte ahead of the suffix.
            command &= "1C"
            command &= icvssText.ToHex
        End If
        ' The length prefix is computed after the optional suffix, so it always covers the whole
        ' record.
        Return "D11".ToHex() & command.HexLength16() & command
    End Function

    ''' <summary>
    ''' D12 has one fixed argument and, unlike D11, no length prefix.
    ''' </summary>
    Friend Function D12_ClearCAPKFile() As String
        Dim command As String = ""
        command &= "00".ToHex
        Return "D12".ToHex() & command
    End Function

    ''' <summary>
    ''' Builds one contact AID entry for the EST. Unlike D17, it carries two AVN fields and no
    ''' length prefix.
    ''' </summary>
    Friend Function D13_UpdateAIDInEST(aid As xEMV.clsAID, recordNumber As Integer, aidNumber As Integer, deviceType As EnumXpi) As String
        Dim partialSelectionFlag As Byte
        ' When the AID does not allow partial matches, the flag is 0 on every device. When it
        ' does, Vx and Mx800 get 2 and Mx900 gets 1. The Engage types throw NotSupportedException,
        ' so partial matching cannot be configured for them through this function.
        Select Case aid.AllowPartialMatch
            Case True
                Select Case deviceType
                    Case EnumXpi.XPI_Vx, EnumXpi.XPI_Vx_Ctls, EnumXpi.XPI_Mx800
                        partialSelectionFlag = 2
                    Case EnumXpi.XPI_Mx900, EnumXpi.XPI_Mx900_Ctls
                        partialSelectionFlag = 1
                    Case Else
                        Throw New NotSupportedException("Device Type not supported")
                End Select
            Case False
                partialSelectionFlag = 0
            Case Else
                Throw New NotImplementedException("Unknown AllowPartialMatch value")
        End Select
        Dim command As String = ""
        ' The record and AID numbers are two-digit text, so 3 and 1 become "03" and "01". Numbers
        ' of 100 or more produce three digits and shift every later field.
        command &= recordNumber.ToString("00").ToHex()
        command &= aidNumber.ToString("00").ToHex
        command &= aid.AID.ToHexNullPadRight(32)
        command &= partialSelectionFlag.ToHex()
        command &= "".ToHexNullPadRight(3)
        command &= aid.AVN_Primary.ToHexNullPadRight(6)
        command &= aid.AVN_Secondary.ToHexNullPadRight(6)
        command &= aid.RecommendedName.ToUpper.ToHexNullPadRight(16)
        Return "D13".ToHex & command
    End Function

    ''' <summary>
    ''' Adapts an AID and the merchant settings to the full D14 parameter list. The forced-online
    ''' flag is always 0.
    ''' </summary>
    Friend Function D14_UpdateMVT(recordNumber As Integer, aid As xEMV.clsAID, [internal] As InternalSettings, cvmMask As String, terminalCategoryCode As String) As String
        Dim termCap = aid.TermCap
        ' The terminal capabilities sent to the device are the AID's value with the CVM byte
        ' masked, not the raw TermCap.
        Dim cvmList As String = CVM_MaskValue(termCap, cvmMask)
        ' Booleans become 0 or 1 with Convert.ToInt32 before NzShort. Nz supplies "5399", "1234"
        ' and "99999999" for missing merchant category, terminal and merchant IDs. The PIN-bypass
        ' flag is the digit text of its Int32 value.
        Return D14_UpdateMVT(recordNumber, aid.TargetRSPercent, aid.FloorLimit, aid.RSThreshold, aid.MaxTargetRSPercent, 0, NzShort(Convert.ToInt32(aid.AllowFallback), 0),
            aid.TACDefault, aid.TACDenial, aid.TACOnline, aid.DefaultTDOL, aid.DefaultDDOL, aid.CurrCode, cvmList, aid.AddtlTermCap, Nz([internal].Merchant_MCC, "5399"),
            Nz([internal].Merchant_TID, "1234"), Nz([internal].Merchant_MID, "99999999"), aid.AcquirerID, NzShort(Convert.ToInt32(aid.ModifyCandidateList), 0), NzShort(Convert.ToInt32(aid.IsCommonDebitAID), 0),
            Nz(Convert.ToInt32([internal].Merchant_SupportsPinBypass), ""), terminalCategoryCode)
    End Function

    ''' <summary>
    ''' The terminal capabilities with their second byte (the CVM methods) ANDed with cvmMask, two
    ''' hex digits. An empty mask leaves them as they are: "E0F8C8" with "B8" gives "E0B8C8".
    ''' </summary>
    Friend Function CVM_MaskValue(termCap As String, cvmMask As String) As String
        ' Values shorter than four characters are returned unchanged (a null termCap comes back as
        ' null), because they have no second byte to mask.
        If cvmMask.IsNullOrWhiteSpace OrElse Nz(termCap, "").Length < 4 Then Return termCap
        ' Only the first two characters of the mask are used, so "B8FF" acts as "B8".
        Dim cvmByte = Convert.ToByte(termCap.Substring(2, 2), 16) And Convert.ToByte(cvmMask.xLeft(2), 16)
        Return termCap.Substring(0, 2) & cvmByte.ToString("X2") & termCap.Substring(4)
    End Function

    Friend Function D14_UpdateMVT(
         recordNumber As Integer,
         targetRsPercent As Short,
         floorLimit As Integer,
         rsThreshold As Integer,
         maxTargetRsPercent As Short,
         merchForceOnlineFlg As Short,
         fallbackAllowed As Short,
         tacDefault As String,
         tacDenial As String,
         tacOnline As String,
         defaultTdol As String,
         defaultDdol As String,
         currencyCode As String,
         terminalCapabilities As String,
         additionalTerminalCapabilities As String,
         merchantCategoryCode As String,
         terminalID As String,
         merchantID As String,
         acquirerID As String,
         modifyCandListFlag As Short,
         autoSelectAID As Short,
         pinBypassFlag As String,
         terminalCategoryCode As String) As String

        ' Fields are written strictly in this order. Shorts take 2 bytes and Integers 4 bytes, in
        ' host byte order (on a little-endian host, the Short 1 is bytes 01 00). Changing any
        ' width or the order moves every later field. The BitConverter.GetBytes(0) call further
        ' down takes an Integer literal, so that field is 4 bytes.
        Dim command As String = ""
        'RecNumber
        command &= recordNumber.ToString("00").ToHex
        'Default = 0xFFFF
        command &= BitConverter.GetBytes(CType(-1, Short)).ToHex
        'Default = 0xFFFF
        command &= BitConverter.GetBytes(CType(-1, Short)).ToHex
        'Option Flag = 1 = Target Percentage would have to be less than maximum target precentage
        command &= BitConverter.GetBytes(CType(1, Short)).ToHex
        'Target Percentage Forcibly Online
        command &= BitConverter.GetBytes(targetRsPercent).ToHex
        'Floor Limit
        command &= BitConverter.GetBytes(floorLimit).ToHex
        'RS Threshold
        command &= BitConverter.GetBytes(rsThreshold).ToHex
        'Maximum Target Percentage
        command &= BitConverter.GetBytes(maxTargetRsPercent).ToHex
        'Force Online
        command &= BitConverter.GetBytes(merchForceOnlineFlg).ToHex
        'Default = 0x0000--Online only flag
        command &= BitConverter.GetBytes(CType(0, Short)).ToHex
        'Fallback Enabled
        command &= BitConverter.GetBytes(fallbackAllowed).ToHex
        'TAC Default
        command &= tacDefault.ToHexNullPadRight(12)
        'TAC Denial
        command &= tacDenial.ToHexNullPadRight(12)
        'TAC Online
        command &= tacOnline.ToHexNullPadRight(12)
        'TDOL
        command &= defaultTdol.Replace(" ", "").ToHexNullPadRight(66)
        'DDOL
        command &= defaultDdol.Replace(" ", "").ToHexNullPadRight(66)
        'Default = 0xFFFF
        command &= BitConverter.GetBytes(CType(-1, Short)).ToHex
        'AutoSelect AID
        command &= BitConverter.GetBytes(autoSelectAID).ToHex
        '0 = Support All Failure Reports   1 = ConnectionFailure  2 = Error in Tag54  3 = Card Error  4 = Transaction Failure
        command &= BitConverter.GetBytes(0).ToHex
        'Currency Code
        command &= currencyCode.PadLeft(4, "0"c).ToHexNullPadRight(6)
        'Currency Code
        command &= currencyCode.PadLeft(4, "0"c).ToHexNullPadRight(6)
        'Terminal Capabilities
        command &= terminalCapabilities.ToHexNullPadRight(8)
        'Additional Terminal Capabilities
        command &= additionalTerminalCapabilities.ToHexNullPadRight(12)
        ' From here to the end, the only values taken from parameters are the merchant category,
        ' terminal category, terminal ID, merchant ID, acquirer ID, PIN-bypass flag and
        ' modifyCandListFlag. Every other field is a constant shared by all MVT records.
        command &= "22".ToHexNullPadRight(4) 'Ignore... for future
        'Category Code --- Transaction Type
        command &= merchantCategoryCode.ToHexNullPadRight(6)
        'TerminalCategoryCode --- Terminal Type
        command &= terminalCategoryCode.ToHexNullPadRight(4)
        'TerminalID (Store ID)
        command &= terminalID.ToHexNullPadRight(9)
        'MerchantID 
        command &= merchantID.ToHexNullPadRight(16)
        'AcquirerID
        command &= acquirerID.ToHexNullPadRight(14)
        'Offline Limit
        command &= "FF".ToHexNullPadRight(3)
        'Pin Bypass Flag
        command &= pinBypassFlag.ToHexNullPadRight(2)
        'Default Transaction Currency
        command &= "060".ToHexNullPadRight(4)
        'Default Transaction Currency Exponent
        command &= "0".ToHexNullPadRight(2)
        'Default Merchant Currency Code
        command &= "8".ToHexNullPadRight(2)
        'Default Merchant Currency Exponent
        command &= "0".ToHexNullPadRight(3)
        'Default Reporting Currency Code
        command &= "0".ToHexNullPadRight(2)
        'Default Reporting Currency Exponent
        command &= "0".ToHexNullPadRight(3)
        'Option Flags
        command &= "1".ToHexNullPadRight(2)
        'Default Value for Pin Sent by Reader
        command &= BitConverter.GetBytes(CShort(0)).ToHex
        'Number of Descriptions
        'Set to 0
        command &= BitConverter.GetBytes(CShort(0)).ToHex
        'Number of ADT records
        'Set to 0
        command &= BitConverter.GetBytes(CShort(0)).ToHex
        'Option Flags
        '0 or 1
        command &= BitConverter.GetBytes(modifyCandListFlag).ToHex
        'Language Preference 1
        command &= "".ToHexNullPadRight(21)
        'Language Preference 2
        command &= "".ToHexNullPadRight(21)
        'Language Preference 3
        command &= "".ToHexNullPadRight(21)
        'Number of TRM Data Records
        command &= BitConverter.GetBytes(CShort(2)).ToHex
        'Number of ACT Records
        command &= BitConverter.GetBytes(CShort(0)).ToHex
        'Value for EMV Default Transaction Qualifiers
        command &= BitConverter.GetBytes(CShort(0)).ToHex
        'pad reserved
        command &= "".ToHexNullPadRight(15)

        'Prefix
        Return "D14".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' Builds an EST record for an AID's scheme. The name is uppercased into 36, the RID into 11,
    ''' and the RID with ".CSN" appended names a 32-wide entry.
    ''' </summary>
    Friend Function D15_UpdateEST(recordNumber As Integer, aid As xEMV.clsAID) As String
        Dim command As String = ""
        command &= recordNumber.ToString("00").ToHex()
        command &= "".ToHexNullPadRight(4)
        command &= aid.RecommendedName.ToUpper.ToHexNullPadRight(36)
        command &= aid.RID.ToHexNullPadRight(11)
        command &= (aid.RID & ".CSN").ToHexNullPadRight(32)
        ' The record number appears a second time as one raw byte, so 5 gives both "05" text and
        ' byte 05. CType to Byte throws OverflowException above 255.
        command &= CType(recordNumber, Byte).ToHex
        command &= "".ToHexNullPadRight(3)
        command &= "".ToHexNullPadRight(31)
        'Prefix
        Return "D15".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' The table number and record count are written as two and three digits (3 and 12 give "03"
    ''' and "012"), with no length prefix.
    ''' </summary>
    Friend Function D16_CreateEMVTables(tableNumber As Integer, recordCount As Integer) As String
        Dim command As String = ""
        command &= tableNumber.ToString("00").ToHex()
        command &= recordCount.ToString("000").ToHex
        Return "D16".ToHex() & command
    End Function

    ''' <summary>
    ''' One contactless AID of the EEST: like D13 for the EST, plus the number of the EMVT record
    ''' (the card group) the AID uses. Carries a HexLength16 prefix.
    ''' </summary>
    Friend Function D17_UpdateEEST(aid As xEMV.clsAID, recordNumber As Integer, emvtRecordNumber As Integer, aidNumber As Integer, partialSelectionFlag As Byte) As String
        Dim command As String = ""
        command &= recordNumber.ToString("00").ToHex()
        command &= aidNumber.ToString("00").ToHex
        command &= aid.AID.ToHexNullPadRight(32)
        command &= partialSelectionFlag.ToHex()
        ' The EMVT record number is three-digit text, matching the "000" format D19 uses for its
        ' record number.
        command &= emvtRecordNumber.ToString("000").ToHex
        command &= aid.RecommendedName.ToUpper.ToHexNullPadRight(16)
        Return "D17".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' This overload sends the command code alone, with no fields and no length.
    ''' </summary>
    Friend Function D18_InitContactlessReaderAndEMVKernel() As String
        Dim command As String = ""
        Return "D18".ToHex & command
    End Function

    Friend Function D18_InitContactlessReaderAndEMVKernel(belowFloorLimitTermCapabilities As String, aboveFloorLimitTermCapabilities As String, floorLimit As String) As String
        Dim command As String = ""
        command &= belowFloorLimitTermCapabilities.ToHexNullPadRight(6)
        command &= aboveFloorLimitTermCapabilities.ToHexNullPadRight(6)
        ' The floor limit is zero-padded on the left to 12 characters before encoding, so "1500"
        ' becomes "000000001500".
        command &= floorLimit.ToString.PadLeft(12, "0").ToHexNullPadRight(12)
        Return "D18".ToHex & command
    End Function

    ''' <summary>
    ''' Builds an EMVT contactless record from the AID's Ctls limits, TACs, TTQ and capabilities.
    ''' mvtIndex is two-digit text pointing at a D14 record.
    ''' </summary>
    Friend Function D19_UpdateEMVT(recordNumber As Integer, aid As xEMV.clsAID, mvtIndex As Integer) As String
        Dim command As String = ""
        command &= recordNumber.ToString("000").ToHex
        ' The AID A0000000033010 always gets the group name "VISA". With Option Compare Text,
        ' lowercase hex also matches. Every other AID uses its own GroupName.
        command &= If(aid.AID = "A0000000033010", "VISA", aid.GroupName).ToUpper.ToHexNullPadRight(20)
        command &= aid.CtlsFloorLimit.ToHexNullPadRight(12)
        command &= aid.CtlsCVMLimit.ToHexNullPadRight(12)
        command &= aid.CtlsTRNLimit.ToHexNullPadRight(12)
        command &= aid.CtlsTACDefault.ToHexNullPadRight(10)
        command &= aid.CtlsTACDenial.ToHexNullPadRight(10)
        command &= aid.CtlsTACOnline.ToHexNullPadRight(10)
        command &= aid.TTQ.ToHexNullPadRight(8)
        command &= mvtIndex.ToString("00").ToHex
        command &= aid.CtlsTermCap.ToHexNullPadRight(6)
        command &= aid.AddtlTermCap.ToHexNullPadRight(10)

        ' Both currency fields are written only when CurrCode is non-empty, so an empty code makes
        ' the record shorter. HexLength16 is computed afterwards and reflects the shorter length.
        If aid.CurrCode <> "" Then
            command &= aid.CurrCode.ToHexNullPadRight(3)
        End If
        If aid.CurrCode <> "" Then
            command &= aid.CurrCode.ToHexNullPadRight(3)
        End If

        'Prefix
        Return "D19".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' The caller's hex is sent after the code unchanged, with no length prefix, so hexData must
    ''' already be complete.
    ''' </summary>
    Friend Function D20_UpdateICCT(hexData As String) As String
        Return "D20".ToHex() & hexData
    End Function

    ''' <summary>
    ''' Builds an MCAT record tied to an EEST record number. The capability fields are encoded
    ''' unpadded, so their width is set by the caller's text. The record ends with the fixed "7A"
    ''' value.
    ''' </summary>
    Friend Function D21_UpdateMCAT(recordNumber As Integer, eestRecordNumber As Integer, cardInputCap As String, securityCap As String, emvCvmRequiredCap As String, emvNoCvmRequiredCap As String, msrCvmRequiredCap As String, msrNoCvmRequiredCap As String, defaultUdol As String, readerCtlsTransactionLimitNoOnDeviceCvm As Integer, readerCtlsTransactionLimitOnDeviceCvm As Integer, kernelConfig As String) As String
        Dim command As String = ""
        command &= recordNumber.ToString("000").ToHex
        command &= eestRecordNumber.ToString("00").ToHex
        command &= cardInputCap.ToHex
        command &= securityCap.ToHex
        command &= emvCvmRequiredCap.ToHex
        command &= emvNoCvmRequiredCap.ToHex
        command &= msrCvmRequiredCap.ToHex
        command &= msrNoCvmRequiredCap.ToHex
        command &= defaultUdol.ToHexNullPadRight(20)
        ' The integer limits become plain decimal text before padding to 12, so 5000 becomes
        ' "5000".
        command &= CType(readerCtlsTransactionLimitNoOnDeviceCvm.ToString, String).ToHexNullPadRight(12)
        command &= CType(readerCtlsTransactionLimitOnDeviceCvm.ToString, String).ToHexNullPadRight(12)
        command &= kernelConfig.ToHex
        command &= "7A".ToHex
        Return "D21".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' Builds the D22 record: custom data padded to 20, two counters written as hex bytes, then two
    ''' balance flags as digit text.
    ''' </summary>
    Friend Function D22_UpdateMCCT(merchCustomData As String, maxNumTornTransRec As Integer, maxLifeOfTornTransRec As Integer, balReadBeforeGac As Integer, balReadAfterGac As Integer) As String
        ' Hex gives uppercase digits, and xRight keeps the last four after zero-padding. For
        ' example, 300 becomes "012C", and values above FFFF keep only their low four digits
        ' (70000 becomes "1170").
        Dim strMaxTornRecFile As String = xRight("0000" & Hex(maxNumTornTransRec), 4)
        Dim strMaxLifeOfTornRecFileInDays As String = xRight("0000" & Hex(maxLifeOfTornTransRec), 4)

        Dim command As String = ""
        command &= merchCustomData.ToHexNullPadRight(20)
        ' The two bytes are joined with a hyphen ("01-2C") rather than through ToHex, and this
        ' function leaves the hyphens in the returned string.
        command &= xLeft(strMaxTornRecFile, 2) & "-" & xRight(strMaxTornRecFile, 2)
        command &= xLeft(strMaxLifeOfTornRecFileInDays, 2) & "-" & xRight(strMaxLifeOfTornRecFileInDays, 2)
        ' Each balance flag is formatted with "0", so 1 gives "1" and 10 gives "10".
        command &= balReadBeforeGac.ToString("0").ToHex
        command &= balReadAfterGac.ToString("0").ToHex
        Return "D22".ToHex() & command.HexLength16() & command
    End Function

    ''' <summary>
    ''' Builds an MCRT record for an EEST entry. Its limit parameters are already strings, unlike
    ''' D21's integers.
    ''' </summary>
    Friend Function D23_UpdateMCRT(aid As xEMV.clsAID, eestRecNumber As Integer, securityCapabilities As String, emvCvmRequiredCap As String, emvNoCvmRequiredCap As String, readerCtlsTransactionLimitNoOnDeviceCvm As String, readerCtlsTransactionLimitOnDeviceCvm As String, kernelConfig As String) As String
        Dim command As String = ""
        command &= eestRecNumber.ToString("00").ToHex
        command &= aid.CtlsCVMLimit.ToHexNullPadRight(12)
        command &= aid.CtlsTRNLimit.ToHexNullPadRight(12)
        command &= aid.CtlsTermCap.ToHexNullPadRight(6)
        command &= aid.CtlsTACDefault.ToHexNullPadRight(10)
        ' This field is the constant FFFFFFFFFF and is not taken from the AID, unlike the TAC
        ' default and TAC online fields on either side of it.
        command &= "FFFFFFFFFF".ToHexNullPadRight(10)
        command &= aid.CtlsTACOnline.ToHexNullPadRight(10)
        command &= securityCapabilities.ToHexNullPadRight(2)
        command &= emvCvmRequiredCap.ToHex
        command &= emvNoCvmRequiredCap.ToHex
        command &= readerCtlsTransactionLimitNoOnDeviceCvm.ToHexNullPadRight(12)
        command &= readerCtlsTransactionLimitOnDeviceCvm.ToHexNullPadRight(12)
        command &= kernelConfig.ToHex
        'Prefix
        Return "D23".ToHex & command.HexLength16 & command
    End Function

    ''' <summary>
    ''' Each flag is one decimal digit sent through ToHex, with no separators and no length prefix.
    ''' The trailing fields are fixed zeros.
    ''' </summary>
    Friend Function D25_SetOptionalEMVFlags(enableVisaDebit As Boolean, ctlsMode As Byte, pdolSupport As Boolean, valueLinkContactlessSupport As Boolean, amexContactlessMode As Byte, mobileSupport As Boolean, usDebitEmvFlagMxOnly As Byte) As String
        Dim command As String = ""
        ' In VB, CInt(True) is -1, so Math.Abs turns True into 1 and False stays 0.
        command &= CType(Math.Abs(CInt(enableVisaDebit)), Integer).ToString("0").ToHex
        command &= CType(ctlsMode, Integer).ToString("0").ToHex
        command &= CType(Math.Abs(CInt(pdolSupport)), Integer).ToString("0").ToHex
        command &= CType(Math.Abs(CInt(valueLinkContactlessSupport)), Integer).ToString("0").ToHex
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'uxpiVoyager
        command &= CType(amexContactlessMode, Integer).ToString("0").ToHex
        command &= CType(Math.Abs(CInt(mobileSupport)), Integer).ToString("0").ToHex
        command &= CType(usDebitEmvFlagMxOnly, Integer).ToString("0").ToHex
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_Mx800 UCEFF
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'XpiMx900 UCEFF CTLS
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'XpiMx800 LETO
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'XpiMx900 LETO
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_Vx_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_Mx800_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_Mx900_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_MeaPOS FEE
        Return "D25".ToHex & command
    End Function

    ''' <summary>
    ''' Same flag encoding as D25_SetOptionalEMVFlags, but it adds Visa TTQ and Mastercard MChip
    ''' modes and puts a hyphen after most fields. The hyphens are not removed here.
    ''' </summary>
    Friend Function D25_SetOptionalEMVFlags_New(enableVisaDebit As Boolean, ctlMode As Byte, pdolSupport As Boolean, valueLinkContactlessSupport As Boolean, amexContactlessMode As Byte, mobileSupport As Boolean, visaTtqMode As Byte, masterCardMchipMode As Byte, UsDebitEmvFlagMxOnly As Byte) As String
        Dim command As String = ""
        command &= CType(Math.Abs(CInt(enableVisaDebit)), Integer).ToString("0").ToHex & "-"
        command &= CType(ctlMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(pdolSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(valueLinkContactlessSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'uxpiVoyager
        command &= CType(amexContactlessMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(mobileSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(UsDebitEmvFlagMxOnly, Integer).ToString("0").ToHex
        command &= CType(visaTtqMode, Integer).ToString("0").ToHex & "-"
        command &= CType(masterCardMchipMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Vx_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx800_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx900_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex 'Xpi_MeaPOS FEE
        Return "D25".ToHex & command
    End Function

    ''' <summary>
    ''' Engage variant of D25: it checks the mode bytes first, then encodes the flags with hyphens
    ''' between them, and it carries the Interac switch.
    ''' </summary>
    Friend Function D25_SetOptionalEMVFlags_CAM(enableVisaDebit As Boolean,
                                                enableContactless As Boolean,
                                                pdolSupport As Boolean,
                                                valueLinkContactlessSupport As Boolean,
                                                amexContactlessMode As Byte,
                                                mobileSupport As Boolean,
                                                dpasContactlessMode As Byte,
                                                visaTtqMode As Byte,
                                                masterCardMchipMode As Byte,
                                                enableInterac As Boolean) As String
        ' Each mode must be one of its listed values, or ArgumentOutOfRangeException is thrown
        ' before anything is built. For example, amexContactlessMode 3 fails.
        If amexContactlessMode.NotIn(1, 2) Then Throw New ArgumentOutOfRangeException($"Invalid Amex Contactless Mode [{amexContactlessMode.ToString("0")}]. Valid values: [1 (MSD), 2 (MSD/EMV)] ")
        If dpasContactlessMode.NotIn(1, 2, 3, 9) Then Throw New ArgumentOutOfRangeException($"Invalid DPAS Contactless Mode [{dpasContactlessMode.ToString("0")}]. Valid values: [1 (MSD), 2 (MSD/EMV), 3 (EMV), 9 (Not supported)] ")
        If visaTtqMode.NotIn(1, 2, 3, 9) Then Throw New ArgumentOutOfRangeException($"Invalid Visa TTQ Mode [{visaTtqMode.ToString("0")}]. Valid values: [1 (MSD), 2 (MSD/qVSDC), 3 (qVSDC), 9 (Not supported)] ")
        If masterCardMchipMode.NotIn(1, 2, 3, 9) Then Throw New ArgumentOutOfRangeException($"Invalid Mastercard MChip Mode [{masterCardMchipMode.ToString("0")}]. Valid values: [1 (MSD), 2 (MSD/EMV), 9 (Not supported)] ")

        Dim command As String = ""
        command &= CType(Math.Abs(CInt(enableVisaDebit)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(enableContactless)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(pdolSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(valueLinkContactlessSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'uxpiVoyager
        command &= CType(amexContactlessMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(mobileSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(dpasContactlessMode, Integer).ToString("0").ToHex
        command &= CType(visaTtqMode, Integer).ToString("0").ToHex & "-"
        command &= CType(masterCardMchipMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(enableInterac)), Integer).ToString("0").ToHex & "-" 'enableInterac
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx800_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx900_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_MeaPOS FEE
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex  'Xpi_MeaPOS FEE
        Return "D25".ToHex & command
    End Function
    ''' <summary>
    ''' Same layout as the Engage variant, but it has no range checks and no Interac field, and
    ''' dpasMode is followed by a hyphen.
    ''' </summary>
    Friend Function D25_SetOptionalEMVFlags_CXPI(enableVisaDebit As Boolean,
                                                enableContactless As Boolean,
                                                pdolSupport As Boolean,
                                                valueLinkContactlessSupport As Boolean,
                                                amexContactlessMode As Byte,
                                                mobileSupport As Boolean,
                                                visaTtqMode As Byte,
                                                MasterCardMchipMode As Byte, dpasMode As Byte) As String
        Dim command As String = ""
        command &= CType(Math.Abs(CInt(enableVisaDebit)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(enableContactless)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(pdolSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(valueLinkContactlessSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'uxpiVoyager
        command &= CType(amexContactlessMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(mobileSupport)), Integer).ToString("0").ToHex & "-"
        command &= CType(dpasMode, Integer).ToString("0").ToHex & "-"
        command &= CType(visaTtqMode, Integer).ToString("0").ToHex & "-"
        command &= CType(MasterCardMchipMode, Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Vx_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx800_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_Mx900_TCON
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-" 'Xpi_MeaPOS FEE
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex & "-"
        command &= CType(Math.Abs(CInt(0)), Integer).ToString("0").ToHex  'Xpi_MeaPOS FEE
        Return "D25".ToHex & command
    End Function

#End Region

#Region "Data Preload Commands"
    ''' <summary>
    ''' Wraps one block of a file upload in DFE001 to DFE006 tag-length-value entries, then prefixes
    ''' D50 and a HexLength16 length.
    ''' </summary>
    Friend Function D50_UploadINICommand(blockNumber As Integer, fileName As String, fileSize As Integer, dataSize As Integer, data As Byte(), checkSum As String) As String
        Dim command As String = ""
        Dim length As Integer = System.IO.Path.GetFileName(fileName).Length
        ' The length byte is two hex digits counting only the file-name part from
        ' Path.GetFileName, so a 10-character name gives "0A".
        command &= "DFE0" & 1.ToString("00") & length.ToString("X2") & fileName.ToHex
        ' Block 0 is marked "01" and every later block "02".
        command &= "DFE0" & 2.ToString("00") & 1.ToString("00") & If(blockNumber = 0, "01", "02")
        If Not checkSum.IsNullOrEmpty Then
            ' The checksum entry is included only when a checksum is supplied. Its declared length
            ' is 0x14, which is 20 bytes.
            command &= "DFE0" & 3.ToString("00") & "14" & checkSum
        End If
        ' Data size and file size are eight hex digits each, so 4096 becomes "00001000".
        command &= "DFE0" & 4.ToString("00") & "04" & dataSize.ToString("X8")
        command &= "DFE0" & 5.ToString("00") & "04" & fileSize.ToString("X8")
        ' Under BER-TLV rules, length byte 82 means two length bytes follow, here the data size as
        ' four hex digits. The data is followed by "03".
        command &= "DFE0" & 6.ToString("00") & "82" & dataSize.ToString("X4") & data.ToHex & 3.ToString("00")
        ' The Replace removes every hyphen from the assembled string, including the prefix.
        Return ("D50".ToHex & command.HexLength16() & command).Replace("-", String.Empty)
    End Function


#End Region

End Module
End Namespace
