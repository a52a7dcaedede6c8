Imports System.Reflection
Imports ralroRex

Namespace PaymentEngine
Friend Class DeviceBusyException
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Module XPI_F
    Private TransactionTypeHexStrings As New Dictionary(Of TransactionType, String) From {{TransactionType.Sale, "00"}, {TransactionType.Refund, "20"}, {TransactionType.CashbackSale, "09"}}

    Private CtlsTransactionTypeHexStrings As New Dictionary(Of ContactlessTransactionType, String) From {{ContactlessTransactionType.Sale, "00"}, {ContactlessTransactionType.Refund, "20"}, {ContactlessTransactionType.CashbackSale, "09"}, {ContactlessTransactionType.VoidSale, "22"}, {ContactlessTransactionType.VoidRefund, "02"}, {ContactlessTransactionType.DisableCtls, "FF"}}

    Friend Enum TransactionType
        Sale
        Refund
        CashbackSale
    End Enum
    Friend Enum ContactlessTransactionType
        Sale
        Refund
        CashbackSale
        VoidSale
        VoidRefund
        DisableCtls
    End Enum

    ''' <summary>
    ''' Field order is 9F02, 9C, 9F03, 9FA031, 9FA032, 9FA033. The result is the method name
    ''' followed by the Base64 of those bytes.
    ''' </summary>
    Friend Function F30(ByVal Amount As Decimal, ByVal CashbackAmount As Decimal, ByVal TransactionType As TransactionType, ByVal ContactlessTransactionType As ContactlessTransactionType) As String

        solvodexCore.NowLambda()

        Dim OutputHex As String = Tagify("9F02", solvodexExtensions.PadLeftHex(solvodexCore.NzLng(solvodexCore.NzDec_Round(Amount, 2) * 100).ToString))

        OutputHex &= Tagify("9C", solvodexCore.Nz(TransactionTypeHexStrings.TryGetValue(TransactionType), "00"))

        ' Cashback is scaled to cents, converted to Long and written in hexadecimal. For example,
        ' 12.34 becomes 1234, which is "4D2" before padding.
        OutputHex &= Tagify("9F03", solvodexExtensions.PadLeftHex(solvodexCore.NzLng(solvodexCore.NzDec_Round(CashbackAmount, 2) * 100).ToString("X")))

        ' This holds eleven one-byte flags that the device reads by position, so the order of the
        ' appends below is part of the format.
        Dim vCTLS_OPT As String = ""

        vCTLS_OPT &= "01" '1. Enable Kernel Version interface with 14443-A type reader.
        ' Byte 2 carries the contactless transaction type, and DisableCtls sends "FF".
        vCTLS_OPT &= solvodexCore.Nz(CtlsTransactionTypeHexStrings.TryGetValue(ContactlessTransactionType), "00") '2. PERFORM MANAGEMENT SET REQUEST Command to override the EEPROM transaction flow ID, to do normal Transaction,  PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (1)

        vCTLS_OPT &= "01" '3. PERFORM MANAGEMENT SET REQUEST Command to override the EEPROM mini dispatch, to enable software dispatch, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (1)
        vCTLS_OPT &= "00" '4. PERFORM MANAGEMENT SET REQUEST Command to over the EEPROM card code. no need just make sure it is set Kernel key type 11
        vCTLS_OPT &= "01" '5. PERFORM MANAGEMENT SET REQUEST Command to override the contactless configuration, to disable mass storage, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly
        vCTLS_OPT &= "01" '6. PERFORM MANAGEMENT SET REQUEST Command to override the contactless configuration, to disable com port 1 set mode 2, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (2)
        vCTLS_OPT &= "00" '7. PERFORM MANAGEMENT SET REQUEST Command to override the contactless configuration, to disable com port 2 set mode 4, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (4)
        vCTLS_OPT &= "01" '8. PERFORM MANAGEMENT SET REQUEST Command to override the contactless configuration, to disable usb device port set mode 5, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (5)
        vCTLS_OPT &= "01" '9. PERFORM MANAGEMENT SET REQUEST Command to override the contactless configuration, to disable usb host port set mode 7, PERFORM MANAGEMENT GET REQUEST Command to verify if the EEPROM is set properly (7)
        vCTLS_OPT &= "00" '10. reset the command change setting to original original(disable mode)
        vCTLS_OPT &= "01" '11. PERFORM MANAGEMENT SET REQUEST Command to override the EEPROM number of CAPKs. Enable the calling of the card brand and CAPK Command to retrieve the CAPK List. Allow up to 10 (0x0A) CAPKs ( Set the number of CAPKs between 0x00 and 0x0A

        OutputHex &= Tagify("9FA031", vCTLS_OPT)

        Dim vCTLS_CLEANING_LIST As String = ""

        ' Tag 9FA032 is written even though its value is empty.
        OutputHex &= Tagify("9FA032", vCTLS_CLEANING_LIST)

        Dim vEntry_API As String = ""
        vEntry_API &= ""
        vEntry_API &= "1C"
        vEntry_API &= ""

        ' This value goes through ToHex first, so "1C" is handled as text, unlike the hex literals
        ' above.
        OutputHex &= Tagify("9FA033", vEntry_API.ToHex.RemoveHexWhitespace)

        ' The prefix comes from reflection, so renaming this method changes the command name the
        ' device receives.
        Dim ReturnValue As String = MethodBase.GetCurrentMethod.Name & OutputHex.HexToBytes.ToBase64String

        ' The limit is checked on the whole returned string, including the "F30" prefix.
        If ReturnValue.Length > 4093 Then
            Throw New Exception("Invalid F30: Too long (max 4096 bytes)")
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the tag, then the length from HexLength8, then the data, with no separators.
    ''' </summary>
    Private Function Tagify(ByVal Tag As String, ByVal HexData As String) As String
        Return Tag & HexData.HexLength8 & HexData
    End Function

End Module
End Namespace
