' Provides the non-EMV Mx configuration on top of Device_XPI_Core. It offers signature, prompt,
' entry and download through the same helpers that Device_XPI_Mx forwards to, and describes itself
' as "Non-EMV". It lacks the email, eWIC, update and long-message interfaces of the EMV class.
Imports System.ComponentModel

Namespace PaymentEngine
Friend Class Device_XPI_Mx_NonEMV
	Inherits Device_XPI_Core
	Implements IDevice_Signature
	Implements IDevice_Prompt
	Implements IDevice_PromptEntry
	Implements IDevice_Download
	Implements IDevice_Description

	Sub New()
		' The first flag matches Device_XPI_Mx; Device_XPI_Vx805_NonEMV passes False for both.
		MyBase.New(True, False)
	End Sub
	Public Function Signature(ByVal WorkerBee As BackgroundWorker, ByVal Message As String, ByVal SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
		Return Me.Signature_Mx(WorkerBee, Message, SignatureFormat)
	End Function
	Public Function Prompt(ByVal PromptType As String, ByVal Options As IEnumerable(Of String), Optional ByVal MessageLine1 As String = "", Optional ByVal MessageLine2 As String = "") As String Implements IDevice_Prompt.Prompt
		Return Me.Prompt_Base(PromptType, Options, MessageLine1, MessageLine2)
	End Function
	Public Sub Download(ByVal SourceData() As Byte, ByVal Name_CaseSensitive As String, ByVal Timeout As Integer) Implements IDevice_Download.Download
		Me.MxDld(SourceData, Name_CaseSensitive, False, Timeout, False)
	End Sub
	Public Function PromptEntry() As String Implements IDevice_PromptEntry.PromptEntry
		Return Me.Prompt_Entry()
	End Function
	Public Function ConfigurationShortDescription() As String Implements IDevice_Description.ConfigurationShortDescription
		Return "Non-EMV"
	End Function
End Class
End Namespace
