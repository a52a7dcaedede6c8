' Drives the Engage touch-screen terminal's on-screen forms for email entry, signature capture and
' long-message display. Email entry runs through KeyboardInputPrompter. It shows a keyboard form,
' reads form events one at a time through GetData, and loops until a submitted address passes
' validation or button 3 ends the prompt. Signature capture runs through EngageSignatureCapturer.
' It repeats S22 requests, joins the data of every packet, and starts over when the device reports
' busy. Both public entry points log entry and exit, log any exception and rethrow it unchanged.
Option Compare Text

Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports ralroRex

Namespace PaymentEngine
Partial Friend Class Device_XPI_Engage_TouchScreen
	Inherits Device_XPI_Engage
	Implements IDevice_EmailPrompt
	Implements IDevice_Signature
	Protected Overrides Sub InitializePromptForPhoneForm(ByVal FormAgent As FormAgentClient)
		' Supplies the PromptPhone form for the base class's phone prompt; the False flag is
		' handed to InitForm as it stands.
		FormAgent.InitForm("PromptPhone", False)
	End Sub
	Public Function PromptForEmail(ByVal WorkerBee As BackgroundWorker) As String Implements IDevice_EmailPrompt.PromptForEmail
		Try
			Logger.Log("Enter", "PromptForEmail")
			' All keyboard state lives in the prompter, so a fresh instance per call starts with
			' an empty value.
			Dim Prompter As New KeyboardInputPrompter(Me, "Enter Email")
			' Returns the validated address, or "" when button 3 ends the prompt.
			Return Prompter.Prompt()
		Catch ex As Exception
			Logger.LogException_LogOnly(ex, "PromptForEmail")
			Throw
		Finally
			Logger.Log("Exit", "PromptForEmail")
		End Try
	End Function
	Public Function Signature(ByVal WorkerBee As BackgroundWorker, ByVal Message As String, ByVal SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
		Try
			Logger.Log("Enter", "Signature")
			Dim Capturer = New EngageSignatureCapturer(Me, SignatureFormat)
			' The capture yields raw bytes in PNG, the only accepted format; they are returned
			' Base64-encoded because the interface result is a String.
			Return Capturer.CaptureSignature().ToBase64String()
		Catch ex As Exception
			Logger.LogException_LogOnly(ex, "Signature")
			Throw
		Finally
			Logger.Log("Exit", "Signature")
		End Try
	End Function
	Public Overrides Sub ShowLongMessage(ByVal Message As String)
		Dim FormAgent As New FormAgentClient(Me)
		FormAgent.ClearScreen()
		' Text starts at the top-left corner, wraps, drops leading blanks and can scroll
		' vertically; the font family and the three colours are passed to the device as given.
		Dim DisplayOptions As New FormAgentClient.DisplayTextOptions With {.X = 0, .Y = 0, .FontSize = 18, .OptionFlags = FormAgentClient.DisplayTextOptionFlags.Visible Or FormAgentClient.DisplayTextOptionFlags.ShowVerticalScrollbar Or FormAgentClient.DisplayTextOptionFlags.StripLeadingBlanks Or FormAgentClient.DisplayTextOptionFlags.WrapText,
			.Fonts = New String() {"VeraMono|VeraMoBd|VeraMoIt|VeraMoBI"},
			.Colors = New String() {"FFFFFF", "000000", "FFFF00"}}
		' DeviceSize adjusts these options for the screen; it gets False here and True in
		' ShowLongMessageWithConfirmation.
		DeviceSize(DisplayOptions, False)
		FormAgent.DisplayText(Message, DisplayOptions)
		FormAgent.EnableForm()
	End Sub
	Public Overrides Function ShowLongMessageWithConfirmation(ByVal Message As String, ByVal Button1Text As String, ByVal Button2Text As String) As String
		Dim FormAgent As New FormAgentClient(Me)
		FormAgent.ClearScreen()
		' The Confirmation form is loaded first so that the captions on controls 3 and 4 land on
		' it; it is shown before the message text is drawn over it.
		FormAgent.InitForm("Confirmation", True)
		FormAgent.SetPropertyValue(3, FormAgentClient.FormAgentPropertyName.Caption, FormAgentClient.FormAgentPropertyType.String, Button1Text)
		FormAgent.SetPropertyValue(4, FormAgentClient.FormAgentPropertyName.Caption, FormAgentClient.FormAgentPropertyType.String, Button2Text)
		FormAgent.ShowForm(FormAgentClient.PresentationMode.Normal)
		Dim DisplayOptions As New FormAgentClient.DisplayTextOptions With {.X = 0, .Y = 0, .FontSize = 18, .OptionFlags = FormAgentClient.DisplayTextOptionFlags.Visible Or FormAgentClient.DisplayTextOptionFlags.ShowVerticalScrollbar Or FormAgentClient.DisplayTextOptionFlags.StripLeadingBlanks Or FormAgentClient.DisplayTextOptionFlags.WrapText,
			.Fonts = New String() {"VeraMono|VeraMoBd|VeraMoIt|VeraMoBI"},
			.Colors = New String() {"FFFFFF", "000000", "FFFF00"}}
		DeviceSize(DisplayOptions, True)
		FormAgent.DisplayText(Message, DisplayOptions)
		' Waits for the device to report the pressed control; the screen is cleared afterwards
		' whatever the answer.
		Dim Response = GetLongMessageConfirmationResponse()
		FormAgent.ClearScreen()
		' Control 3 maps to Button1Text and 4 to Button2Text; any other response is logged and
		' reported as "".
		Select Case Response
			Case 3 : Return Button1Text
			Case 4 : Return Button2Text
			Case Else
				Logger.Log(Response & "", "ShowLongMessageWithConfirmation")
				Return ""
		End Select
	End Function
	''' <summary>
	''' Runs one keyboard entry session. Its state is the header text, the value typed so far and a
	''' completion flag. The device reports either a Submit event carrying the typed text or a
	''' ButtonPressed event carrying a control id.
	''' </summary>
	Private Class KeyboardInputPrompter
		''' <summary>
		''' Control 1 holds the header caption and control 2 the typed string; both are set through
		''' XSPV.
		''' </summary>
		Private Const HeaderFieldId As Integer = 1
		Private Const EmailFieldId As Integer = 2
		Private Const AlphabetLowerFormName As String = "KeyboardAlphabetLower"
		Private Const InvalidEmailErrorFormName As String = "InvalidEmailError"
		Private Device As Device_XPI_Engage_TouchScreen
		Private HeaderValue As String
		Private InputValue As String = ""
		Private InputComplete As Boolean
		Sub New(ByVal Device As Device_XPI_Engage_TouchScreen, ByVal Header As String)
			Me.Device = Device
			Me.HeaderValue = Header
		End Sub
		Function Prompt() As String
			Me.ShowForm(AlphabetLowerFormName)
			' Each pass reads and handles one event. A Submit whose text fails the email check
			' shows the error form and clears InputComplete, so the loop keeps reading. Button 9
			' then brings the keyboard back with the rejected text filled in.
			Do While Not Me.InputComplete
				Dim FormEvent = Me.GetFormEvent()
				Me.HandleFormEvent(FormEvent)
				' Validation runs only after Submit; button 3 sets InputComplete with an empty
				' value and leaves without any check.
				If FormEvent.EventType = KeyboardFormEvent.KeyboardFormEventType.Submit AndAlso Not ralroRex.xEmail.xEmail.IsValidEmailAddress(Me.InputValue, False, False) Then
					Me.InitForm(InvalidEmailErrorFormName)
					Me.ShowForm()
					Me.InputComplete = False
				End If
			Loop
			Return Me.InputValue
		End Function
		Private Function GetFormEvent() As KeyboardFormEvent
			' An empty request is passed to GetData, and its reply is parsed as the next form
			' event.
			Return KeyboardFormEvent.Parse(Me.Device.GetData(New Byte() {}))
		End Function
		Private Sub HandleFormEvent(ByVal FormEvent As KeyboardFormEvent)
			If FormEvent.EventType = KeyboardFormEvent.KeyboardFormEventType.Submit Then
				Me.InputComplete = True
				' The text is kept even when it turns out invalid, so that button 9 can refill the
				' field with it.
				Me.InputValue = FormEvent.EventData
			Else
				Me.HandleButtonPressed(FormEvent.EventData)
			End If
		End Sub
		Private Sub HandleButtonPressed(ByVal ResponseValue As String)
			Select Case ResponseValue
				' Button 3 abandons entry: the value is cleared and the loop ends, so Prompt
				' returns "".
				Case "3"
					Me.InputValue = ""
					Me.InputComplete = True
				Case "9"
					' Button 9 reloads the keyboard form and restores both the header and the text
					' typed so far before showing it again.
					Me.InitForm(AlphabetLowerFormName)
					Me.SetFormHeader()
					Me.SetEmailValue()
					Me.ShowForm()
				Case Else
					' Any other control id ends the prompt with an exception.
					Throw New Exception($"Unexpected form event button pressed ({ResponseValue})")
			End Select
		End Sub
		Private Sub ShowForm(ByVal FormName As String)
			' XIFM loads the form before XSPV sets the header and XSFM shows it, so the header
			' lands on the new form.
			Me.InitForm(FormName)
			Me.SetFormHeader()
			Me.ShowForm()
		End Sub
		Private Sub InitForm(ByVal FormName As String)
			Me.Device.MxCommand("XIFM", FormName)
		End Sub
		Private Sub SetFormHeader()
			' XSPV fields are control id, property, type and value, joined by the 0x1C separator;
			' e.g. the header "Enter Email" gives 1 FS CAPTION FS STRING FS Enter Email.
			Dim XspvValue = $"1{ChrW(&H1C)}CAPTION{ChrW(&H1C)}STRING{ChrW(&H1C)}{Me.HeaderValue}"
			Me.Device.MxCommand("XSPV", XspvValue.ToBytes_UTF8())
		End Sub
		Private Sub SetEmailValue()
			' Same layout for control 2, refilling the input field with InputValue.
			Dim XspvValue = $"2{ChrW(&H1C)}INPUT_STRING{ChrW(&H1C)}STRING{ChrW(&H1C)}{Me.InputValue}"
			Me.Device.MxCommand("XSPV", XspvValue.ToBytes_UTF8())
		End Sub
		Private Sub ShowForm()
			Me.Device.MxCommand("XSFM", "")
		End Sub
		Private Class KeyboardFormEvent
			Private _EventData As String
			Private _EventType As KeyboardFormEventType
			Public ReadOnly Property EventData As String
				Get
					Return _EventData
				End Get
			End Property
			Public ReadOnly Property EventType As KeyboardFormEventType
				Get
					Return _EventType
				End Get
			End Property
			Private Sub New(ByVal EventType As KeyboardFormEventType, ByVal EventData As String)
				Me._EventType = EventType
				Me._EventData = EventData
			End Sub
			''' <summary>
			''' A valid reply contains XEVT and splits on 0x1C into at least three fields. Field 1
			''' gives the event type by enum name or number. For Submit the typed text is the last
			''' field; for ButtonPressed the control id is field 2. E.g. XEVT FS 2 FS 9 gives
			''' ButtonPressed with "9".
			''' </summary>
			Public Shared Function Parse(ByVal EventData As Byte()) As KeyboardFormEvent
				If EventData Is Nothing Then Throw New ArgumentNullException()
				Dim Response = EventData.GetString()
				If Not Response.Contains("XEVT") Then Throw New Exception($"Unexpected device response ({Response})")
				Dim Components = Response.Split(ChrW(&H1C))
				If Components.Length < 3 Then Throw New Exception($"Unexpected device response ({Response})")
				Dim EventType As KeyboardFormEventType
				[Enum].TryParse(Components(1), EventType)
				Dim EventDataParsed As String = ""
				Select Case EventType
					Case KeyboardFormEventType.Submit : EventDataParsed = Components.Last()
					Case KeyboardFormEventType.ButtonPressed : EventDataParsed = Components(2)
					Case Else : Throw New Exception($"Unexpected event type ({Components(1)})")
				End Select
				Return New KeyboardFormEvent(EventType, EventDataParsed)
			End Function
			Public Enum KeyboardFormEventType
				Unknown = -1
				[Submit] = 0
				ButtonPressed = 2
			End Enum
		End Class
	End Class
	Private Class EngageSignatureCapturer
		''' <summary>
		''' Only PNG is accepted; the constructor rejects any other format before the device is used
		''' and names the supported ones in the message.
		''' </summary>
		Private SupportedSignatureFormats As SignatureRequest.SignatureFormat() = {SignatureRequest.SignatureFormat.PNG}
		Private Device As Device_XPI_Engage_TouchScreen
		Sub New(ByVal Device As Device_XPI_Engage_TouchScreen, ByVal SignatureFormat As SignatureRequest.SignatureFormat)
			If SignatureFormat.NotIn(Me.SupportedSignatureFormats) Then Throw New Exception($"Signature format '{SignatureFormat}' not supported. Supported signature formats: {String.Join(", ", Me.SupportedSignatureFormats.Select(Function(x) $"'{x}'"))}")
			Me.Device = Device
		End Sub
		Function CaptureSignature() As Byte()
			' Tries counts attempts. Each busy reply sends 72 and restarts from Retry with an
			' empty buffer. Capture therefore gets at most three attempts, and a third busy reply
			' is rethrown.
			Dim Tries = 1
			Retry:
			Dim SignatureBuffer As New List(Of Byte)
			Dim ContinueListening As Boolean = False
			Do
				' The second field is 0 on the first request and 1 after a MorePackets reply, e.g.
				' S22 FS 0 followed by S22 FS 1.
				Dim RequestPacket = (New String() {"S22", If(ContinueListening, "1", "0")}).ToJoin(ChrW(&H1C)).GetBytes()
				Dim RawResponse = Me.Device.GetData(RequestPacket)
				Try
					Dim Response = SignatureCaptureResponse.Parse(RawResponse)
					Select Case Response.ResponseCode
						Case SignatureCaptureResponseCode.Success : ContinueListening = False
						Case SignatureCaptureResponseCode.NotSupported : Throw New Exception("Terminal does not support signature capture")
						Case SignatureCaptureResponseCode.Timeout : Throw New Exception("Terminal timed out")
						Case SignatureCaptureResponseCode.Cancel : Throw New Exception("Signature capture was cancelled")
						Case SignatureCaptureResponseCode.MorePackets : ContinueListening = True
						Case SignatureCaptureResponseCode.Unknown : Throw New Exception($"Unknown response code '{Response.RawResponseCode}' (NK)")
						Case Else : Throw New Exception($"Unknown response code '{Response.RawResponseCode}' (NH)")
					End Select
					' Each packet's data, including that of the final Success packet, is appended
					' in arrival order.
					SignatureBuffer.AddRange(Response.ResponseData)
				Catch ex As DeviceBusyException
					If Tries < 3 Then
						Me.Device.Send("72".GetBytes())
						Tries += 1
						GoTo Retry
					End If
					Throw
				End Try
			Loop While ContinueListening
			Return SignatureBuffer.ToArray()
		End Function
		''' <summary>
		''' Every branch throws, so no String is ever returned; E99 becomes DeviceBusyException,
		''' which CaptureSignature retries.
		''' </summary>
		Private Shared Function Handle99Response(ByVal ErrorType As String) As String
			Select Case ErrorType
				Case "E97" : Throw New Exception("Device Battery Low (E97)")
				Case "E98" : Throw New Exception("Invalid Command (E98)")
				Case "E99" : Throw New DeviceBusyException("Device Busy (E99). Please try again.")
				Case Else : Throw New Exception($"Invalid 99 Packet ErrorType: ({ErrorType})")
			End Select
		End Function
		Public Class SignatureCaptureResponse
			Public RawResponseCode As Int32
			Public ResponseCode As SignatureCaptureResponseCode = SignatureCaptureResponseCode.Unknown
			Public ResponseData As Byte()
			Private Sub New()
			End Sub
			Public Shared Function Parse(ByVal ResponseData As Byte()) As SignatureCaptureResponse
				Dim SignatureCaptureResponse As New SignatureCaptureResponse
				' A reply starting with 99 carries a three-character error type after that prefix
				' and always ends in an exception from Handle99Response.
				If ResponseData.GetString().StartsWith("99") Then
					Handle99Response(ResponseData.GetString().Substring(2, 3))
				Else
					If ResponseData.Count < 5 Then Throw New Exception("S22 Response is too short.")
					If Not ResponseData.GetString().StartsWith("S22") Then Throw New Exception($"Received response from a different command. Expected: 'S22'. Received: '{ResponseData.GetString().Substring(0, 3)}")
				End If
				' The two bytes after the S22 prefix are the code, converted to Int32; e.g. S2204
				' gives 4, MorePackets. A code outside the enum leaves ResponseCode at Unknown.
				SignatureCaptureResponse.RawResponseCode = ResponseData.Skip(3).Take(2).ToArray().GetString()
				If [Enum].IsDefined(GetType(SignatureCaptureResponseCode), SignatureCaptureResponse.RawResponseCode) Then SignatureCaptureResponse.ResponseCode = CType(SignatureCaptureResponse.RawResponseCode, SignatureCaptureResponseCode)
				' The payload is everything after the five-byte header.
				SignatureCaptureResponse.ResponseData = ResponseData.Skip(5).ToArray()
				Return SignatureCaptureResponse
			End Function
		End Class
		''' <summary>
		''' Members count up from Success = 0, so reply codes 00 to 04 map to them in declaration
		''' order.
		''' </summary>
		Public Enum SignatureCaptureResponseCode
			Unknown = -1
			Success
			NotSupported
			Timeout
			Cancel
			MorePackets
		End Enum
	End Class
End Class
End Namespace
