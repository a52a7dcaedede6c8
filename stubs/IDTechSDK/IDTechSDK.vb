' Stand-in for the ID TECH device SDK (IDTechSDK.dll), which can't be had here: only the members
' this project calls; it reports that no device is attached. Connect calls fail, queries find
' nothing and every device command returns RETURN_CODE.RETURN_CODE_NO_DEVICE.

Namespace IDTechSDK

    ''' <summary>
    ''' Result of a device command. Zero is success (the callers always allow it).
    ''' </summary>
    Public Enum RETURN_CODE As Integer
        ''' <summary>No device is attached, so the command was not run.</summary>
        RETURN_CODE_NO_DEVICE = 1
    End Enum

    ''' <summary>
    ''' Outcome of an EMV transaction, as carried in <see cref="IDTTransactionData.emv_resultCode"/>.
    ''' Zero means no result, so a fresh transaction record claims nothing.
    ''' </summary>
    Public Enum EMV_RESULT_CODE As Integer
        EMV_RESULT_CODE_GO_ONLINE = 1
        EMV_RESULT_CODE_MAGSTRIPE_FALLBACK_SUCCESS = 2
        EMV_RESULT_CODE_MAGSTRIPE_FALLBACK_ERROR = 3
        EMV_RESULT_CODE_GENERAL_ERROR = 4
    End Enum

    ''' <summary>Device models the project connects to.</summary>
    Public Enum IDT_DEVICE_Types As Integer
        IDT_Device_VP3300 = 1
        IDT_Device_VP6300 = 2
    End Enum

    ''' <summary>How a device is reached.</summary>
    Public Enum DEVICE_INTERFACE_Types As Integer
        DEVICE_INTERFACE_USB = 1
        DEVICE_INTERFACE_SERIAL_COMPORT = 2
    End Enum

    ''' <summary>The platform the program runs on.</summary>
    Public Enum RuntimePlatform As Integer
        ''' <summary>The desktop program (also under Mono): USB first, then the COM port.</summary>
        Windows = 0
        AndroidPOS = 1
        iOSPOS = 2
    End Enum

    ''' <summary>
    ''' Holds <see cref="CurrentRuntimePlatform"/>, which the callers use without a qualifier.
    ''' </summary>
    Public Module RuntimePlatformInfo
        ''' <summary>This program is the desktop one.</summary>
        Public ReadOnly Property CurrentRuntimePlatform As RuntimePlatform
            Get
                Return RuntimePlatform.Windows
            End Get
        End Property
    End Module

    ''' <summary>
    ''' An open link to a device. None can be opened here, so no instance is ever made.
    ''' </summary>
    Public NotInheritable Class IDTechComm
        Private Sub New()
        End Sub
    End Class

    ''' <summary>Opens links to devices.</summary>
    Public NotInheritable Class Profile
        Private Sub New()
        End Sub

        ''' <summary>No device is attached: always Nothing.</summary>
        Public Shared Function getComm(deviceType As IDT_DEVICE_Types,
                                       deviceInterface As DEVICE_INTERFACE_Types,
                                       portName As String) As IDTechComm
            Return Nothing
        End Function
    End Class

    ''' <summary>What a device reports through its <see cref="IDT_Device.Callback"/>.</summary>
    Public Enum DeviceState As Integer
        ''' <summary>A card was read: the callback's card data holds it.</summary>
        TransactionData = 1
        ''' <summary>The transaction ended without card data: the callback's return code says why.</summary>
        TransactionFailed = 2
    End Enum

    ''' <summary>A step of an EMV transaction the device asks about; the project only passes it.</summary>
    Public NotInheritable Class EMV_Callback
        Private Sub New()
        End Sub
    End Class

    ''' <summary>Finding and opening a device.</summary>
    Public Class IDT_Device
        Protected Sub New()
        End Sub

        ''' <summary>How a device reports what it did.</summary>
        Public Delegate Sub Callback(type As IDT_DEVICE_Types,
                                     state As DeviceState,
                                     data As Byte(),
                                     cardData As IDTTransactionData,
                                     emvCallback As EMV_Callback,
                                     transactionResultCode As RETURN_CODE)

        ''' <summary>
        ''' Sets the handler a device reports through. No device is attached, so nothing calls it.
        ''' </summary>
        Public Shared Sub setCallback(handler As Callback)
        End Sub

        ''' <summary>Watches for a USB device. There is none to find; does nothing.</summary>
        Public Shared Sub startUSBMonitoring()
        End Sub

        ''' <summary>Stops watching for a USB device; does nothing.</summary>
        Public Shared Sub stopUSBMonitoring()
        End Sub

        ''' <summary>Opens the device on a COM port. No device answers: False.</summary>
        Public Shared Function useSerialPort(deviceType As IDT_DEVICE_Types,
                                             comPort As Integer,
                                             baudRate As Integer,
                                             portName As String) As Boolean
            Return False
        End Function

        ''' <summary>Opens the device through a serial adapter. No device answers: False.</summary>
        Public Shared Function useSerialAdapter(deviceType As IDT_DEVICE_Types,
                                                baudRate As Integer) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Commands to the reader. Each returns <see cref="RETURN_CODE.RETURN_CODE_NO_DEVICE"/> and
    ''' leaves its ByRef arguments as they were.
    ''' </summary>
    Public NotInheritable Class IDT_NEO2
        Private Shared ReadOnly _controller As New IDT_NEO2()

        Private Sub New()
        End Sub

        ''' <summary>The one controller the callers use.</summary>
        Public Shared ReadOnly Property SharedController As IDT_NEO2
            Get
                Return _controller
            End Get
        End Property

        Public Function device_getFirmwareVersion(ByRef version As String) As RETURN_CODE
            Return RETURN_CODE.RETURN_CODE_NO_DEVICE
        End Function

        Public Function config_getSerialNumber(ByRef serialNumber As String) As RETURN_CODE
            Return RETURN_CODE.RETURN_CODE_NO_DEVICE
        End Function

        Public Function emv_startTransaction(amount As Byte(),
                                             otherAmount As Byte(),
                                             timeout As Integer,
                                             transactionType As Integer,
                                             tags As Byte(),
                                             options As String) As RETURN_CODE
            Return RETURN_CODE.RETURN_CODE_NO_DEVICE
        End Function

        Public Function emv_retrieveTransactionResult(tags As Byte(),
                                                      ByRef result As IDTTransactionData) As RETURN_CODE
            Return RETURN_CODE.RETURN_CODE_NO_DEVICE
        End Function

        Public Function emv_completeTransaction(approved As Boolean,
                                                authorizationCode As Byte(),
                                                issuerAuthenticationData As Byte(),
                                                issuerScripts As Byte(),
                                                otherTags As Byte(),
                                                options As String) As RETURN_CODE
            Return RETURN_CODE.RETURN_CODE_NO_DEVICE
        End Function
    End Class

    ''' <summary>Another reader family; the project only imports it.</summary>
    Public NotInheritable Class IDT_UniPayIII
        Private Sub New()
        End Sub
    End Class

    ''' <summary>A remote reader; the project only imports it.</summary>
    Public NotInheritable Class IDT_RemoteClientModelClass
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' What a card read gives back: TLV blocks as bytes, the EMV outcome and the PIN block with its
    ''' KSN as hex strings. Nothing is ever filled in here, as no device reads a card.
    ''' </summary>
    Public Class IDTTransactionData
        Public emv_clearingRecord As Byte()
        Public emv_unencryptedTags As Byte()
        Public emv_encryptedTags As Byte()
        Public emv_maskedTags As Byte()
        Public emv_resultCode As EMV_RESULT_CODE
        Public pin_KSN As String
        Public pin_pinblock As String

        ''' <summary>A copy of <paramref name="source"/>, or an empty record when it is Nothing.</summary>
        Public Sub New(source As IDTTransactionData)
            If source Is Nothing Then Return
            emv_clearingRecord = CopyOf(source.emv_clearingRecord)
            emv_unencryptedTags = CopyOf(source.emv_unencryptedTags)
            emv_encryptedTags = CopyOf(source.emv_encryptedTags)
            emv_maskedTags = CopyOf(source.emv_maskedTags)
            emv_resultCode = source.emv_resultCode
            pin_KSN = source.pin_KSN
            pin_pinblock = source.pin_pinblock
        End Sub

        Private Shared Function CopyOf(data As Byte()) As Byte()
            Return If(data Is Nothing, Nothing, DirectCast(data.Clone(), Byte()))
        End Function
    End Class

End Namespace
