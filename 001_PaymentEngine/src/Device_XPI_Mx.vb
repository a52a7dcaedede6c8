' Adapts the Mx terminal to the payment engine's optional device interfaces. Almost every member
' forwards to a helper of the EMV base class, so the behavior lives there, and this class chooses
' which capabilities the Mx offers. The offline eWIC insert and balance calls turn any exception
' into an error result. The long-message members draw through ShowMessageForm. For confirmation
' they read one form event and map its control id back to a button caption.
Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
Partial Friend Class Device_XPI_Mx
	Inherits Device_XPI_EMV
	Implements IDevice_Signature
	Implements IDevice_Prompt
	Implements IDevice_PromptEntry
	Implements IDevice_Download
	Implements IDevice_EmailPrompt
	Implements IDevice_PhonePrompt
	Implements IDevice_ZipPrompt
	Implements IDevice_Screenshot
	Implements IDevice_SignatureData
	Implements IDevice_ShowItems
	Implements IDevice_UpdateOS
	Implements IDevice_UpdateFirmware
	Implements IDevice_SupportsOfflineEwic
	Implements IDevice_ShowLongMessage
	Implements IDevice_ShowLongMessageWithConfirmation
	Implements IDeviceTipPromptMultiOption
	Sub New()
		' The base constructor gets True here, where Device_XPI_Vx805 passes False.
		MyBase.New(True)
	End Sub
	Public Function Signature(ByVal WorkerBee As BackgroundWorker, ByVal Message As String, ByVal SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
		Return Me.Signature_Mx(WorkerBee, Message, SignatureFormat)
	End Function
	Public Function Prompt(ByVal PromptType As String, ByVal Options As IEnumerable(Of String), Optional ByVal MessageLine1 As String = "", Optional ByVal MessageLine2 As String = "") As String Implements IDevice_Prompt.Prompt
		Return Me.Prompt_Base(PromptType, Options, MessageLine1, MessageLine2)
	End Function
	Public Sub Download(ByVal SourceData() As Byte, ByVal Name_CaseSensitive As String, ByVal Timeout As Integer) Implements IDevice_Download.Download
		' Both flags are False, as in Device_XPI_Mx_NonEMV.
		Me.MxDld(SourceData, Name_CaseSensitive, False, Timeout, False)
	End Sub
	Public Function PromptForEmail(ByVal WorkerBee As BackgroundWorker) As String Implements IDevice_EmailPrompt.PromptForEmail
		Return Me.Prompt_ForEmail(WorkerBee)
	End Function
	Public Function PromptForPhone(ByVal WorkerBee As BackgroundWorker) As String Implements IDevice_PhonePrompt.PromptForPhone
		Return Me.Prompt_ForPhone(WorkerBee)
	End Function
	Public Function PromptForZip(ByVal WorkerBee As BackgroundWorker) As String Implements IDevice_ZipPrompt.PromptForZip
		Return Me.Prompt_ForZip(WorkerBee)
	End Function
	Public Function GetScreenshot() As String Implements IDevice_Screenshot.GetScreenshot
		Return Me.GetScreenshot_Mx()
	End Function
	Public Function GetSignatureDeta() As String Implements IDevice_SignatureData.GetSignatureDeta
		Return Me.GetSignatureData_Mx()
	End Function
	Public Sub ShowItems(ByVal Request As xTransaction.Request) Implements IDevice_ShowItems.ShowItems
		Me.ShowItems_Mx(Request)
	End Sub
	Public Function OsUpdateAvailable() As Boolean Implements IDevice_UpdateOS.OsUpdateAvailable
		Return Me.OsUpdateAvailable_Core()
	End Function
	Public Sub UpdateOS() Implements IDevice_UpdateOS.UpdateOS
		Me.UpdateOS_Core()
	End Sub
	Public Sub UpdateFirmware() Implements IDevice_UpdateFirmware.UpdateFirmware
		Me.UpdateFirmware_Core()
	End Sub
	Public Function FirmwareUpdateAvailable() As Boolean Implements IDevice_UpdateFirmware.FirmwareUpdateAvailable
		Return Me.FirmwareUpdateAvailable_Core()
	End Function
	Public Function PromptEntry() As String Implements IDevice_PromptEntry.PromptEntry
		Return Me.Prompt_Entry()
	End Function
	Public Overloads Function InsertOfflineEwic(ByVal WorkerBee As BackgroundWorker, ByVal Request As xTransaction.Request, ByVal BalanceStore As xGateway.TempStore) As solvodexDictionary Implements IDevice_SupportsOfflineEwic.InsertOfflineEwic
		' A failure comes back as an error result, as a terminal's transaction does.
		Try
			Return InsertOfflineEwic(Request, BalanceStore)
		Catch ex As Exception
			Return xGateway.modGateway.ExceptionResponse(ex)
		End Try
	End Function
	Public Overloads Function RestoreEwicBalance(ByVal Request As xTransaction.Request) As Boolean Implements IDevice_SupportsOfflineEwic.RestoreEwicBalance
		Return MyBase.RestoreEwicBalance(3)
	End Function
	Public Overloads Function GetEwicBalance(ByVal WorkerBee As BackgroundWorker, ByVal Request As xTransaction.Request) As solvodexDictionary Implements IDevice_SupportsOfflineEwic.GetEwicBalance
		Try
			' Errors are handled as in InsertOfflineEwic, returned as an ExceptionResponse result.
			Return Me.GetEwicBalance(Request)
		Catch ex As Exception
			Return xGateway.modGateway.ExceptionResponse(ex)
		End Try
	End Function
	Public Function PromptForTipMultiOption(ByVal amount As Decimal) As Decimal Implements IDeviceTipPromptMultiOption.PromptForTipMultiOption
		' A new DeviceTipMultiOption is built on each call from the current MySettings.
		Return New DeviceTipMultiOption(MySettings, Me).PromptForTipMultiOption(amount)
	End Function
	''' <summary>
	''' The message on the LongMessage form (control 1).
	''' </summary>
	Public Sub ShowLongMessage(ByVal Message As String) Implements IDevice_ShowLongMessage.ShowLongMessage
		ShowMessageForm("LongMessage", Message)
	End Sub
	''' <summary>
	''' The message on the Confirmation form with the two button captions (controls 3 and 4).
	''' Returns the caption of the button pressed (the control id in field 2 of the form event),
	''' or "" for any other event.
	''' </summary>
	Public Function ShowLongMessageWithConfirmation(ByVal Message As String, ByVal Button1Text As String, ByVal Button2Text As String) As String Implements IDevice_ShowLongMessageWithConfirmation.ShowLongMessageWithConfirmation
		Dim FormAgent = ShowMessageForm("Confirmation", Message, Button1Text, Button2Text)
		' ElementAtOrDefault yields Nothing when the event has fewer than three fields, which
		' falls to the "" case; a third field of 4 selects Button2Text.
		Dim ControlId = ReadFormEvent().Split(xControlCodes.FS).ElementAtOrDefault(2)
		' The screen is cleared before returning, for every outcome.
		FormAgent.ClearScreen()
		Select Case ControlId
			Case "3" : Return Button1Text
			Case "4" : Return Button2Text
			Case Else : Return ""
		End Select
	End Function
End Class
End Namespace
