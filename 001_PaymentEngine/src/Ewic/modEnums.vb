Namespace PaymentEngine.Ewic
''' <summary>
''' WSPI - WIC Payment Interface
''' Used by CAD to validate card, authorize purchase and make payment
''' </summary>
Module modEnums

    ''' <summary>
    ''' Valid WSPI Return Codes
    ''' Private/Reserved values = 9994 - 9998
    ''' </summary>
    Friend Enum EnumWSPIReturnCode

        ''' <summary>
        ''' The S suffix makes each literal a Short. The enum itself stays Integer, which the wider
        ''' private values need.
        ''' </summary>
        WSPI_OK = &H0S ' "Execution completed successfully"
        WSPI_ACCESS_DENIED = &H1S ' "The applicable ACR was not fulfilled"
        WSPI_BAD_AID = &H2S ' "The specified Application Identifiers (AID) does not exist"
        WSPI_BAD_AUTH = &H3S ' "Invalid authentication data"
        WSPI_BAD_PARAM = &H4S ' "One or more of the specified parameters is incorrect"
        WSPI_CARD_ABSENT = &H5S ' "The card associated With the specified card handle is not present"
        WSPI_CARD_REMOVED = &H6S ' "The card associated With the specified card handle has been removed"
        WSPI_DELETE_ERROR = &H7S ' "Error encountered While trying to delete the specified data"
        WSPI_INSUFFICIENT_BUFFER = &H8S ' "The buffer allocated by the calling application is too small"
        WSPI_NO_CARDSERVICE = &H9S ' "The smart card associated With the specified card handle does not provide the requested service"
        WSPI_PIN_LOCKED = &HAS ' "The PIN is locked"
        WSPI_READ_ERROR = &HBS ' "Error encountered While attempting to read the specified data"
        WSPI_TIMEOUT_ERROR = &HCS ' "A connection could not be established With the card before the timeout value expired"
        WSPI_TERMINAL_AUTH = &HDS ' "The card reader has performed a successful Internal Authentication With the card"
        WSPI_UNKNOWN_ERROR = &HES ' "The requested operation has generated an unspecified error"
        WSPI_UNKNOWN_READER = &HFS ' "The specified reader does not exist"
        WSPI_UNKNOWN_CARD = &H10S ' "The specified card does not exist"
        WSPI_READER_UNAVAILABLE = &H11S ' "The specified reader is unavailable"
        WSPI_READER_BUSY = &H12S ' "The specified reader is busy"
        WSPI_UNKNOWN_KEY = &H13S ' "The specified key number does not exist"
        WSPI_RESTORE_FAILED = &H14S ' "Attempt to restore balance after reversal failed"
        WSPI_APP_NOT_READY = &H15S ' "CAD application not configured/ready to process WIC WMP messages"
        WSPI_AGENCIES_UNAVAILABLE = &H16S ' "No WIC State Agencies loaded in CAD"
        WSPI_TENDER_MISMATCH = &H17S ' "Another tender (other than WIC) was selected on CAD"
        WSPI_MSG_BUSY = &H18S ' "Received New WIC WMP message While previous message is still being processed"
        WSPI_INVALID_FLOW = &H19S ' "WIC WMP messages out of order"
        ''' <summary>
        ''' Values jump from &amp;H19 to &amp;H20, so &amp;H1A through &amp;H1F are not members and
        ''' map to the Case Else message.
        ''' </summary>
        WSPI_INVALID_NUM_BYTES = &H20S ' "An invalid maximum number of bytes parameter sent"
        ''' <summary>
        ''' Purse and benefit codes start at &amp;H80. Any value from &amp;HA0 up to the private
        ''' range has no member.
        ''' </summary>
        WSPI_PURSE_ERROR = &H80S ' "Error executing purse Function. Check item error for details."
        WSPI_INVALID_CATEGORY = &H81S ' "Category code unknown to this Module"
        WSPI_INVALID_SUBCATEGORY = &H82S ' "Subcategory code unknown to this Module"
        WSPI_INVALID_UNIT = &H83S ' "Error encountered connected to the unit parameter"
        WSPI_INSUFFICIENT_BALANCE = &H84S ' "Debit attempt will lower the benefit balance below zero"
        WSPI_EXCEEDS_MAX_BALANCE = &H85S ' "Credit attempt exceeds WIC State Agency defined limit on item"
        WSPI_CARD_BLOCKED = &H86S ' "The debit or balance inquiry transactions are blocked on the card"
        WSPI_BENEFITS_EXPIRED = &H87S ' "The WIC benefits on the card have expired"
        WSPI_BENEFITS_CONFLICT = &H88S ' "At least one WIC benefit parameters on the card is out of range"
        WSPI_ALREADY_APPLIED = &H89S ' "The staged transaction has already been posted to the card"
        WSPI_PERIOD_NOT_ON_CARD = &H8AS ' "The staged benefits are not valid for the current date"
        WSPI_CARD_REAUTHENTICATED = &H8BS ' "The specified card was re-authenticated by the ECR."
        WSPI_WIC_TRAN_CANCELLED = &H8CS ' "The transaction was cancelled."
        WSPI_NO_PREV_READ = &H8DS ' "The card was not previously read."
        WSPI_PIN_ENTRY_CANCELLED = &H8ES ' "The PIN entry was cancelled."
        WSPI_EMPTY_PRESCRIPTION = &H8FS ' "There are no benefit balances on the card."
        WSPI_INVALID_PIN = &H90S ' "The PIN was invalid."
        WSPI_INVALID_MSGLEN = &H91S ' "The length of the message was invalid."
        WSPI_NO_UPDATE = &H92S ' "No update was provided."
        WSPI_CARD_TYPE_ERROR = &H93S ' "The card type is in error."
        WSPI_INVALID_MSG_DATA = &H94S ' "The message data is invalid."
        WSPI_CS_NREAD_ERROR = &H95S ' "The card sequence number could not be read."
        WSPI_CARD_NUM_READ_ERROR = &H96S ' "The card number could not be read."
        WSPI_WIC_ADMIN_READ_ERROR = &H97S ' "The administrative data could not be read."
        WSPI_CRYPTO_AUTH_ERROR = &H98S ' "The authorization cryptographic information was in error."
        WSPI_BIN_ERROR = &H99S ' "The BIN provided is in error."
        WSPI_INVALID_PIN_LOCK = &H9AS ' "The PIN lock value is invalid."
        WSPI_WIC_AUTHORITY_ERROR = &H9BS ' "The WIC Authority information is in error."
        WSPI_GROCER_BLOCKED = &H9CS ' "The WIC Vendor is not allowed."
        WSPI_PIN_ALREADY_BLOCKED = &H9DS ' "The PIN on the card is already blocked."
        WSPI_FUTURE_LOCK_CARD_DATE = &H9ES ' "The lock date provided is for a future date."
        WSPI_BAD_LOCK_CARD_DATA = &H9FS ' "The lock card value is invalid."
        'Note:WSPI_PRIVATE_9999 is missing intentionally
        WSPI_PRIVATE_9994 = &H9994
        WSPI_PRIVATE_9995 = &H9995
        WSPI_PRIVATE_9996 = &H9996
        WSPI_PRIVATE_9997 = &H9997
        WSPI_PRIVATE_9998 = &H9998
    End Enum

    ''' <summary>
    ''' The underscore prefix is needed because a member name cannot start with a digit. It also
    ''' keeps the names matching the two-character text the reader returns.
    ''' </summary>
    Friend Enum EnumPinResultCode
        _00 = 0
        _01 = 1
        _02 = 2
        _03 = 3
        _04 = 4
        _05 = 5
        ''' <summary>
        ''' FF, LL and PP are matched by name from the reader's text. Their numbers 6 to 8 only
        ''' order the enum and are not sent by the reader.
        ''' </summary>
        FF = 6
        LL = 7
        PP = 8
    End Enum

    Friend Enum EnumProcessingMode
        Normal = 0
        Training = 1
        Certification = 2
    End Enum

    ''' <summary>
    ''' Get messages from WSPI return codes.
    ''' </summary>
    ''' <param name="ErrorCode"></param>
    ''' <returns>String</returns>
    Friend Function GetErrorCodeMessage(ByVal ErrorCode As EnumWSPIReturnCode) As String
        ' Each message repeats the text in the enum member's comment. Keep the two in step when a
        ' code is added.
        Select Case ErrorCode
            Case EnumWSPIReturnCode.WSPI_OK : Return "Execution completed successfully"
            Case EnumWSPIReturnCode.WSPI_ACCESS_DENIED : Return "The applicable ACR was not fulfilled"
            Case EnumWSPIReturnCode.WSPI_BAD_AID : Return "The specified Application Identifiers (AID) does not exist"
            Case EnumWSPIReturnCode.WSPI_BAD_AUTH : Return "Invalid authentication data"
            Case EnumWSPIReturnCode.WSPI_BAD_PARAM : Return "One or more of the specified parameters is incorrect"
            Case EnumWSPIReturnCode.WSPI_CARD_ABSENT : Return "The card associated With the specified card handle is not present"
            Case EnumWSPIReturnCode.WSPI_CARD_REMOVED : Return "The card associated With the specified card handle has been removed"
            Case EnumWSPIReturnCode.WSPI_DELETE_ERROR : Return "Error encountered While trying to delete the specified data"
            Case EnumWSPIReturnCode.WSPI_INSUFFICIENT_BUFFER : Return "The buffer allocated by the calling application is too small"
            Case EnumWSPIReturnCode.WSPI_NO_CARDSERVICE : Return "The smart card associated With the specified card handle does not provide the requested service"
            Case EnumWSPIReturnCode.WSPI_PIN_LOCKED : Return "The PIN is locked"
            Case EnumWSPIReturnCode.WSPI_READ_ERROR : Return "Error encountered While attempting to read the specified data"
            Case EnumWSPIReturnCode.WSPI_TIMEOUT_ERROR : Return "A connection could not be established With the card before the timeout value expired"
            Case EnumWSPIReturnCode.WSPI_TERMINAL_AUTH : Return "The card reader has performed a successful Internal Authentication With the card"
            Case EnumWSPIReturnCode.WSPI_UNKNOWN_ERROR : Return "The requested operation has generated an unspecified error"
            Case EnumWSPIReturnCode.WSPI_UNKNOWN_READER : Return "The specified reader does not exist"
            Case EnumWSPIReturnCode.WSPI_UNKNOWN_CARD : Return "The specified card does not exist"
            Case EnumWSPIReturnCode.WSPI_READER_UNAVAILABLE : Return "The specified reader is unavailable"
            Case EnumWSPIReturnCode.WSPI_READER_BUSY : Return "The specified reader is busy"
            Case EnumWSPIReturnCode.WSPI_UNKNOWN_KEY : Return "The specified key number does not exist"
            Case EnumWSPIReturnCode.WSPI_RESTORE_FAILED : Return "Attempt to restore balance after reversal failed"
            Case EnumWSPIReturnCode.WSPI_APP_NOT_READY : Return "CAD application not configured/ready to process WIC WMP messages"
            Case EnumWSPIReturnCode.WSPI_AGENCIES_UNAVAILABLE : Return "No WIC State Agencies loaded in CAD"
            Case EnumWSPIReturnCode.WSPI_TENDER_MISMATCH : Return "Another tender (other than WIC) was selected on CAD"
            Case EnumWSPIReturnCode.WSPI_MSG_BUSY : Return "Received New WIC WMP message While previous message is still being processed"
            Case EnumWSPIReturnCode.WSPI_INVALID_FLOW : Return "WIC WMP messages out of order"
            Case EnumWSPIReturnCode.WSPI_INVALID_NUM_BYTES : Return "An invalid maximum number of bytes parameter sent"
            Case EnumWSPIReturnCode.WSPI_PURSE_ERROR : Return "Error executing purse Function. Check item error for details."
            Case EnumWSPIReturnCode.WSPI_INVALID_CATEGORY : Return "Category code unknown to this Module"
            Case EnumWSPIReturnCode.WSPI_INVALID_SUBCATEGORY : Return "Subcategory code unknown to this Module"
            Case EnumWSPIReturnCode.WSPI_INVALID_UNIT : Return "Error encountered connected to the unit parameter"
            Case EnumWSPIReturnCode.WSPI_INSUFFICIENT_BALANCE : Return "Debit attempt will lower the benefit balance below zero"
            Case EnumWSPIReturnCode.WSPI_EXCEEDS_MAX_BALANCE : Return "Credit attempt exceeds WIC State Agency defined limit on item"
            Case EnumWSPIReturnCode.WSPI_CARD_BLOCKED : Return "The debit or balance inquiry transactions are blocked on the card"
            Case EnumWSPIReturnCode.WSPI_BENEFITS_EXPIRED : Return "The WIC benefits on the card have expired"
            Case EnumWSPIReturnCode.WSPI_BENEFITS_CONFLICT : Return "At least one WIC benefit parameters on the card is out of range"
            Case EnumWSPIReturnCode.WSPI_ALREADY_APPLIED : Return "The staged transaction has already been posted to the card"
            Case EnumWSPIReturnCode.WSPI_PERIOD_NOT_ON_CARD : Return "The staged benefits are not valid for the current date"
            Case EnumWSPIReturnCode.WSPI_CARD_REAUTHENTICATED : Return "The specified card was re-authenticated by the ECR."
            Case EnumWSPIReturnCode.WSPI_WIC_TRAN_CANCELLED : Return "The transaction was cancelled."
            Case EnumWSPIReturnCode.WSPI_NO_PREV_READ : Return "The card was not previously read."
            Case EnumWSPIReturnCode.WSPI_PIN_ENTRY_CANCELLED : Return "The PIN entry was cancelled."
            Case EnumWSPIReturnCode.WSPI_EMPTY_PRESCRIPTION : Return "There are no benefit balances on the card."
            Case EnumWSPIReturnCode.WSPI_INVALID_PIN : Return "The PIN was invalid."
            Case EnumWSPIReturnCode.WSPI_INVALID_MSGLEN : Return "The length of the message was invalid."
            Case EnumWSPIReturnCode.WSPI_NO_UPDATE : Return "No update was provided."
            Case EnumWSPIReturnCode.WSPI_CARD_TYPE_ERROR : Return "The card type is in error."
            Case EnumWSPIReturnCode.WSPI_INVALID_MSG_DATA : Return "The message data is invalid."
            Case EnumWSPIReturnCode.WSPI_CS_NREAD_ERROR : Return "The card sequence number could not be read."
            Case EnumWSPIReturnCode.WSPI_CARD_NUM_READ_ERROR : Return "The card number could not be read."
            Case EnumWSPIReturnCode.WSPI_WIC_ADMIN_READ_ERROR : Return "The administrative data could not be read."
            Case EnumWSPIReturnCode.WSPI_CRYPTO_AUTH_ERROR : Return "The authorization cryptographic information was in error."
            Case EnumWSPIReturnCode.WSPI_BIN_ERROR : Return "The BIN provided is in error."
            Case EnumWSPIReturnCode.WSPI_INVALID_PIN_LOCK : Return "The PIN lock value is invalid."
            Case EnumWSPIReturnCode.WSPI_WIC_AUTHORITY_ERROR : Return "The WIC Authority information is in error."
            Case EnumWSPIReturnCode.WSPI_GROCER_BLOCKED : Return "The WIC Vendor is not allowed."
            Case EnumWSPIReturnCode.WSPI_PIN_ALREADY_BLOCKED : Return "The PIN on the card is already blocked."
            Case EnumWSPIReturnCode.WSPI_FUTURE_LOCK_CARD_DATE : Return "The lock date provided is for a future date."
            Case EnumWSPIReturnCode.WSPI_BAD_LOCK_CARD_DATA : Return "The lock card value is invalid."
            Case EnumWSPIReturnCode.WSPI_PRIVATE_9994 : Return "Private Code"
            Case EnumWSPIReturnCode.WSPI_PRIVATE_9995 : Return "Private Code"
            Case EnumWSPIReturnCode.WSPI_PRIVATE_9996 : Return "Private Code"
            Case EnumWSPIReturnCode.WSPI_PRIVATE_9997 : Return "Private Code"
            Case EnumWSPIReturnCode.WSPI_PRIVATE_9998 : Return "Private Code"
            ' Covers gaps in the numbering, values past &H9F, and anything parsed from unexpected
            ' hex.
            Case Else : Return "Uknown"
        End Select

    End Function

    Friend Function HexStringToEnumWSPIReturnCode(ByVal HexString As String) As EnumWSPIReturnCode
        ' The text is read as hexadecimal. For example, "8A" gives 138, which is
        ' WSPI_PERIOD_NOT_ON_CARD, and "9994" gives &H9994. Empty or non-hex text throws
        ' FormatException to the caller, and any other number becomes an enum value that
        ' GetErrorCodeMessage reports as unknown.
        Return CType(Int32.Parse(HexString, System.Globalization.NumberStyles.HexNumber), EnumWSPIReturnCode)
    End Function

    ''' <summary>
    ''' Turns the reader's PIN result text into a code. Input that does not parse raises a general
    ''' Exception rather than returning a default.
    ''' </summary>
    Friend Function StringToEnumPinResultCode(ByVal S As String) As EnumPinResultCode
        Dim enResult As EnumPinResultCode
        ' Enum.TryParse accepts member names, case-sensitive, and also plain numbers by value. So
        ' "FF", "LL" and "PP" map by name, and "00" to "05" map to the underscored members through
        ' their values. "06" to "08" would also land on FF, LL and PP, and any other number parses
        ' as an undefined value. Lowercase "ff" fails and throws.
        If [Enum].TryParse(S, enResult) Then
            Return enResult
        Else
            Throw New Exception("Error serializing _61 response")
        End If
    End Function

    Friend Function GetPinResultMessage(ByVal pinResultCode As EnumPinResultCode) As String
        ' _04 and _05 have no case of their own and fall through to "Unknown response", like any
        ' undefined value.
        Select Case pinResultCode
            Case EnumPinResultCode._00 : Return "PIN entry successful / original benefit balances restored"
            Case EnumPinResultCode._01 : Return "Original benefit balances not restored, sales transaction ended"
            Case EnumPinResultCode._02 : Return "Original benefit balances not restored, invalid PAN"
            Case EnumPinResultCode._03 : Return "Original benefit balances not restored, balances not as last updated"
            Case EnumPinResultCode.FF : Return "PIN entry unsuccessful, card not locked"
            Case EnumPinResultCode.LL : Return "PIN locked during PIN entry(ies)"
            Case EnumPinResultCode.PP : Return "PIN locked prior to current attempts"
            Case Else : Return "Unknown response"

        End Select
    End Function

End Module
End Namespace
