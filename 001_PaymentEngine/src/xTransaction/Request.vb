Option Compare Text

Imports System.IO
Imports System.Threading
Imports ralroRex.xAPI.xPECloudSettings

Namespace PaymentEngine.xTransaction
''' <summary>
''' A payment request to the engine: the gateway fields it inherits, the engine's settings, and how
''' the engine should behave. ProcessOutOfScope runs it through the payment window (or silently);
''' Process, inherited, sends it straight to the gateway. The Device_* calls talk to the device
''' named in Settings.
''' </summary>
Public Class Request
    Inherits ralroRex.xGateway.Transaction.Request

    Public Sub New()
        Me.New(CType(Nothing, ISettingsXml.Factory))
    End Sub

    ''' <summary>
    ''' The settings are read through the factory's files (SettingsXml.Factory when none is given).
    ''' </summary>
    Public Sub New(settingsXmlFactory As ISettingsXml.Factory)
        MyBase.New()
        Settings = New PaymentEngineSettings(settingsXmlFactory)
    End Sub

#Region "Settings"
    <xNonSerialized()> Public Property Settings As PaymentEngineSettings
    ''' <summary>The local service's own settings, when the request came through it.</summary>
    <xNonSerialized()> Public Property CustomSettings As PaymentEngineExtSettingsBase

    <xNonSerialized()> Public Property EnableSilentMode As Boolean
        Get
            Return Settings.EnableSilentMode
        End Get
        Set(value As Boolean)
            Settings.EnableSilentMode = value
        End Set
    End Property

    <xNonSerialized()> Public Property EnableTipPrompt As Boolean
        Get
            Return Settings.EnableTipPrompt
        End Get
        Set(value As Boolean)
            Settings.EnableTipPrompt = value
        End Set
    End Property

    <xNonSerialized()> Public Property TipPromptOption As String
        Get
            Return Settings.TipPromptOption
        End Get
        Set(value As String)
            Settings.TipPromptOption = value
        End Set
    End Property

    <xNonSerialized()> Public Property HideAdditionalInfo As Boolean
        Get
            Return Settings.HideAdditionalInfo
        End Get
        Set(value As Boolean)
            Settings.HideAdditionalInfo = value
        End Set
    End Property
#End Region

