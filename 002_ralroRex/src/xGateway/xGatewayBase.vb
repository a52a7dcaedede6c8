Option Compare Text

Namespace xGateway
''' <summary>
''' The gateway fields that every request, report and receipt carries. The public properties are
''' the name-value pairs posted to the gateway (ListType Properties); keys that match no property go
''' to AdditionalParameters and are posted with them.
''' </summary>
Public MustInherit Class xGatewayBase
    Implements IymwDictionary

    <xNonSerialized()> Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Properties Implements IymwDictionary.ListType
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
            If [Enum].TryParse(Nz(xCommand, "").Replace(":", "_"), True, result) AndAlso [Enum].IsDefined(GetType(EnumCommandType), result) Then Return result
            Return EnumCommandType.None
        End Get
        Set(value As EnumCommandType)
            xCommand = If(value = EnumCommandType.None, "", value.ToString.ToLower.Replace("_", ":"))
        End Set
    End Property
#End Region

#Region "Card and account"
    Public Property xCardNum As String = ""
    Public Property xExp As String = ""
    Public Property xMagstripe As String = ""
    Public Property xToken As String = ""
    Public Property xInvoice As String = ""
    Public Property xIncremental As Boolean
    Public Property xSignature As String = ""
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
    Public Property xTag8A As String = ""
    Public Property xTag9F39 As String = ""
    Public Property xCVMResult As String = ""
#End Region

End Class
End Namespace
