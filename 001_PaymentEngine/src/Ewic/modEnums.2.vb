Namespace PaymentEngine.eWic

    Friend Module modEnums
        Friend Enum EnumProcessingMode
            Normal
            Training
            Certification
        End Enum

        ''' <summary>
        ''' Turns a reader return code into a sentence for store staff. Every named member of
        ''' EnumWSPIReturnCode has its own case, so a new member added without a case here will show
        ''' the fallback text.
        ''' </summary>
        Friend Function GetErrorCodeMessage(ErrorCode As EnumWSPIReturnCode) As String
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
                ' Casting any Integer to EnumWSPIReturnCode succeeds even when no member matches,
                ' so unlisted codes from the reader land here instead of throwing.
                Case Else : Return "Uknown"
            End Select
        End Function

        ''' <summary>
        ''' Reads the code as bare hexadecimal digits. For example, "8A" gives 138
        ''' (WSPI_PERIOD_NOT_ON_CARD) and "9994" gives 39316 (WSPI_PRIVATE_9994). A "0x" or "&amp;H"
        ''' prefix, an empty string or other non-hex text throws FormatException. Nothing throws
        ''' ArgumentNullException, and more than eight digits throws OverflowException.
        ''' </summary>
        Friend Function HexStringToEnumWSPIReturnCode(HexString As String) As EnumWSPIReturnCode
            ' No range check follows, so an unlisted code comes back as an unnamed enum value
            ' rather than an error.
            Return CType(Integer.Parse(HexString, Globalization.NumberStyles.HexNumber), EnumWSPIReturnCode)
        End Function

        ''' <summary>
        ''' Values are hexadecimal literals matching the strings the reader returns, so
        ''' WSPI_RESTORE_FAILED is &amp;H14 (20) and WSPI_PURSE_ERROR is &amp;H80 (128). Keep new
        ''' members in hex so HexStringToEnumWSPIReturnCode maps them.
        ''' </summary>
        Friend Enum EnumWSPIReturnCode
            WSPI_OK = &H0         'OK
            WSPI_ACCESS_DENIED = &H1         'Access Denied
            WSPI_BAD_AID = &H2         'Bad Application Identifier
            WSPI_BAD_AUTH = &H3         'Bad Authentication
            WSPI_BAD_PARAM = &H4         'Bad Parameter
            WSPI_CARD_ABSENT = &H5         'Card Absent
            WSPI_CARD_REMOVED = &H6         'Card Removed
            WSPI_DELETE_ERROR = &H7         'Delete Error
            WSPI_INSUFFICIENT_BUFFER = &H8         'Insufficient Buffer
            WSPI_NO_CARDSERVICE = &H9         'Card doesn't support service
            WSPI_PIN_LOCKED = &HA         'PIN Locked
            WSPI_READ_ERROR = &HB         'Read Error
            WSPI_TIMEOUT_ERROR = &HC         'Timeout Error
            WSPI_TERMINAL_AUTH = &HD         'Terminal Authentication
            WSPI_UNKNOWN_ERROR = &HE         'Unknown Error
            WSPI_UNKNOWN_READER = &HF         'Unknown Reader
            WSPI_UNKNOWN_CARD = &H10        'Unknown Card
            WSPI_READER_UNAVAILABLE = &H11        'Reader Unavailable
            WSPI_READER_BUSY = &H12        'Reader Busy
            WSPI_UNKNOWN_KEY = &H13        'Unknown Key Number
            WSPI_RESTORE_FAILED = &H14        'Fail to restore balance after reversal
            WSPI_APP_NOT_READY = &H15        'Application not configured to process the required message
            WSPI_AGENCIES_UNAVAILABLE = &H16        'No WIC State Agencies loaded
            WSPI_TENDER_MISMATCH = &H17        'Non-WIC Payment Type selected on CAD
            WSPI_MSG_BUSY = &H18        'Received new WIC WMP message while previous message is still being processed
            WSPI_INVALID_FLOW = &H19        'Received new WIC WMP message out of order
            WSPI_INVALID_NUM_BYTES = &H20        'Invalid number of bytes requested
            WSPI_PURSE_ERROR = &H80        'Coupon Purse Function Error
            WSPI_INVALID_CATEGORY = &H81        'Category code unknown to this Module
            WSPI_INVALID_SUBCATEGORY = &H82        'Subcategory code unknown to this Module
            WSPI_INVALID_UNIT = &H83        'Unit code unknown to this Module
            WSPI_INSUFFICIENT_BALANCE = &H84        'Insufficient WIC Benefit Balance for a return purchase
            WSPI_EXCEEDS_MAX_BALANCE = &H85        'Return purchase exceeds WIC State Agency defined limit on item
            WSPI_CARD_BLOCKED = &H86        'Debit or Balance Inquiry Transactions blocked on the card
            WSPI_BENEFITS_EXPIRED = &H87        'WIC Benefits on the card have expired
            WSPI_BENEFITS_CONFLICT = &H88        'At least one WIC Benefit Parameters on the card is Out of Range
            WSPI_ALREADY_APPLIED = &H89        'Staged transaction has already been posted to the card
            WSPI_PERIOD_NOT_ON_CARD = &H8A        'Staged Benefits not valid for the current date
            WSPI_CARD_REAUTHENTICATED = &H8B        'The selected card was re-authenticated by the ECR.
            WSPI_WIC_TRAN_CANCELLED = &H8C        'The transaction was cancelled.
            WSPI_NO_PREV_READ = &H8D        'The card was not previously read.
            WSPI_PIN_ENTRY_CANCELLED = &H8E        'The PIN entry was cancelled.
            WSPI_EMPTY_PRESCRIPTION = &H8F        'There are no benefit balances on the card.
            WSPI_INVALID_PIN = &H90        'Invalid PIN.
            WSPI_INVALID_MSGLEN = &H91        'Invalid message length.
            WSPI_NO_UPDATE = &H92        'No update provided.
            WSPI_CARD_TYPE_ERROR = &H93        'Invalid card type.
            WSPI_INVALID_MSG_DATA = &H94        'Invalid Message Data.
            WSPI_CS_NREAD_ERROR = &H95        'Error reading card sequence number.
            WSPI_CARD_NUM_READ_ERROR = &H96        'Error reading card number.
            WSPI_WIC_ADMIN_READ_ERROR = &H97        'Error reading WWPS administrative data.
            WSPI_CRYPTO_AUTH_ERROR = &H98        'Incorrect authorization cryptographic information.
            WSPI_BIN_ERROR = &H99        'Error in BIN information.
            WSPI_INVALID_PIN_LOCK = &H9A        'Invalid PIN lock value.
            WSPI_WIC_AUTHORITY_ERROR = &H9B        'Incorrect WIC Authority information.
            WSPI_GROCER_BLOCKED = &H9C        'WIC Vendor is not allowed.
            WSPI_PIN_ALREADY_BLOCKED = &H9D        'PIN already blocked.
            WSPI_FUTURE_LOCK_CARD_DATE = &H9E        'Lock date is for future date.
            WSPI_BAD_LOCK_CARD_DATA = &H9F        'Lock Card value is invalid.
            ''' <summary>
            ''' These five members carry their hex digits in their names, and GetErrorCodeMessage
            ''' gives all of them the same text.
            ''' </summary>
            WSPI_PRIVATE_9994 = &H9994       'This is a private Function code.
            WSPI_PRIVATE_9995 = &H9995       'This is a private Function code.
            WSPI_PRIVATE_9996 = &H9996       'This is a private Function code.
            WSPI_PRIVATE_9997 = &H9997       'This is a private Function code.
            WSPI_PRIVATE_9998 = &H9998       'This is a private Function code.
        End Enum


        ''' <summary>
        ''' Member names mirror the strings the terminal sends. The values 0 to 8 are positions
        ''' only, not the received text read as a number.
        ''' </summary>
        Friend Enum EnumPinResultCode
            _00 = 0
            _01 = 1
            _02 = 2
            _03 = 3
            _04 = 4
            _05 = 5
            FF = 6
            LL = 7
            PP = 8
        End Enum

        ''' <summary>
        ''' Enum.TryParse accepts either a member name or a decimal number. "FF" matches the name
        ''' and gives 6, but "06" is read as the number 6 and also gives FF, and "8" gives PP. A
        ''' number with no member, such as "99", still succeeds and returns an unnamed value.
        ''' Matching is case-sensitive, so "ff" fails.
        ''' </summary>
        Friend Function StringToEnumPinResultCode(S As String) As EnumPinResultCode
            Dim Result As EnumPinResultCode
            If [Enum].TryParse(S, Result) Then
                Return Result
            Else
                ' Nothing, an empty string and any unmatched name all end here with a plain
                ' Exception.
                Throw New Exception("Error serializing _61 response")
            End If
        End Function

        ''' <summary>
        ''' Any code without a case gets "Unknown response", including unnamed values let through by
        ''' StringToEnumPinResultCode.
        ''' </summary>
        Friend Function GetPinResultMessage(pinResultCode As EnumPinResultCode) As String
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
