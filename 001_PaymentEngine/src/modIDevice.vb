' Answers capability questions about a device by testing whether its type implements a given
' interface. Most overloads take a BaseRequest, return False for Nothing, and test the type
' reported by its DeviceType property with Type.IsAssignableFrom. A type therefore matches when it
' implements the interface directly, through a base class, or through a derived interface. The
' String overloads instead resolve a device through BaseRequest.DeviceFromName and test that
' object's runtime type.
Imports ralroRex

Namespace PaymentEngine
	Module modIDevice

		''' <summary>
		''' Same pattern as every BaseRequest overload below: Nothing short-circuits to False before
		''' DeviceType is read, so callers may pass an unset request.
		''' </summary>
		Public Function IsIDevice_Serial(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Serial).IsAssignableFrom(Device.DeviceType))
		End Function
		Public Function IsIDevice_IP(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_IP).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_ExternalComm(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_ExternalComm).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Takes the request as lowercase device, but the check is the same DeviceType test, here
		''' against IDeviceIpVerifySerialNumber.
		''' </summary>
		Public Function IsIDeviceIpVerifySerialNumber(device As BaseRequest) As Boolean
			Return If(device Is Nothing, False, GetType(IDeviceIpVerifySerialNumber).IsAssignableFrom(device.DeviceType))
		End Function

		Public Function IsIDevice_OtherComm(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_OtherComm).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Swipe(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Swipe).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Signature(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Signature).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_UpdateOS(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_UpdateOS).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_UpdateFirmware(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_UpdateFirmware).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Name-based variant: a name that the IsNullOrWhiteSpace extension reports as blank
		''' returns False without a lookup. Otherwise the object built by BaseRequest.DeviceFromName
		''' is tested by its runtime type rather than by a DeviceType property.
		''' </summary>
		Friend Function IsIDevice_EMV(DeviceName As String) As Boolean
			Return If(DeviceName IsNot Nothing AndAlso DeviceName.IsNullOrWhiteSpace, False, GetType(IDevice_EMV).IsAssignableFrom(BaseRequest.DeviceFromName(DeviceName).GetType))
		End Function

		''' <summary>
		''' Tests IDeviceKeyed, whose name lacks the underscore used in the function name.
		''' </summary>
		Public Function IsIDevice_Keyed(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDeviceKeyed).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Overload of the name-based IsIDevice_EMV. VB picks this one for a BaseRequest argument
		''' and the String one for a name.
		''' </summary>
		Public Function IsIDevice_EMV(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_EMV).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' The Static local is initialized once and reused on later calls, so the Type lookup is
		''' not repeated. The result equals testing GetType(IDeviceEmvPinCvm) directly.
		''' </summary>
		Public Function IsIDeviceEmvPinCvm(device As BaseRequest) As Boolean
			Static targetType As Type = GetType(IDeviceEmvPinCvm)
			Return If(device Is Nothing, False, targetType.IsAssignableFrom(device.DeviceType))
		End Function

		''' <summary>
		''' Same cached-type pattern as IsIDeviceEmvPinCvm.
		''' </summary>
		Public Function IsIDeviceEmvQuickChip(device As BaseRequest) As Boolean
			Static targetType As Type = GetType(IDeviceEmvQuickChip)
			Return If(device Is Nothing, False, targetType.IsAssignableFrom(device.DeviceType))
		End Function

		''' <summary>
		''' Mirrors the name-based IsIDevice_EMV, but tests against IDevice_OOS.
		''' </summary>
		Friend Function IsIDevice_OOS(DeviceName As String) As Boolean
			Return If(DeviceName IsNot Nothing AndAlso DeviceName.IsNullOrWhiteSpace, False, GetType(IDevice_OOS).IsAssignableFrom(BaseRequest.DeviceFromName(DeviceName).GetType))
		End Function

		Public Function IsIDevice_OOS(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_OOS).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Tests IDevice_OOS_Refnum on its own, and does not consult the IsIDevice_OOS result.
		''' </summary>
		Public Function IsIDevice_OOS_Refnum(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_OOS_Refnum).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_InternalReceiptHandling(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_InternalReceiptHandling).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_PrintReceipt(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_PrintReceipt).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Cancel(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Cancel).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Welcome(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Welcome).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_EmailPrompt(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_EmailPrompt).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_PhonePrompt(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_PhonePrompt).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_ZipPrompt(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_ZipPrompt).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_ShowMessage(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_ShowMessage).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_CloseConnection(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_CloseConnection).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Validate(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Validate).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_Prompt(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Prompt).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_PromptEntry(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_PromptEntry).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' The interface name differs from the function name only in letter case, which VB
		''' identifiers ignore.
		''' </summary>
		Public Function IsIDevice_CashBack(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_Cashback).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Checks only IDevice_ContactlessCashback, and does not consult the IsIDevice_CashBack
		''' result.
		''' </summary>
		Public Function IsIDevice_ContactlessCashback(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_ContactlessCashback).IsAssignableFrom(Device.DeviceType))
		End Function

		Public Function IsIDevice_SupportsOfflineEwic(Device As BaseRequest) As Boolean
			Return If(Device Is Nothing, False, GetType(IDevice_SupportsOfflineEwic).IsAssignableFrom(Device.DeviceType))
		End Function

		''' <summary>
		''' Unlike the other name-based checks, this one has no blank-name test: every name goes
		''' straight to BaseRequest.DeviceFromName, and the returned object's runtime type is
		''' tested.
		''' </summary>
		Public Function IsIDevice_Cancel(DeviceName As String) As Boolean
			Return GetType(IDevice_Cancel).IsAssignableFrom(BaseRequest.DeviceFromName(DeviceName).GetType)
		End Function

		''' <summary>
		''' Returns True when the type implements either tip interface. OrElse skips the second test
		''' once IDevice_TipPrompt matches, so a type with only IDeviceTipPromptMultiOption still
		''' returns True.
		''' </summary>
		Public Function IsIDeviceTipPrompt(device As BaseRequest) As Boolean
			Return If(device Is Nothing, False, GetType(IDevice_TipPrompt).IsAssignableFrom(device.DeviceType) OrElse GetType(IDeviceTipPromptMultiOption).IsAssignableFrom(device.DeviceType))
		End Function

		''' <summary>
		''' Tests IDevice_AccountType, with the same Nothing-to-False rule as the other BaseRequest
		''' overloads.
		''' </summary>
		Public Function IsIDeviceAccountType(device As BaseRequest) As Boolean
			Return If(device Is Nothing, False, GetType(IDevice_AccountType).IsAssignableFrom(device.DeviceType))
		End Function
	End Module
End Namespace
