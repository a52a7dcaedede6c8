Option Compare Text

Imports System.IO

Namespace PaymentEngine
''' <summary>
''' The engine's settings, its statuses and the files it keeps them in.
''' </summary>
Partial Public Module modPaymentEngine

#Region "Statuses"
    Public Enum PeMainStatus
        InProgress
        Failed
        Complete
    End Enum

    Public Enum PeSubStatus
        None
        Idle
        Initializing
        Processing
        Canceling
    End Enum

    ''' <summary>
    ''' The two EBT benefit types a card can pay from: food (SNAP) or cash.
    ''' </summary>
    Public Enum EnumPromptForEbtTypes
        Snap
        Cash
    End Enum
#End Region

#Region "Files"
    ''' <summary>
    ''' The folder the engine keeps its settings, logs and downloaded lists in, beside the program
    ''' under PaymentEngine; fileName is added when given.
    ''' </summary>
    Public Function PaymentEnginePath(fileName As String) As String
        Dim folder = Path.Combine(ApplicationDirectoryPath(), "PaymentEngine")
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, fileName)
    End Function

    ''' <summary>
    ''' Loads and saves an object's public fields and properties.
    ''' </summary>
    Public Interface ISettingsXml
        Delegate Function Factory(fileName As String) As ISettingsXml
        ''' <summary>Writes the object's values when the file does not exist yet.</summary>
        Sub Create(settings As Object)
        ''' <summary>Reads the file's values onto the object; a missing file leaves it as it is.</summary>
        Sub Load(settings As Object)
        Sub Save(settings As Object)
    End Interface

    ''' <summary>
    ''' The settings file kept by modXMLStorable: one XML element per public field and property.
    ''' </summary>
    Public Class SettingsXml
        Implements ISettingsXml

        Public Shared Factory As ISettingsXml.Factory = Function(fileName) New SettingsXml(fileName)

        Private ReadOnly FileName As String

        Public Sub New(fileName As String)
            Me.FileName = fileName
        End Sub

        Public Sub Create(settings As Object) Implements ISettingsXml.Create
            If Not File.Exists(FileName) Then Save(settings)
        End Sub

        Public Sub Load(settings As Object) Implements ISettingsXml.Load
            LoadXml(settings, FileName)
        End Sub

        Public Sub Save(settings As Object) Implements ISettingsXml.Save
            SaveXml(settings, FileName)
        End Sub
    End Class
#End Region

#Region "Settings"
    ''' <summary>
    ''' What the engine needs to know about the device, the gateway and the merchant for one run.
    ''' Internal holds what the engine learns and keeps between runs.
    ''' </summary>
    Partial Public Class PaymentEngineSettings

        Public Sub New()
            Me.New(SettingsXml.Factory)
        End Sub

        Public Sub New(settingsXmlFactory As ISettingsXml.Factory)
            Internal = New InternalSettings(Me, If(settingsXmlFactory, SettingsXml.Factory))
        End Sub

        <xNonSerialized()> Public Property Internal As InternalSettings
        Public Property EwicAplEnvironment As String = ""