#Region "How the engine behaves"
    <xNonSerialized()> Public Property EnableDeviceInsertSwipeTap As Boolean
    <xNonSerialized()> Public Property EnableDevicePin As Boolean
    <xNonSerialized()> Public Property EnableDeviceSignature As Boolean
    <xNonSerialized()> Public Property EnableKeyedEntry As Boolean = True
    <xNonSerialized()> Public Property EnableWelcomeScreen As Boolean
    <xNonSerialized()> Public Property EnableStoredAccount As Boolean
    ''' <summary>The warning shown with a stored card: {0} masked number, {1} last four, {2} card type.</summary>
    <xNonSerialized()> Public Property StoredAccount_Message As String = "Use {0} (ALT + &S)"
    <xNonSerialized()> Public Property EnableAmountConfirmationPrompt As Boolean
    <xNonSerialized()> Public Property EnableServiceFee As Boolean
    <xNonSerialized()> Public Property EnableConvenienceFee As Boolean
    <xNonSerialized()> Public Property ExitFormIfApproved As Boolean
    <xNonSerialized()> Public Property ExitFormIfNotApproved As Boolean
    <xNonSerialized()> Public Property ExitFormOnDeviceError As Boolean
    <xNonSerialized()> Public Property KeepTopMost As Boolean
    <xNonSerialized()> Public Property RequireAVS As Boolean
    <xNonSerialized()> Public Property RequireAVS_Zip As Boolean
    <xNonSerialized()> Public Property RequireCVV As Boolean
    <xNonSerialized()> Public Property ShowMenu_Debit As Boolean
    ''' <summary>The food-benefit part of the amount when the engine finds an EBT card; 0 asks no food-or-cash question.</summary>
    <xNonSerialized()> Public Property xEBTFSAmount As Decimal
    ''' <summary>The payment window's size in pixels; 0 keeps the designed size.</summary>
    <xNonSerialized()> Public Property Form_Width As Integer
    <xNonSerialized()> Public Property Form_Height As Integer
    ''' <summary>Seconds the payment window waits for input before it closes; 0 never.</summary>
    <xNonSerialized()> Public Property Form_Timeout As Integer
    ''' <summary>The local service answers at once and sends the result over its status socket.</summary>
    <xNonSerialized()> Public Property ResponseViaSocket As Boolean
    ''' <summary>
    ''' How the local service answers (KVP, XML or JSON) and where it redirects the caller; kept
    ''' here because PrepareRequest clears the request's other values.
    ''' </summary>
    <xNonSerialized()> Public Property xResponseFormat As String = ""
    <xNonSerialized()> Public Property xRedirectURL As String = ""
    <xNonSerialized()> Public Property xRedirectErrorURL As String = ""
    ''' <summary>
    ''' What the local service's device commands take (signature file and message, confirmation
    ''' lines, form to download); kept here for the same reason.
    ''' </summary>
    <xNonSerialized()> Public Property xSignaturePath As String = ""
    <xNonSerialized()> Public Property xSignatureMessage As String = ""
    <xNonSerialized()> Public Property xConfirmationMessage1 As String = ""
    <xNonSerialized()> Public Property xConfirmationMessage2 As String = ""
    <xNonSerialized()> Public Property xFormName As String = ""
    <xNonSerialized()> Public Property xFormPath As String = ""
    ''' <summary>The signature image format (SignatureRequest.SignatureFormat name); empty is PNG.</summary>
    <xNonSerialized()> Public Property SignatureFormat As String = ""
    ''' <summary>The card number the device shows in place of an encrypted one.</summary>
    <xNonSerialized()> Public Property FakeCardNumber As String = ""

    ''' <summary>The device connection that shows this request's items.</summary>
    Friend Property MyDeviceRequest As BaseRequest
#End Region

