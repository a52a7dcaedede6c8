Namespace PaymentEngine
''' <summary>
''' Capability markers: a driver declares what it is or can do by implementing one, and the engine
''' asks with GetType(...).IsAssignableFrom (modIDevice, DeviceMetadata). They have no members.
''' </summary>
Public Interface IDeviceConfig_IsDeprecated
End Interface

''' <summary>
''' The device offered first for its family in the settings.
''' </summary>
Public Interface IDeviceConfig_IsDefault
End Interface

''' <summary>
''' The device can run an EMV quick-chip transaction (the card may be removed before the host
''' answers).
''' </summary>
Public Interface IDeviceEmvQuickChip
End Interface

''' <summary>
''' The reference number the gateway gives the report of the device's transaction becomes the
''' transaction's reference number.
''' </summary>
Public Interface IDevice_OOS_Refnum
End Interface

''' <summary>
''' The device prints its own receipts, so the engine prints none.
''' </summary>
Public Interface IDevice_InternalReceiptHandling
End Interface

''' <summary>
''' The device talks through a communication object the host program hands in
''' (PaymentEngineSettings.IExternalComm).
''' </summary>
Public Interface IDevice_ExternalComm
End Interface

''' <summary>
''' The device can ask for cashback on a contactless debit card.
''' </summary>
Public Interface IDevice_ContactlessCashback
End Interface
End Namespace