#Region "Device"
        Public Property Device_Name As String = ""
        Public Property Device_COM_Port As String = ""
        Public Property Device_COM_Baud As String = ""
        Public Property Device_COM_Parity As String = ""
        Public Property Device_COM_DataBits As String = ""
        Public Property Device_IP_Address As String = ""
        Public Property Device_IP_Port As String = ""
        Public Property Device_SerialNumber As String = ""
        Public Property Device_MacAddress As String = ""
        ''' <summary>How long, in milliseconds, the engine waits on the device and on a silent run.</summary>
        Public Property Device_Timeout As Integer = 120000

        ''' <summary>A device the host program hands in; it takes the place of Device_Name.</summary>
        <xNonSerialized()> Public Property Device As IDevice
        ''' <summary>A connection the host program hands in for devices that can use one.</summary>
        <xNonSerialized()> Public Property IExternalComm As IComm

        ''' <summary>Set while the engine is waiting on the device, so a cancel goes to it.</summary>
        <xNonSerialized()> Public Property State_CancelTransaction As Boolean

        ''' <summary>
        ''' Sets a serial device. An empty parity is None.
        ''' </summary>
        Public Sub [Set](deviceName As String, comPort As String, baud As String, parity As String, dataBits As String)
            Device_Name = deviceName
            Device_COM_Port = comPort
            Device_COM_Baud = baud
            Device_COM_Parity = Nz(parity, "None")
            Device_COM_DataBits = dataBits
            Device_IP_Address = ""
        End Sub

        ''' <summary>
        ''' Sets a network device.
        ''' </summary>
        Public Sub [Set](deviceName As String, ipAddress As String, port As String)
            Device_Name = deviceName
            Device_IP_Address = ipAddress
            Device_IP_Port = port
            Device_COM_Port = ""
        End Sub

        ''' <summary>
        ''' Marks the device as needing initialization (its next connection runs it) and logs why.
        ''' </summary>
        Public Sub SetDevice_Initialization_Required(reason As String)
            Logger.Log($"Device initialization required: {reason}", NameOf(SetDevice_Initialization_Required))
            Internal.PE_Initialize = "Required"
            Internal.Device_Type_Hash = ""
        End Sub

        ''' <summary>
        ''' Checks the identifier of the device these settings last worked with against the one
        ''' given (its last identifierLength characters). With no identifier given and force off
        ''' there is nothing to check. A mismatch marks the device for initialization and throws.
        ''' </summary>
        Public Sub Validate_Identifier(identifierLength As Integer, identifier As String, force As Boolean, comm As IComm, workerBee As BackgroundWorker)
            If identifier = "" AndAlso Not force Then Exit Sub
            If identifier.xRight(identifierLength) <> Internal.xTag9F1E.xRight(identifierLength) Then
                SetDevice_Initialization_Required("Identifier: Mismatch")
                Internal.Save()
                Throw New Exception_Info("Device Identifier Mismatch. Initialization Required")
            End If
        End Sub
#End Region

#Region "Gateway and merchant"
        ''' <summary>The gateway host, an eHost name such as X1 or B1; empty is X1.</summary>
        Public Property GatewayURL As String = ""
        Public Property Merchant_Key As String = ""

        ''' <summary>
        ''' The gateway address to use when the host's name does not resolve (Gateway_BackupIP),
        ''' whatever host GatewayURL names.
        ''' </summary>
        Public Function GetBackupIP() As String
            Return Internal.Gateway_BackupIP
        End Function
#End Region

#Region "Entry and prompts"
        Public Property EnableSilentMode As Boolean
        Public Property EnableTipPrompt As Boolean
        ''' <summary>The tip choices, separated by commas or semicolons (percentages, or amounts with $).</summary>
        Public Property TipPromptOption As String = ""
        Public Property EnableCashback As Boolean
        Public Property CashbackAmountIncludedInAmount As Boolean = True
        Public Property HideAdditionalInfo As Boolean

        Public Property RecognizeEBT As Boolean
        Public Property PromptForEBT_FS_CB As Boolean
        Public Property ShouldDetectEBT As Boolean
        Public Property ShouldPreferDebit As Boolean
        Public Property ShouldPromptForCreditDebit As Boolean
        Public Property OneClick_Enabled As Boolean
        Public Property OneClick_DetectEBT As Boolean
        Public Property OneClick_EbtPromptForFoodCash As Boolean
        Public Property OneClick_BlockKeyedEbt As Boolean
#End Region

#Region "Receipts"
        Public Property Printer_Name As String = ""
        Public Property Receipt_Merchant_Disabled As Boolean
        Public Property Receipt_Customer_Disabled As Boolean
        Public Property Receipt_AuthOnly_Disabled As Boolean
#End Region