#Region "Process"
    ''' <summary>
    ''' Runs the request through the engine: the payment window (on a thread of its own when the
    ''' caller's thread cannot show one), or the silent loop when Settings.EnableSilentMode is set.
    ''' The settings take the request's merchant key, which the engine's own gateway calls use.
    ''' </summary>
    Public Function ProcessOutOfScope() As Response
        Settings.Merchant_Key = xKey
        Dim engine As New _Engine With {
            .Settings = Settings,
            .EnableDeviceInsertTapSwipe = EnableDeviceInsertSwipeTap,
            .EnableDevicePin = EnableDevicePin,
            .EnableDeviceSignature = EnableDeviceSignature,
            .EnableKeyedEntry = EnableKeyedEntry,
            .EnableWelcomeScreen = EnableWelcomeScreen,
            .EnableStoredAccount = EnableStoredAccount,
            .StoredAccount_Message = StoredAccount_Message,
            .EnableAmountConfirmationPrompt = EnableAmountConfirmationPrompt,
            .EnableServiceFee = EnableServiceFee,
            .EnableConvenienceFee = EnableConvenienceFee,
            .ExitFormIfApproved = ExitFormIfApproved,
            .ExitFormIfNotApproved = ExitFormIfNotApproved,
            .ExitFormOnDeviceError = ExitFormOnDeviceError,
            .KeepTopMost = KeepTopMost,
            .Form_Timeout = Form_Timeout,
            .Require_AVS = RequireAVS,
            .Require_AVS_Zip = RequireAVS_Zip,
            .Require_CVV = RequireCVV,
            .ShowMenu_Debit = ShowMenu_Debit,
            .TipPromptOption = TipPromptOption,
            .xEBTFSAmount = xEBTFSAmount,
            .TransactionCompleteHandler = OnTransactionComplete
        }
        If Not SignatureFormat.IsNullOrWhiteSpace Then engine.SignatureFormat = xEnum.ConvertFrom(Of SignatureRequest.SignatureFormat)(SignatureFormat)
        MyEngine = engine

        Dim request = Me.ToDictionary
        Dim result As ralroRex.xGateway.Transaction.Response = Nothing
        If Settings.EnableSilentMode OrElse Thread.CurrentThread.GetApartmentState = ApartmentState.STA Then
            result = engine.EngineProcessOutOfScopeAsync(request).GetAwaiter.GetResult
        Else
            ' Under Mono every WinForms context hands work back to the thread of the process's first
            ' control, which ends with the first window; each window thread gets a context of its own,
            ' which new controls leave in place while the window is open.
            Dim window As New Thread(
                Sub()
                    Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
                    Dim context As New WindowContext
                    SynchronizationContext.SetSynchronizationContext(context)
                    result = engine.EngineProcessOutOfScopeAsync(request).GetAwaiter.GetResult
                    context.MyControl.Dispose()
                    Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = True
                End Sub)
            window.SetApartmentState(ApartmentState.STA)
            window.Start()
            window.Join()
        End If
        Return New Response(result)
    End Function

    ''' <summary>
    ''' Hands a window thread's work (worker completions, awaits) back to that thread, through a
    ''' control made on it. What arrives once the window is closed is dropped.
    ''' </summary>
    Private Class WindowContext
        Inherits SynchronizationContext

        Public ReadOnly MyControl As New Windows.Forms.Control

        Public Sub New()
            MyControl.CreateControl()
        End Sub

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Try
                MyControl.BeginInvoke(d, state)
            Catch ex As Exception
                Logger.LogIgnoredException(ex, "", NameOf(Post))
            End Try
        End Sub
    End Class

    ''' <summary>The engine of the payment ProcessOutOfScope is running, for Cancel and RetryDevicePrompt.</summary>
    Private MyEngine As _Engine

    ''' <summary>
    ''' Ends the running payment (its window or silent loop) with the message as its error.
    ''' </summary>
    Public Sub Cancel(defaultMessage As String)
        MyEngine?.Cancel(defaultMessage)
    End Sub

    ''' <summary>
    ''' Asks the device for the card again in the running payment.
    ''' </summary>
    Public Sub RetryDevicePrompt()
        MyEngine?.RetryDevicePrompt()
    End Sub
#End Region

#Region "Device"
    ''' <summary>
    ''' The request's merchant key, or the one its settings already hold when the request has
    ''' none (a device command made with settings alone).
    ''' </summary>
    Private ReadOnly Property MerchantKey As String
        Get
            Return Nz(xKey, Settings.Merchant_Key)
        End Get
    End Property

    ''' <summary>
    ''' The device of these settings. Only initialization checks its identifier first: the check
    ''' talks to the device, which would take the reply a device command waits for.
    ''' </summary>
    Private Function NewDevice(Optional validateIdentifier As Boolean = False) As BaseRequest
        Settings.Merchant_Key = MerchantKey
        Return New BaseRequest(Settings, validateIdentifier)
    End Function

    Public Sub Device_Send(data As Byte())
        Using device = NewDevice()
            device.Send(data)
        End Using
    End Sub

    Public Function Device_GetData(data As Byte()) As Byte()
        Using device = NewDevice()
            Return device.GetData(data)
        End Using
    End Function

    ''' <summary>The signature data the device holds, as hex.</summary>
    Public Function Device_GetSignatureData() As String
        Using device = NewDevice()
            Return device.GetSignatureData
        End Using
    End Function

    ''' <summary>The device's screen, as hex.</summary>
    Public Function Device_GetScreenShot() As String
        Using device = NewDevice()
            Return device.GetScreenShot
        End Using
    End Function

    ''' <summary>Sends the file to the device under the given (case-sensitive) name.</summary>
    Public Sub Device_Download(sourcePath As String, name_CaseSensitive As String)
        If Not File.Exists(sourcePath) Then Throw New FileNotFoundException($"File not found: {sourcePath}", sourcePath)
        Using device = NewDevice()
            device.Download(File.ReadAllBytes(sourcePath), name_CaseSensitive, Settings.Device_Timeout)
        End Using
    End Sub

    ''' <summary>Shows the device's welcome screen; a device without one is refused.</summary>
    Public Sub Device_ShowWelcomeScreen()
        Using device = NewDevice()
            If Not IsIDevice_Welcome(device) Then Throw New Exception_Info("Device not supported")
            device.ShowWelcomeScreen(True)
        End Using
    End Sub

    ''' <summary>
    ''' Shows the request's line items on the device; the work is queued and done in the background.
    ''' </summary>
    Public Sub Device_ShowItems()
        ShowItems_Request("request") = Me
        ShowItems_BC.Add(xInvoice)
    End Sub

    ''' <summary>
    ''' Asks the cardholder to confirm on the device; returns the answer ("Yes", "No"), or "" when
    ''' there is none (the device request's "-2").
    ''' </summary>
    Public Function Device_PromptForConfirmation(messageLine1 As String, Optional messageLine2 As String = "") As String
        Dim answer = GetDeviceData(EnumRequestTypes.Confirmation, MerchantKey, Settings, False, 0D, Nothing, messageLine1, Me, messageLine2)
        Return If(answer = "-2", "", answer)
    End Function

    ''' <summary>Asks the cardholder for an entry (such as a PIN) on the device.</summary>
    Public Function Device_PromptEntry() As String
        Return GetDeviceData(EnumRequestTypes.PromptEntry, MerchantKey, Settings, False, xAmount, Nothing, "", Me)
    End Function

    ''' <summary>Asks the cardholder for a tip on the amount; returns the tip.</summary>
    Public Function DevicePromptForTip() As String
        Return GetDeviceData(EnumRequestTypes.PromptTip, MerchantKey, Settings, False, xAmount, Nothing, "", Me)
    End Function

    ''' <summary>
    ''' Marks the device as needing initialization and connects to it, which initializes it with
    ''' these settings.
    ''' </summary>
    Public Sub Device_ForceInitialize()
        Settings.SetDevice_Initialization_Required("Requested")
        Settings.Internal.Save()
        Using device = NewDevice(True)
            device.InstantiatePinpad()
        End Using
    End Sub

    ''' <summary>
    ''' Captures the cardholder's signature on the device, in base64; "" when none came back (the
    ''' device request's "-2"), as the engine's own signature step reads it.
    ''' </summary>
    Public Function GetSignature(Optional message As String = "") As String
        Dim signature = GetDeviceData(EnumRequestTypes.Signature, MerchantKey, Settings, False, 0D, Nothing, message, Me)
        Return If(signature = "-2", "", signature)
    End Function

    ''' <summary>
    ''' Captures the signature and writes its image to fileName (its folder is made when missing);
    ''' an existing file is kept when overwrite is False. Returns the signature, in base64.
    ''' </summary>
    Public Function GetSignatureAndSaveToFile(fileName As String, Optional overwrite As Boolean = True, Optional message As String = "") As String
        If File.Exists(fileName) AndAlso Not overwrite Then Throw New IOException($"File exists: {fileName}")
        Dim signature = GetSignature(message)
        If signature.Length <= 3 Then Return signature
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
        File.WriteAllBytes(fileName, signature.Base64ToBytes)
        Return signature
    End Function
#End Region

#Region "eWIC"
    ''' <summary>
    ''' The reply's eWIC balance (xRemainingBalanceEBTW) with the description and unit of each
    ''' category filled from the state's approved product list where the reply left them out.
    ''' </summary>
    Public Function UpdateEbtwFieldsFromApl(response As ralroRex.xGateway.Transaction.Response) As List(Of EwicBalance)
        If response.xRemainingBalanceEBTW.IsNullOrWhiteSpace Then Return New List(Of EwicBalance)
        Dim balances = response.xRemainingBalanceEBTW.DeserializeJSON(Of List(Of EwicBalance))()
        Dim categories = Ewic.Apl.GetApl(Me).Categories
        For Each balance In balances
            Dim category = categories.FirstOrDefault(Function(c) c.CategoryCode = balance.CategoryCode AndAlso c.SubCategoryCode = balance.SubCategoryCode)
            If category Is Nothing Then Continue For
            If balance.Description.IsNullOrWhiteSpace Then balance.Description = category.SubCategoryDescription
            If balance.UnitOfMeasure.IsNullOrWhiteSpace Then balance.UnitOfMeasure = category.BenefitUnitDescription
        Next
        Return balances
    End Function
#End Region

#Region "FSA"
    ''' <summary>
    ''' Shows the request's items (x1upc, x1qty, x1unitprice … in AdditionalParameters) with how
    ''' much of each the eligible products list allows for FSA/HSA, and the eligible total.
    ''' </summary>
    Public Sub ShowFsaEligibility()
        Dim items = Fsa.GetLineItemsWithFsaEligibility(Me, Fsa.Epl.GetEpl(Me))
        Using form As New FsaEligibilityForm(items, items.Sum(Function(item) item.EligibleQuantity * item.UnitPrice))
            form.ShowDialog()
        End Using
    End Sub
#End Region

#Region "Cloud settings"
    ''' <summary>
    ''' Loads the settings kept for this merchant key and program on the settings service onto
    ''' Settings. The answer is cached in options.CacheDirectory and the cache is used when the
    ''' service cannot be reached (or, unless options.ReloadCache, before asking it). Without a
    ''' merchant key there is nothing to load, and Settings stay as they are.
    ''' </summary>
    Public Sub Settings_Load(Optional options As LoadSettingsOptions = Nothing)
        If xKey = "" Then Exit Sub
        options = If(options, New LoadSettingsOptions)
        Dim cacheFile = Path.Combine(Nz(options.CacheDirectory, PaymentEnginePath("Settings")), $"{MD5($"{xKey}|{xSoftwareName}|{CustomSettings?.Type}")}.json")
        Dim loaded As solvodexDictionary = Nothing

        If Not options.ReloadCache AndAlso File.Exists(cacheFile) Then loaded = File.ReadAllText(cacheFile).DeserializeJSON(Of solvodexDictionary)()
        If loaded Is Nothing Then
            Dim response = New PaymentEngineCloudSettingClient().LoadSettings(New LoadSettingsRequest With {
                .xKey = xKey,
                .xSoftwareName = xSoftwareName,
                .xSoftwareVersion = xSoftwareVersion,
                .xUserName = xUserName,
                .xClientName = Nz(CustomSettings?.Type, "")
            })
            If response.xResult = "S" AndAlso response.xResultData IsNot Nothing Then
                loaded = response.xResultData
                Directory.CreateDirectory(Path.GetDirectoryName(cacheFile))
                File.WriteAllText(cacheFile, loaded.ToJSON)
            ElseIf File.Exists(cacheFile) Then
                Logger.Log($"Settings service: {response.xFormattedResponse}; using the cached settings", NameOf(Settings_Load))
                loaded = File.ReadAllText(cacheFile).DeserializeJSON(Of solvodexDictionary)()
            Else
                Throw New Exception_Info($"Settings not loaded: {response.xFormattedResponse}")
            End If
        End If

        loaded.ToClass(Settings, Nothing, solvodexDictionary.EnumListTypes.Properties)
    End Sub
#End Region

End Class
End Namespace
