' Declares the payment engine's events, each paired with an overridable On method that raises it
' with this instance as sender, along with the constructors and the per-payment state fields.
' Construction builds a new transaction request, fills it from the engine's request, and then
' applies the engine's CVV and AVS requirements to it. The Protected raisers can be called only
' from within the class or a subclass, while the Public ones also let outside code raise events
' for the engine. The fields hold state shared by the rest of the partial class.
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports IDTECHSDK
Imports IDTECHSDK.IDT_Device
Imports IDTECHSDK.IDT_RemoteClientModelClass
Imports IDTECHSDK.IDT_UniPayIII
Imports Newtonsoft.Json
Imports ralroRex.xConvert

Namespace PaymentEngine
Partial Friend Class clsPaymentEngine

    ''' <summary>
    ''' These are the load, status and signature events; RaiseEvent does nothing when there are no
    ''' subscribers, so raising any of them is harmless when nobody listens.
    ''' </summary>
    Public Event StartedLoad As StartedLoadHandler
    Public Event FinishedLoad As FinishedLoadHandler

    Public Event StatusChanged As StatusChangedHandler
    Public Event RequestingSignature As EventHandler
    Public Event ReceivedSignature As ReceivedSignatureHandler

    Public Event CardNumberChanged As PropertyChangedHandler(Of String)
    Public Event DeviceStatusColorChanged As PropertyChangedHandler(Of Color)

    Public Event GatewayStatusChanged As GatewayStatusChangedHandler
    Public Event DeviceStatusChanged As DeviceStatusChangedHandler
    Public Event StartedPaymentEngineInitialize As StartedPaymentEngineInitializeHandler
    Public Event FinishedPaymentEngineInitialize As FinishedPaymentEngineInitializeHandler
    Public Event StartedPaymentEngineValidate As StartedPaymentEngineValidateHandler
    Public Event StartedDeviceInitialize As StartedDeviceInitializeHandler

    Public Event StartedProcessing As EventHandler
    Public Event EndedProcessing As EventHandler
    Public Event TransactionApproved As EventHandler

    Public Event AmountChanged As AmountChangedHandler

    ''' <summary>
    ''' Each On method only raises its matching event, so a subclass override can add work or
    ''' suppress the event, which fires only if the override calls the base method.
    ''' </summary>
    Protected Overridable Sub OnStartedLoad(ByVal e As StartedLoadEventArgs)
        RaiseEvent StartedLoad(Me, e)
    End Sub

    Protected Overridable Sub OnFinishedLoad(ByVal e As FinishedLoadEventArgs)
        RaiseEvent FinishedLoad(Me, e)
    End Sub

    Protected Overridable Sub OnStatusChanged(ByVal e As StatusChangedEventArgs)
        RaiseEvent StatusChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Unlike the Protected raisers, this one and the other Public ones can be called by code
    ''' outside the class.
    ''' </summary>
    Public Overridable Sub OnRequestingSignature(ByVal e As EventArgs)
        RaiseEvent RequestingSignature(Me, e)
    End Sub

    Public Overridable Sub OnReceivedSignature(ByVal e As ReceivedSignatureEventArgs)
        RaiseEvent ReceivedSignature(Me, e)
    End Sub

    Public Overridable Sub OnCardNumberChanged(ByVal e As PropertyChangedEventArgs(Of String))
        RaiseEvent CardNumberChanged(Me, e)
    End Sub

    Public Overridable Sub OnDeviceStatusColorChanged(ByVal e As PropertyChangedEventArgs(Of Color))
        RaiseEvent DeviceStatusColorChanged(Me, e)
    End Sub

    Public Overridable Sub OnGatewayStatusChanged(ByVal e As GatewayStatusChangedEventArgs)
        RaiseEvent GatewayStatusChanged(Me, e)
    End Sub

    Protected Overridable Sub OnDeviceStatusChanged(ByVal e As DeviceStatusChangedEventArgs)
        RaiseEvent DeviceStatusChanged(Me, e)
    End Sub

    Protected Overridable Sub OnStartedPaymentEngineInitialize(ByVal e As StartedPaymentEngineInitializeEventArgs)
        RaiseEvent StartedPaymentEngineInitialize(Me, e)
    End Sub

    Protected Overridable Sub OnFinishedPaymentEngineInitialize(ByVal e As EventArgs)
        RaiseEvent FinishedPaymentEngineInitialize(Me, e)
    End Sub

    Protected Overridable Sub OnStartedPaymentEngineValidate(ByVal e As StartedPaymentEngineValidateEventArgs)
        RaiseEvent StartedPaymentEngineValidate(Me, e)
    End Sub

    Protected Overridable Sub OnStartedDeviceInitialize(ByVal e As EventArgs)
        RaiseEvent StartedDeviceInitialize(Me, e)
    End Sub

    Public Overridable Sub OnStartedProcessing(ByVal e As EventArgs)
        RaiseEvent StartedProcessing(Me, e)
    End Sub

    Public Overridable Sub OnEndedProcessing(ByVal e As EventArgs)
        RaiseEvent EndedProcessing(Me, e)
    End Sub

    Public Overridable Sub OnTransactionApproved(ByVal e As EventArgs)
        RaiseEvent TransactionApproved(Me, e)
    End Sub

    Public Overridable Sub OnAmountChanged(ByVal e As AmountChangedEventArgs)
        RaiseEvent AmountChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Passes the module's default settings factory, so callers that don't supply one take the same
    ''' construction path as the full constructor.
    ''' </summary>
    Friend Sub New(ByVal setEngine As _Engine, ByVal setForm As frmPaymentEngine)
        Me.New(setEngine, setForm, modPaymentEngine.SettingsXml.Factory)
    End Sub

    Friend Sub New(ByVal setEngine As _Engine, ByVal setForm As frmPaymentEngine, ByVal settingsXmlFactory As modPaymentEngine.ISettingsXml.Factory)

        Me.MyEngine = setEngine

        ' The request is built with the given factory before it is filled from the engine's
        ' request through the ralroRex helpers, with its AdditionalParameters passed as a second
        ' target.
        Me.MyRequest = New xTransaction.Request(settingsXmlFactory)
        MyEngine.Request.ToCopy(True).ToClass(Of xTransaction.Request)(Me.MyRequest, Me.MyRequest.AdditionalParameters, CType(1, ralroRex.solvodexDictionary.EnumListTypes))

        ' These assignments run after the fill, so the engine's Require flags override whatever
        ' the fill set on the request.
        Me.MyRequest.RequireCVV = Me.MyEngine.Require_CVV
        Me.MyRequest.RequireAVS = Me.MyEngine.Require_AVS
        Me.MyRequest.RequireAVS_Zip = Me.MyEngine.Require_AVS_Zip
        ' The request's own lookups (approved product list, device prompts) use the engine's settings.
        Me.MyRequest.Settings = Me.MyEngine.Settings

        ' The form is stored last, because nothing earlier in the constructor uses it.
        Me.Form = setForm

    End Sub

    Friend Done As Boolean

    Friend MyRequest As xTransaction.Request
    Friend MyEngine As _Engine

    Friend MyDevice As BaseRequest

    ''' <summary>
    ''' These start as empty strings rather than Nothing, so string operations on them need no
    ''' Nothing check before a value is set.
    ''' </summary>
    Private MyPin As String = ""
    Friend MyPrompt As String = ""

    Private gatewayStatus As New GatewayStatusChangedEventArgs

    Friend MySupressEnterKey As Boolean = False

    Private MyStoredAccount As String = ""
    Friend IsStoredAccount As Boolean = False

    Friend IsProcessingOffline As Boolean

    ''' <summary>
    ''' Set once the card data is collected and the payment goes to the gateway, until its final
    ''' status: the progress shown meanwhile keeps the payment Processing, so a cancel is refused.
    ''' </summary>
    Private IsSendingToGateway As Boolean

    ''' <summary>
    ''' Starts at zero, so a payment carries no fee until one is set.
    ''' </summary>
    Private MyConvenienceFee As Decimal = 0

    Private Form As frmPaymentEngine

    ''' <summary>
    ''' Ends in a dollar sign, so the amount is meant to follow the text directly.
    ''' </summary>
    Private Const CashbackExceedsMaxAmountMessage As String = "Cashback Exceeds Max Amount: $"

    Friend IsRetryDevicePrompt As Boolean
    Friend PeStatus As New PeStatus

    ''' <summary>
    ''' A SecureString keeps its characters encrypted in memory instead of in an ordinary string; a
    ''' new, empty one is created with each instance.
    ''' </summary>
    Private _SecureCardData As New System.Security.SecureString
    ''' <summary>
    ''' Starts as black until a device status color is set.
    ''' </summary>
    Private MyDeviceStatusColor As Color = Color.Black

    ''' <summary>
    ''' Held as a constant so that this tag name is written in only one place.
    ''' </summary>
    Private Const MyAlternativeTrack2DataTagName As String = "FFEE14"

End Class
End Namespace