#Region "Offline"
        Public Property EnableOfflineTransactions As Boolean
        Public Property OfflineTransactionMaxAmount As Decimal = 50
        Public Property OfflineTransactionRequireConfirmation As Boolean
        Public Property OfflineTransactionRequireCustomer As Boolean
        ''' <summary>The commands that may run offline, separated by ";", such as "cc:sale;cc:credit".</summary>
        Public Property OfflineTransactionAllowedCommands As String = ""
#End Region

#Region "Status"
        ''' <summary>Receives each transaction status line and its colour.</summary>
        <xNonSerialized()> Public Property Listener_TransactionStatus As Action(Of String, Color)
        ''' <summary>Receives each device status line and its colour.</summary>
        <xNonSerialized()> Public Property Listener_DeviceStatus As Action(Of String, Color)

        Private MyEngine As clsPaymentEngine

        ''' <summary>
        ''' The running payment (and its window, when there is one) that device status goes to.
        ''' </summary>
        Friend Sub SetPaymentEngineFormOrClass(form As frmPaymentEngine, engine As clsPaymentEngine)
            MyEngine = engine
        End Sub

        Public Sub Form_SetStatus_InProgress(message As String)
            Logger.Log(message, NameOf(Form_SetStatus_InProgress))
            MyEngine?.SetStatus_InProgress(message, Nothing)
        End Sub

        Public Sub Form_SetDeviceStatus(message As String, status As PeMainStatus)
            Logger.Log(message, NameOf(Form_SetDeviceStatus))
            MyEngine?.SetDeviceStatus(message, status, PeSubStatus.None)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' What the engine keeps between runs: the device it last initialized, the merchant's settings
    ''' from the gateway, the EMV tables and debugging switches. Kept in Internal.xml.
    ''' </summary>
    Partial Public Class InternalSettings

        Private ReadOnly MySettings As PaymentEngineSettings
        Private ReadOnly MySettingsXml As ISettingsXml

        Friend Sub New(settings As PaymentEngineSettings, settingsXmlFactory As ISettingsXml.Factory)
            MySettings = settings
            MySettingsXml = settingsXmlFactory(PaymentEnginePath("Internal.xml"))
            MySettingsXml.Load(Me)
        End Sub

        Public Sub Save()
            MySettingsXml.Save(Me)
        End Sub

#Region "Device"
        Public Device_SerialNumber As String = ""
        ''' <summary>The serial number (EMV tag 9F1E) of the device last initialized.</summary>
        Public xTag9F1E As String = ""
        Public Device_V_Name As String = ""
        Public Device_V_Key As String = ""
        Public Device_Type As String = ""
        Public Device_Type_Hash As String = ""
        Public Device_Contactless_Enabled As Boolean
        Public Device_CxpiAppLoaded As Boolean
        Public Device_XpiAppVersionAtLeast5300 As Boolean
        Public Device_DisableQuickChip As Boolean
        Public Device_OOS_EnableReportingForApriva As Boolean
        Public Device_Welcome_Image As String = ""
        Public Device_Welcome_Image_IsAnimated As Boolean
        ''' <summary>Device serial numbers and the MAC addresses they were found at.</summary>
        Public MacAddressMap As New solvodexDictionary
#End Region

#Region "EMV"
        ''' <summary>The EMV applications the terminal accepts, by AID.</summary>
        Public AID As New Dictionary(Of String, xEMV.clsAID)
        ''' <summary>The certificate authority public keys.</summary>
        Public CAPK As New List(Of xEMV.clsCAPK)
        ''' <summary>The cardholder verification settings sent to the device.</summary>
        Public PE_CVM As String = ""
#End Region

#Region "Merchant"
        Public Merchant_MID As String = ""
        Public Merchant_TID As String = ""
        Public Merchant_MCC As String = ""
        Public Merchant_IndustryCode As String = ""
        Public Merchant_DBA As String = ""
        Public Merchant_Address As String = ""
        Public Merchant_Address2 As String = ""
        Public Merchant_City As String = ""
        Public Merchant_State As String = ""
        Public Merchant_Zip As String = ""
        Public Merchant_Phone As String = ""
        Public Merchant_ReceiptFooter1 As String = ""
        Public Merchant_Currency As String = ""
        Public Merchant_Currency_Region As String = ""
        Public Merchant_Language_Culture As xGateway.Receipt.EnumLanguage
        ''' <summary>"", "none", or the fee the merchant charges (service or convenience).</summary>
        Public Merchant_FeeType As String = ""
        Public Merchant_ServiceFee As Decimal
        Public Merchant_ServiceFeePercentage As Decimal
        Public Merchant_ConvenienceFee As Decimal
        Public Merchant_ConvenienceFeePercentage As Decimal
        Public Merchant_SignatureNotRequired As Boolean
        Public Merchant_SupportsPinBypass As Boolean
        Public Merchant_SupportsCommonDebitAID As Boolean
        Public Merchant_SupportsCommonDebitAIDPreferred As Boolean
        Public Merchant_Credit_Pin As Boolean
        Public Merchant_Credit_Signature As Boolean
        Public Merchant_Credit_NoCVM As Boolean
        Public Merchant_Debit_Pin As Boolean
        Public Merchant_Debit_Signature As Boolean
        Public Merchant_Debit_NoCVM As Boolean
        Public Merchant_Enable_Ewic As Boolean
        Public Merchant_Ewic_Type As String = ""
        Public ForceDebitOnBinType As Boolean
        ''' <summary>The merchant's public key for card data kept offline (see GetMerchantLoad4).</summary>
        Public Merchant_Load4 As String = ""
        ''' <summary>The gateway address used when its host name does not resolve.</summary>
        Public Gateway_BackupIP As String = ""
