Option Compare Text

Namespace xGateway
''' <summary>
''' The gateway fields that every request, report and receipt carries. The public properties are
''' the name-value pairs posted to the gateway (ListType Properties); keys that match no property go
''' to AdditionalParameters and are posted with them.
''' </summary>
Public MustInherit Class xGatewayBase
    Implements IymwDictionary

    ''' <summary>
    ''' Marked xNonSerialized so modXMLStorable leaves it out of saved files. Without the mark, this
    ''' read-write property would be stored along with the gateway fields.
    ''' </summary>
    <xNonSerialized()> Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Properties Implements IymwDictionary.ListType
    ''' <summary>
    ''' In a saved XML file this dictionary is not a text type, so it is written as JSON.
    ''' </summary>
    Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters

#Region "Credentials and software"
    Public Property xKey As String = ""
    Public Property xVersion As String = ""
    Public Property xSoftwareName As String = ""
    Public Property xSoftwareVersion As String = ""
    Public Property xComputerName As String = ""
    Public Property xUserName As String = ""
#End Region

#Region "Command"
    ''' <summary>
    ''' The gateway command as text, such as "cc:sale".
    ''' </summary>
    Public Property xCommand As String = ""

    ''' <summary>
    ''' xCommand as an EnumCommandType: "cc:sale" is CC_Sale and "report:ebtwapl" is Report_EBTWApl
    ''' (the colon becomes an underscore, case is ignored). Text with no such member reads as None.
    ''' Setting it writes xCommand in the gateway's lowercase form; None clears it.
    ''' </summary>
    <xNonSerialized()> Public Property xCommandType As EnumCommandType
        Get
            Dim result As EnumCommandType
            ' Nz turns a Nothing command into "". IsDefined is needed because TryParse also
            ' accepts numeric text, such as "999", that matches no member. Numeric text equal to a
            ' member's value does read as that member.
            If [Enum].TryParse(Nz(xCommand, "").Replace(":", "_"), True, result) AndAlso [Enum].IsDefined(GetType(EnumCommandType), result) Then Return result
            Return EnumCommandType.None
        End Get
        Set(value As EnumCommandType)
            ' Every underscore becomes a colon: Report_EBTWApl gives "report_ebtwapl" and then
            ' "report:ebtwapl". The getter replaces colons back, so the two directions agree.
            xCommand = If(value = EnumCommandType.None, "", value.ToString.ToLower.Replace("_", ":"))
        End Set
    End Property
#End Region

#Region "Card and account"
    ''' <summary>
    ''' When this is empty, Response.SetMaskedCardNumber takes the card number parsed from
    ''' xMagstripe instead.
    ''' </summary>
    Public Property xCardNum As String = ""
    Public Property xExp As String = ""
    Public Property xMagstripe As String = ""
    Public Property xToken As String = ""
    Public Property xInvoice As String = ""
    Public Property xIncremental As Boolean
    ''' <summary>
    ''' Holds a base64 image. Response.xSignature_Save decodes it to a file, and xSignature_Upload
    ''' posts it with the transaction's xRefNum.
    ''' </summary>
    Public Property xSignature As String = ""
    Public Property xName As String = ""
    Public Property xCardType As String = ""
    Public Property xAccountType As String = ""
    Public Property xPONum As String = ""
    Public Property xCVV As String = ""
    Public Property xStreet As String = ""
    Public Property xZip As String = ""
    Public Property xBillStreet As String = ""
    Public Property xBillZip As String = ""
    Public Property xCustomerID As String = ""
    Public Property xDescription As String = ""
    ''' <summary>
    ''' Response.SetCVM treats a non-empty xDUKPT, on a non-EMV charge, as verified by PIN.
    ''' </summary>
    Public Property xDUKPT As String = ""
    Public Property xEncryptedSwipe As String = ""
    Public Property xAllowDuplicate As Boolean
    Public Property xAllowPartialAuth As String = ""
    Public Property xInstallments As Integer
#End Region

#Region "Reply status"
    ''' <summary>
    ''' Response.Approved compares this against the approved and success status texts. That file's
    ''' Option Compare Text makes the comparison ignore case.
    ''' </summary>
    Public Property xStatus As String = ""
    Public Property xAuthCode As String = ""
    Public Property xBatch As String = ""
#End Region

#Region "Terminal and software"
    Public Property xPE As String = ""
    Public Property xOOSIdentifier As String = ""
    Public Property xDeviceName As String = ""
    Public Property xSerialNumber As String = ""
    Public Property xOsVersion As String = ""
    Public Property xSDKName As String = ""
    Public Property xSDKVersion As String = ""
    Public Property xSdkArchitecture As String = ""
    Public Property xEMVCapable As String = ""
    Public Property xContactlessCapable As String = ""
#End Region

#Region "Amounts"
    Public Property xCurrency As String = ""
    ''' <summary>
    ''' The Decimal amounts default to 0. In saved files they are written with the invariant
    ''' culture, so "." is always the decimal point.
    ''' </summary>
    Public Property xCashbackAmount As Decimal
    Public Property xServiceFee As Decimal
    Public Property xConvenienceFee As Decimal
    Public Property xTip As Decimal
#End Region

#Region "Check"
    Public Property xRouting As String = ""
    Public Property xAccount As String = ""
    Public Property xMICR As String = ""
#End Region

#Region "Fraud"
    Public Property xSecurityPIN As String = ""
    Public Property xHash As String = ""
#End Region

#Region "Report range"
    Public Property xBeginDate As String = ""
    Public Property xEndDate As String = ""
#End Region

#Region "EMV and entry mode"
    Public Property xPOSEntryMode As String = ""
    Public Property xTerminalEntryCapability As String = ""
    ''' <summary>
    ''' Response.SetCVM leaves the verification method as the reply gave it whenever this or xCVM is
    ''' already set.
    ''' </summary>
    Public Property xCVMResult As String = ""
    Public Property xUnattended As Boolean
    Public Property xTag4F As String = ""
    Public Property xTag50 As String = ""
    Public Property xTag57 As String = ""
    Public Property xTag5A As String = ""
    Public Property xTag5F2A As String = ""
    Public Property xTag5F34 As String = ""
    Public Property xTag82 As String = ""
    Public Property xTag84 As String = ""
    Public Property xTag8A As String = ""
    Public Property xTag95 As String = ""
    Public Property xTag9A As String = ""
    Public Property xTag9B As String = ""
    Public Property xTag9C As String = ""
    Public Property xTag9F02 As String = ""
    Public Property xTag9F03 As String = ""
    Public Property xTag9F06 As String = ""
    Public Property xTag9F07 As String = ""
    Public Property xTag9F0D As String = ""
    Public Property xTag9F0E As String = ""
    Public Property xTag9F0F As String = ""
    Public Property xTag9F10 As String = ""
    Public Property xTag9F12 As String = ""
    Public Property xTag9F1A As String = ""
    Public Property xTag9F21 As String = ""
    Public Property xTag9F26 As String = ""
    Public Property xTag9F27 As String = ""
    ''' <summary>
    ''' Response.SetCVM maps this tag's value to the verification method for a chip card.
    ''' </summary>
    Public Property xTag9F34 As String = ""
    Public Property xTag9F36 As String = ""
    Public Property xTag9F37 As String = ""
    Public Property xTag9F39 As String = ""
    Public Property xTag9F33 As String = ""
    Public Property xTag9F6E As String = ""
    Public Property xTag9F71 As String = ""
    Public Property xTag9FA005 As String = ""
    Public Property xTagDFEE52 As String = ""
#End Region

End Class
End Namespace
