' Gives read access to a fixed set of an _Engine's options, and declares no setters, so code that
' only holds a ReadOnlyEngine cannot assign them through this type. Each getter reads the source
' engine at the moment it is called, so the values follow later changes to the engine rather than
' capturing a snapshot. Two reads of the same property can therefore differ if the engine changes
' between them. The class is Friend, so only its own assembly can create one. The read-only rule
' covers these properties only: whatever object Settings returns is passed through as it is, not
' wrapped.
Namespace PaymentEngine
    Friend Class ReadOnlyEngine
        ''' <summary>
        ''' This is assigned in the constructor and nowhere else in the class. Every getter
        ''' dereferences it, so if it is Nothing, each property throws a NullReferenceException when
        ''' read.
        ''' </summary>
        Private sourceEngine As _Engine

        ''' <summary>
        ''' The constructor stores the reference without checking it. It keeps the engine itself,
        ''' not copies of its values, which is why later engine changes show through.
        ''' </summary>
        Friend Sub New(source As _Engine)
            sourceEngine = source
        End Sub

        ''' <summary>
        ''' The value is forwarded as the engine holds it. This class applies no default and no
        ''' check, and the two ExitForm flags that follow work the same way.
        ''' </summary>
        Public ReadOnly Property ExitFormIfApproved As Boolean
            Get
                Return sourceEngine.ExitFormIfApproved
            End Get
        End Property

        Public ReadOnly Property ExitFormIfNotApproved As Boolean
            Get
                Return sourceEngine.ExitFormIfNotApproved
            End Get
        End Property

        Public ReadOnly Property ExitFormOnDeviceError As Boolean
            Get
                Return sourceEngine.ExitFormOnDeviceError
            End Get
        End Property

        Public ReadOnly Property KeepTopMost As Boolean
            Get
                Return sourceEngine.KeepTopMost
            End Get
        End Property

        ''' <summary>
        ''' Require_AVS, Require_CVV and Require_AVS_Zip are each forwarded separately. This class
        ''' does not combine them or make one depend on another.
        ''' </summary>
        Public ReadOnly Property Require_AVS As Boolean
            Get
                Return sourceEngine.Require_AVS
            End Get
        End Property

        Public ReadOnly Property Require_CVV As Boolean
            Get
                Return sourceEngine.Require_CVV
            End Get
        End Property

        Public ReadOnly Property Require_AVS_Zip As Boolean
            Get
                Return sourceEngine.Require_AVS_Zip
            End Get
        End Property

        'Device Card Entry
        Public ReadOnly Property EnableDeviceInsertTapSwipe As Boolean
            Get
                Return sourceEngine.EnableDeviceInsertTapSwipe
            End Get
        End Property

        Public ReadOnly Property EnableDeviceKeyedEntry As Boolean
            Get
                Return sourceEngine.EnableDeviceKeyedEntry
            End Get
        End Property

        'Device Signature Entry
        Public ReadOnly Property EnableDeviceSignature As Boolean
            Get
                Return sourceEngine.EnableDeviceSignature
            End Get
        End Property

        ''' <summary>
        ''' The decimal threshold is returned unchanged. Nothing in this class compares it with any
        ''' amount.
        ''' </summary>
        Public ReadOnly Property EnableDeviceSignature_MinAmount As Decimal
            Get
                Return sourceEngine.EnableDeviceSignature_MinAmount
            End Get
        End Property

        Public ReadOnly Property EnableDeviceSignatureDebit As Boolean
            Get
                Return sourceEngine.EnableDeviceSignatureDebit
            End Get
        End Property

        Public ReadOnly Property EnableDeviceSignatureGift As Boolean
            Get
                Return sourceEngine.EnableDeviceSignatureGift
            End Get
        End Property

        Public ReadOnly Property EnableDeviceSignatureKeyed As Boolean
            Get
                Return sourceEngine.EnableDeviceSignatureKeyed
            End Get
        End Property

        'Device Welcome Screen
        Public ReadOnly Property EnableWelcomeScreen As Boolean
            Get
                Return sourceEngine.EnableWelcomeScreen
            End Get
        End Property

        'Pin Entry Mode
        Public ReadOnly Property EnableDevicePin As Boolean
            Get
                Return sourceEngine.EnableDevicePin
            End Get
        End Property

        'Device Prompt for Credit or Debit
        Public ReadOnly Property EnableDevicePrompt As Boolean
            Get
                Return sourceEngine.EnableDevicePrompt
            End Get
        End Property

        'Confirm Amount Screen
        Public ReadOnly Property EnableAmountConfirmationPrompt As Boolean
            Get
                Return sourceEngine.EnableAmountConfirmationPrompt
            End Get
        End Property

        'Add Service Fee
        Public ReadOnly Property EnableServiceFee As Boolean
            Get
                Return sourceEngine.EnableServiceFee
            End Get
        End Property

        Public ReadOnly Property EnableKeyedEntry As Boolean
            Get
                Return sourceEngine.EnableKeyedEntry
            End Get
        End Property

        Public ReadOnly Property EnableStoredAccount As Boolean
            Get
                Return sourceEngine.EnableStoredAccount
            End Get
        End Property

        Public ReadOnly Property EnableStoreSignature As Boolean
            Get
                Return sourceEngine.EnableStoreSignature
            End Get
        End Property

        ''' <summary>
        ''' The StoredAccount strings, including both PINs, are returned exactly as the engine holds
        ''' them, with no formatting or masking here.
        ''' </summary>
        Public ReadOnly Property StoredAccount_Message As String
            Get
                Return sourceEngine.StoredAccount_Message
            End Get
        End Property

        Public ReadOnly Property StoredAccount_CustomerPin As String
            Get
                Return sourceEngine.StoredAccount_CustomerPin
            End Get
        End Property

        Public ReadOnly Property StoredAccount_ManagerPin As String
            Get
                Return sourceEngine.StoredAccount_ManagerPin
            End Get
        End Property

        Public ReadOnly Property ShowAmount As Boolean
            Get
                Return sourceEngine.ShowAmount
            End Get
        End Property

        ''' <summary>
        ''' This flag is forwarded as it stands. This class changes the sign of no amount and does
        ''' not alter AmountMessage.
        ''' </summary>
        Public ReadOnly Property ShowAmountAsNegative As Boolean
            Get
                Return sourceEngine.ShowAmountAsNegative
            End Get
        End Property

        Public ReadOnly Property AmountMessage As String
            Get
                Return sourceEngine.AmountMessage
            End Get
        End Property

        ''' <summary>
        ''' The settings object comes back straight from the engine. Whether a caller can change it
        ''' depends on PaymentEngineSettings itself, not on this read-only property.
        ''' </summary>
        Public ReadOnly Property Settings As PaymentEngineSettings
            Get
                Return sourceEngine.Settings
            End Get
        End Property

        Public ReadOnly Property DisableExpAndCvv As Boolean
            Get
                Return sourceEngine.DisableExpAndCvv
            End Get
        End Property

        Public ReadOnly Property IsBalanceInquiry As Boolean
            Get
                Return sourceEngine.IsBalanceInquiry
            End Get
        End Property

        ''' <summary>
        ''' ShowMenu and its suffixed variants are read independently, and no rule linking them is
        ''' enforced here.
        ''' </summary>
        Public ReadOnly Property ShowMenu As Boolean
            Get
                Return sourceEngine.ShowMenu
            End Get
        End Property

        Public ReadOnly Property ShowMenu_AllowDuplicate As Boolean
            Get
                Return sourceEngine.ShowMenu_AllowDuplicate
            End Get
        End Property

        Public ReadOnly Property ShowMenu_Debit As Boolean
            Get
                Return sourceEngine.ShowMenu_Debit
            End Get
        End Property

        Public ReadOnly Property ShowMenu_DeviceKeyedEntry As Boolean
            Get
                Return sourceEngine.ShowMenu_DeviceKeyedEntry
            End Get
        End Property

        Public ReadOnly Property ShowMenu_EBT As Boolean
            Get
                Return sourceEngine.ShowMenu_EBT
            End Get
        End Property

        Public ReadOnly Property ShowMenu_Installments As Boolean
            Get
                Return sourceEngine.ShowMenu_Installments
            End Get
        End Property

        Public ReadOnly Property ShowKeyPad As Boolean
            Get
                Return sourceEngine.ShowKeyPad
            End Get
        End Property

        Public ReadOnly Property ShowCenterScreen As Boolean
            Get
                Return sourceEngine.ShowCenterScreen
            End Get
        End Property

        Public ReadOnly Property RequireLastFourVerification As Boolean
            Get
                Return sourceEngine.RequireLastFourVerification
            End Get
        End Property

        Public ReadOnly Property ProcessPaymentText As String
            Get
                Return sourceEngine.ProcessPaymentText
            End Get
        End Property

        ''' <summary>
        ''' Color is a structure, so each read hands the caller its own copy, and changing that copy
        ''' leaves the engine's value untouched.
        ''' </summary>
        Public ReadOnly Property Form_BackColor As Color
            Get
                Return sourceEngine.Form_BackColor
            End Get
        End Property

        Public ReadOnly Property Form_CustomStatus As String
            Get
                Return sourceEngine.Form_CustomStatus
            End Get
        End Property

        Public ReadOnly Property ShowEditAmount As Boolean
            Get
                Return sourceEngine.ShowEditAmount
            End Get
        End Property

        ''' <summary>
        ''' ShowDeviceKeyedEntry is a different engine member from ShowMenu_DeviceKeyedEntry and
        ''' EnableDeviceKeyedEntry, and it is forwarded on its own.
        ''' </summary>
        Public ReadOnly Property ShowDeviceKeyedEntry As Boolean
            Get
                Return sourceEngine.ShowDeviceKeyedEntry
            End Get
        End Property
    End Class
End Namespace