#End Region

#Region "Engine"
        ''' <summary>"Required" when the gateway asks the engine to initialize the device again.</summary>
        Public PE_Initialize As String = ""
        ''' <summary>"Required" when the gateway asks the engine to validate the device again.</summary>
        Public PE_Validate As String = ""
        Public PE_Cashback_MaxCustomAmount As Decimal
        Public PE_Cashback_AllowAbuse As Boolean
#End Region

#Region "Debugging"
        Public Debug_EnableCancelButton As Boolean
        Public Debug_Comm_V2 As Boolean
        Public Debug_CM As Boolean
        Public Debug_Timeout As Integer
        Public Debug_EMVZero As Boolean
        Public Debug_EnableEBTSwipe As Boolean
        Public Debug_EnableEnterKey_Track1 As Boolean
        Public DebugDoNoSubmitAvsOnEmv As Boolean
#End Region

        ''' <summary>
        ''' The merchant's public key, asked of the gateway (report "merchantload4") with the
        ''' settings' merchant key the first time and kept in Merchant_Load4. A refused report is only
        ''' logged and the key stays empty; the steps that need it refuse an empty one.
        ''' </summary>
        Public Function GetMerchantLoad4() As String
            If Merchant_Load4.IsNullOrWhiteSpace Then
                Dim report As New xGateway.Report.Request(New xGateway.RequestSettings(MySettings.Merchant_Key, "5.0.0", ApplicationProductName(), ApplicationVersion())) With {
                    .xCommand = "report:merchantload4"
                }
                Dim response = report.Process(MySettings.GatewayURL)
                If Not response.Approved Then
                    Logger.Log(response.FormattedResponse, NameOf(GetMerchantLoad4))
                    Return Merchant_Load4
                End If
                Merchant_Load4 = response.AdditionalParameters.TryGetValue("xMerchantLoad4")
                Save()
            End If
            Return Merchant_Load4
        End Function
    End Class

    Public Class HostResponse_2GAC
        Public xTag95 As String = ""
        Public xTag9B As String = ""
        Public xTag9F10 As String = ""
        Public xTag9F26 As String = ""
        Public xTag9F27 As String = ""
    End Class
#End Region

#Region "Settings panels"
    ''' <summary>
    ''' A page of settings: Setup fills the controls from the settings it was given, SaveSettings
    ''' writes them back and returns False when the entries are refused.
    ''' </summary>
    Public Class SettingsPanel
        Inherits UserControl

        Public Overridable Function Setup() As Boolean
            Return True
        End Function

        Public Overridable Function SaveSettings() As Boolean
            Return True
        End Function
    End Class
#End Region

#Region "Device traffic"
    ''' <summary>
    ''' The pause, in milliseconds, that the serial and network links leave between a write and the
    ''' device's answer.
    ''' </summary>
    Public Function DeviceWait() As Integer
        Return 100
    End Function

    ''' <summary>
    ''' Logs one step of device traffic with the number of bytes; what the device and the program
    ''' send each other (card data, PIN blocks) stays out of the log, as with the other device logs.
    ''' </summary>
    Public Sub CommLog(message As String, Optional data As Byte() = Nothing)
        Logger.Log(If(data Is Nothing, message, $"{message}: {data.Length} bytes"), "Comm")
    End Sub

    ''' <summary>
    ''' Logs what the gateway's reply asks of the engine's logs (xPELogs).
    ''' </summary>
    Friend Sub PE_Logs(response As xGateway.Transaction.Response, settings As PaymentEngineSettings)
        Dim request = response.TryGetValue("xPELogs")
        If request <> "" Then Logger.Log($"Gateway log request: {request} (Device: {settings.Device_Name})", NameOf(PE_Logs))
    End Sub
#End Region

End Module
End Namespace
