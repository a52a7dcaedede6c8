' Drives an XPI payment terminal. The whole file compiles only when MxU is defined. It sends text
' commands through the inherited GetData/Send and parses the replies for version checks, firmware
' and OS downloads, long-message forms and customer prompts. Numeric entry is built as an S12
' command by NumericInputPrompter and option selection as an S13 command by OptionPrompter. Both
' are configured through nested builders that must be given this device before Build. Option
' Compare Text makes every = and <> string comparison here case-insensitive, including the version
' checks and the response-code tests.
Option Compare Text

#If MxU Then

Imports PaymentEngine.xTransaction.Request
Imports ralroRex
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions
Imports ralroRex.xWeb
Imports ralroRex.xGateway
Imports ralroRex.modLogger

Namespace PaymentEngine

    Partial Class Device_XPI_Engage
        Inherits Device_XPI_EMV
        Implements IDevice_Download
        Implements IDevice_UpdateOS
        Implements IDevice_PhonePrompt
        Implements IDevice_ShowItems
        Implements IDevice_ZipPrompt
        Implements IDevice_Prompt
        Implements IDevice_PromptEntry
        Implements IDevice_Screenshot
        Implements IDevice_ShowLongMessage
        Implements IDevice_ShowLongMessageWithConfirmation
        Implements IDevice_UpdateFirmware
        Implements IDeviceTipPromptMultiOption

        ''' <summary>
        ''' Target versions. The same constant is the value the device report is checked against and
        ''' the name passed to DownloadFirmware and Download, so changing one string changes both
        ''' the check and the update.
        ''' </summary>
        Private Shared LatestADKVersion As String = "ADK 4.7.8.1"
        Private Shared LatestXpiVersion As String = "20.04.00.00-354"

        Public Sub New()
            MyBase.New(False)
        End Sub

#Region " Methods: IDevice_PhonePrompt "

        ''' <summary>
        ''' Overridable form setup that PromptForPhone passes as a delegate to PromptFormEntry, so a
        ''' subclass can swap the form without changing the prompt flow.
        ''' </summary>
        Protected Overridable Sub InitializePromptForPhoneForm(FormAgent As FormAgentClient)

            FormAgent.InitForm("PromptPhone", True)

        End Sub

#End Region

#Region " Methods: IDevice_UpdateOS "

        ''' <summary>
        ''' Sends XVER and splits the reply on FS into key=value fields. A field with no '=' is
        ''' skipped, and a value containing a second '=' keeps only the text before it. A repeated
        ''' key makes Dictionary.Add throw, and the exception is logged and rethrown. The result
        ''' depends only on the ADK entry: a missing ADK becomes "" through Nz, so it also reports
        ''' an update as available.
        ''' </summary>
        Public Function OsUpdateAvailable() As Boolean Implements IDevice_UpdateOS.OsUpdateAvailable
            ' Call XVER.
            Try
                Logger.Log("Enter")
                Dim firmwareVersions = New Dictionary(Of String, String)
                For Each field As String In GetString(GetData(GetBytes("XVER"))).Split(xControlCodes.FS)
                    If field.Split("="c).Count > 1 Then
                        firmwareVersions.Add(field.Split("="c)(0), field.Split("="c)(1))
                    End If
                Next
                Dim OsVersion As String = Nz(TryGetValue(firmwareVersions, "OS"), "")
                Dim AdkVersion As String = Nz(TryGetValue(firmwareVersions, "ADK"), "")

                If AdkVersion <> LatestADKVersion Then Return True
                Return False
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Thin adapter from the IDevice_Download interface to the inherited MxDld. UpdateOS and
        ''' UpdateFirmware both load their images through it.
        ''' </summary>
        Public Sub Download(SourceData As Byte(), Name_CaseSensitive As String, Timeout As Integer) Implements IDevice_Download.Download

            MxDld(SourceData, Name_CaseSensitive, True, Timeout, False)

        End Sub

        Public Sub ShowItems(Request As xTransaction.Request) Implements IDevice_ShowItems.ShowItems

            ShowItems_Mx(Request)

        End Sub

        ''' <summary>
        ''' PromptType is not passed on. The message lines and up to four options go to
        ''' OptionPrompter. That class returns "Error" instead of throwing, so callers must check
        ''' the returned text.
        ''' </summary>
        Public Function Prompt(PromptType As String, Options As IEnumerable(Of String),
                               Optional MessageLine1 As String = "", Optional MessageLine2 As String = "") As String _
                               Implements IDevice_Prompt.Prompt

            Return New OptionPrompter.Builder() _
                .WithDevice(Me) _
                .WithMessage(MessageLine1, MessageLine2) _
                .WithOptions(Options.ToArray()) _
                .Build().Prompt()

        End Function

        Public Function GetScreenshot() As String Implements IDevice_Screenshot.GetScreenshot
            Return GetScreenshot_Mx()
        End Function

        Public Overridable Sub ShowLongMessage(Message As String) Implements IDevice_ShowLongMessage.ShowLongMessage

            ShowMessageForm("LongMessage", Message)

        End Sub

        ''' <summary>
        ''' Shows the Confirmation form and blocks on the next form event. Control id 3 maps to
        ''' Button1Text and 4 to Button2Text. Any other id is logged and returns "". The screen is
        ''' cleared before the id is mapped. If reading or parsing the event throws, ClearScreen is
        ''' never reached.
        ''' </summary>
        Public Overridable Function ShowLongMessageWithConfirmation(Message As String, Button1Text As String, Button2Text As String) As String _
            Implements IDevice_ShowLongMessageWithConfirmation.ShowLongMessageWithConfirmation

            Dim FormAgent = ShowMessageForm("Confirmation", Message, Button1Text, Button2Text)

            Dim Response As Integer = GetLongMessageConfirmationResponse()

            FormAgent.ClearScreen()

            Select Case Response
                Case 3
                    Return Button1Text
                Case 4
                    Return Button2Text
                Case Else
                    Logger.Log(Response & "")
                    Return ""
            End Select

        End Function

#Region " Methods: Prompts "

        ''' <summary>
        ''' Entry goes through the shared PromptFormEntry helper, with the form chosen by
        ''' InitializePromptForPhoneForm.
        ''' </summary>
        Public Function PromptForPhone(WorkerBee As BackgroundWorker) As String Implements IDevice_PhonePrompt.PromptForPhone

            Return PromptFormEntry(AddressOf InitializePromptForPhoneForm, WorkerBee)

        End Function

        ''' <summary>
        ''' "Enter your zip" (S12), five to nine digits.
        ''' </summary>
        Public Function PromptForZip(WorkerBee As BackgroundWorker) As String Implements IDevice_ZipPrompt.PromptForZip

            ' Entry is limited to 5 to 9 digits. The language stays English (enum value 0) and the
            ' timeout stays at the builder default of 0 because neither is set here.
            Return New NumericInputPrompter.Builder() _
                .WithDevice(Me) _
                .WithLine1MessageId(NumericInputPrompter.Message.EnterYour) _
                .WithLine2MessageId(NumericInputPrompter.Message.YourZip) _
                .WithMinLength(5) _
                .WithMaxLength(9) _
                .Build().Prompt()

        End Function

        ''' <summary>
        ''' "Please enter ID number" (S12).
        ''' </summary>
        Public Function PromptEntry() As String Implements IDevice_PromptEntry.PromptEntry

            ' No length limits are set, so the builder defaults apply: MinLength 0 and MaxLength
            ' 49.
            Return New NumericInputPrompter.Builder() _
                .WithDevice(Me) _
                .WithLine1MessageId(NumericInputPrompter.Message.PleaseEnter) _
                .WithLine2MessageId(NumericInputPrompter.Message.IdNumber) _
                .Build().Prompt()

        End Function

        Public Function PromptForTipMultiOption(amount As Decimal) As Decimal Implements IDeviceTipPromptMultiOption.PromptForTipMultiOption

            ' A new DeviceTipMultiOption is built with the current settings and this device on
            ' every call. No state is kept between tip prompts.
            Return New DeviceTipMultiOption(MySettings, Me).PromptForTipMultiOption(amount)

        End Function

        ''' <summary>
        ''' The control id of the button the customer pressed (the next form event).
        ''' </summary>
        Protected Function GetLongMessageConfirmationResponse() As Integer

            ' Example: an event "XEVT<FS>x<FS>4<FS>data" yields 4, which
            ' ShowLongMessageWithConfirmation turns into Button2Text.
            Return FormAgentEventResponse.Parse(ReadFormEvent()).ControlId

        End Function

#End Region

#Region " Methods: Updates "

        Public Sub UpdateOS() Implements IDevice_UpdateOS.UpdateOS

            ' The ADK image is fetched by its version string and loaded under that same name. It
            ' uses the configured device timeout.
            Download(DownloadFirmware(LatestADKVersion), LatestADKVersion, MySettings.Device_Timeout)

        End Sub

        ''' <summary>
        ''' True while the XPI application (S95) is not the latest one.
        ''' </summary>
        Public Function FirmwareUpdateAvailable() As Boolean Implements IDevice_UpdateFirmware.FirmwareUpdateAvailable

            ' The <> test is case-insensitive under Option Compare Text. Any difference, including
            ' an empty version, counts as an update being available.
            Return XpiAppVersion() <> LatestXpiVersion

        End Function

        Public Sub UpdateFirmware() Implements IDevice_UpdateFirmware.UpdateFirmware

            Download(DownloadFirmware(LatestXpiVersion), LatestXpiVersion, MySettings.Device_Timeout)

        End Sub

#End Region

#Region "Supporting Classes"

        ''' <summary>
        ''' Immutable view of one FS-separated XEVT form event. Field 1 is read past and never
        ''' stored.
        ''' </summary>
        Private Class FormAgentEventResponse

            ' Comma Parsing: Description
            '             0: Command Type
            '             1: ???
            '             2: Control ID
            '             3: Control Data
            '             4: (optional) Additional Control Data

            Public ReadOnly CommandType As String
            Public ReadOnly ControlId As Integer
            Public ReadOnly ControlData As String
            Public ReadOnly AdditionalControlData As String

            Private Sub New(Response As String)

                Dim ResponseParts = Response.Split(xControlCodes.FS)

                ' At least four fields are required because ControlData is read from index 3. A
                ' fifth field is optional and only fills AdditionalControlData.
                If ResponseParts.Length < 4 Then Throw New Exception($"Invalid Response (Length): {ResponseParts.Length}")

                CommandType = ResponseParts(0)
                ' Under Option Compare Text, "xevt" would also pass this check.
                If CommandType <> "XEVT" Then Throw New Exception($"Invalid Response (Command): {CommandType}")

                ' Integer.Parse throws FormatException on a non-numeric id. That exception reaches
                ' the caller of Parse unchanged.
                ControlId = Integer.Parse(ResponseParts(2))
                ControlData = ResponseParts(3)

                If ResponseParts.Length > 4 Then AdditionalControlData = ResponseParts(4)

            End Sub

            Public Shared Function Parse(Response As String) As FormAgentEventResponse
                Return New FormAgentEventResponse(Response)
            End Function

        End Class

        ''' <summary>
        ''' Builds one S12 numeric-entry command, sends it, and turns the two-digit status in the
        ''' reply into either the entered text or an exception.
        ''' </summary>
        Private Class NumericInputPrompter

            Public Enum Language As Integer
                English = 0
                French = 1
                Spanish = 2
            End Enum

            Public Enum Message As Integer
                Empty = 0
                EnterYour = 3
                PleaseEnter = 5
                IdNumber = 10
                YourZip = 95
            End Enum

            Private ReadOnly PromptLanguage As Language
            Private ReadOnly Line1MessageId As Message
            Private ReadOnly Line2MessageId As Message
            ''' <summary>
            ''' InitialValue, MaskInput, RequireInput, DisplayIdleAfterExecution and ExitOnCorr have
            ''' no builder setters and are not copied in New. Every S12 therefore sends an empty
            ''' buffer, no masking, the skip key enabled, no idle screen, and Corr not treated as
            ''' escape.
            ''' </summary>
            Private ReadOnly MinLength As Integer = 0
            Private ReadOnly MaxLength As Integer = 0
            Private ReadOnly InitialValue As String = ""
            Private ReadOnly MaskInput As Boolean = False
            Private ReadOnly RequireInput As Boolean = False
            Private ReadOnly DisplayIdleAfterExecution As Boolean = False
            Private ReadOnly ExitOnCorr As Boolean = False
            ''' <summary>
            ''' This initializer is always overwritten in New with the builder's value, which
            ''' defaults to 0.
            ''' </summary>
            Private ReadOnly TimeoutInSeconds As Integer = 30

            Private ReadOnly Property Device As Device_XPI_Engage

            Private Sub New(Builder As Builder)

                ' Device is the only required setting. A builder without WithDevice fails here, at
                ' Build time.
                If Builder.Device Is Nothing Then Throw New Exception("Missing: Device")
                _Device = Builder.Device

                PromptLanguage = Builder.PromptLanguage
                Line1MessageId = Builder.Line1MessageId
                Line2MessageId = Builder.Line2MessageId
                MinLength = Builder.MinLength
                MaxLength = Builder.MaxLength
                TimeoutInSeconds = Builder.TimeoutInSeconds

            End Sub

            Public Function Prompt() As String

                Dim Command = BuildS12Command()

                ' Sends one request and returns after one reply. This prompter has no retry,
                ' unlike OptionPrompter.
                Dim Response = Device.GetData(GetBytes(Command))
                Return ParseInputFromDeviceResponse(Response)

            End Function

            ''' <summary>
            ''' Fields after the header are FS-separated in fixed order. Example for PromptForZip:
            ''' "S12", then language 0, then ids 3 and 95 padded to width 3, then min 5, max 9, an
            ''' empty buffer, 0, 1, 0, 0, the reserved 0 and the padded timeout.
            ''' </summary>
            Private Function BuildS12Command() As String

                Return "S12" &
                       CInt(PromptLanguage) & ' First Message Language
                       PadWithZeroesToLength(Line1MessageId, 3) & ' First Message Id
                       PadWithZeroesToLength(Line2MessageId, 3) & ' Second Message Id
                       xControlCodes.FS & ' Seperator
                       $"{MinLength}" & ' Minimum Number of allowed digits
                       xControlCodes.FS & ' Seperator
                       $"{MaxLength}" & ' Maximum Number of allowed digits
                       xControlCodes.FS & ' Seperator
                       $"{InitialValue}" & ' Buffer: Data inside the input buffer on entry (can remain empty)
                       xControlCodes.FS & ' Seperator
                       $"{If(MaskInput, 1, 0)}" & ' Whether to show entered dig9its or not. 0 means no, 1 means yes and display only last digit
                       xControlCodes.FS & ' Seperator
                       $"{If(RequireInput = False, 1, 0)}" & ' Inverse: Whether input is mandatory. 0 = mandatory, 1 = skip key enabled
                       xControlCodes.FS & ' Seperator
                       $"{If(DisplayIdleAfterExecution, 1, 0)}" & ' Whether to show the idle screen upon command completion. 0 means no, 1 means yes.
                       xControlCodes.FS & ' Seperator
                       $"{If(ExitOnCorr, 1, 0)}" & ' Whether to treat Corr like an escape key. 0 means no, 1 means yes.
                       xControlCodes.FS & ' Seperator
                       "0" & ' reserved; always set to 0
                       xControlCodes.FS & ' Seperator
                       PadWithZeroesToLength(TimeoutInSeconds, 2) ' timeout in seconds
            End Function

            ''' <summary>
            ''' Framing is stripped first when present, and the first two characters are the status.
            ''' Example: "0012345" returns "12345". A reply shorter than two characters falls to
            ''' Case Else.
            ''' </summary>
            Private Function ParseInputFromDeviceResponse(Response As Byte()) As String

                If IsSTX_ETX_LRC(Response) Then Response = RemoveSTX_ETX_LRC(Response)

                Select Case GetString(Response.Take(2))
                    Case "00"
                        Return GetString(Response.Skip(2))
                    Case "01"
                        Throw New Exception("Error retrieving input (01)")
                    Case "02"
                        Throw New Exception($"Timed Out ({TimeoutInSeconds})")
                    Case "03"
                        Throw New Exception("User cancelled")
                    Case "04"
                        Throw New Exception("User cancelled (CORR)")
                    Case Else
                        Throw New Exception($"Error retriving input ({GetString(Response.Take(2))})")
                End Select

            End Function

            ''' <summary>
            ''' Collects settings through chained With calls. Each setter checks its range at once
            ''' and writes the backing field of a ReadOnly auto-property.
            ''' </summary>
            Public Class Builder

                Public ReadOnly Property Device As Device_XPI_Engage
                Public ReadOnly Property PromptLanguage As Language
                Public ReadOnly Property Line1MessageId As Message
                Public ReadOnly Property Line2MessageId As Message
                Public ReadOnly Property MinLength As Integer = 0
                ''' <summary>
                ''' Default used when WithMaxLength is not called, as in PromptEntry.
                ''' </summary>
                Public ReadOnly Property MaxLength As Integer = 49
                Public ReadOnly Property TimeoutInSeconds As Integer = 0

                Public Function WithDevice(Device As Device_XPI_Engage) As Builder
                    _Device = Device
                    Return Me
                End Function

                Public Function WithPromptLanguage(PromptLanguage As Language) As Builder
                    _PromptLanguage = PromptLanguage
                    Return Me
                End Function

                Public Function WithLine1MessageId(MessageId As Message) As Builder
                    _Line1MessageId = MessageId
                    Return Me
                End Function

                Public Function WithLine2MessageId(MessageId As Message) As Builder
                    _Line2MessageId = MessageId
                    Return Me
                End Function

                Public Function WithMinLength(MinLength As Integer) As Builder
                    ' Only a negative value is rejected. No check compares MinLength against
                    ' MaxLength.
                    If MinLength < 0 Then Throw New Exception($"Invalid: {NameOf(MinLength)} cannot be less than 0. Received: ({MinLength})")
                    _MinLength = MinLength
                    Return Me
                End Function

                Public Function WithMaxLength(MaxLength As Integer) As Builder
                    ' The accepted range is 1 to 50 inclusive, since only values above 50 fail the
                    ' second test.
                    If MaxLength <= 0 Then Throw New Exception($"Invalid: {NameOf(MaxLength)} must be greater than 0. Received: ({MaxLength})")
                    If MaxLength > 50 Then Throw New Exception($"Invalid: {NameOf(MaxLength)} must be less than 50. Received: ({MaxLength})")
                    _MaxLength = MaxLength
                    Return Me
                End Function

                Public Function WithTimeoutInSeconds(TimeoutInSeconds As Integer) As Builder
                    ' Only the upper bound is checked. The value must stay at most 99 to fit the
                    ' two-digit timeout field built in BuildS12Command.
                    If TimeoutInSeconds > 99 Then Throw New Exception($"Invalid: {NameOf(TimeoutInSeconds)} cannot be greater than 99. Received: ({TimeoutInSeconds})")
                    _TimeoutInSeconds = TimeoutInSeconds
                    Return Me
                End Function

                Public Function Build() As NumericInputPrompter
                    Return New NumericInputPrompter(Me)
                End Function

            End Class

        End Class

        ''' <summary>
        ''' Shows up to four choices with an S13 command and maps the two-digit reply to the chosen
        ''' option text. A failure is returned as ErrorValue rather than thrown.
        ''' </summary>
        Private Class OptionPrompter

            ' Values: First Option - 4th Option, Escape/Cancel, Submit Key
            Private Const CancelValue As String = "Cancel"
            Private Const ErrorValue As String = "Error"
            ''' <summary>
            ''' Internal markers that HandleS13Response returns for a 99 reply and for the physical
            ''' submit key. ProcessPrompt turns them into exceptions before a result leaves the
            ''' class.
            ''' </summary>
            Private Const Error99Value As String = "Error99_2f01603b42be843b"
            Private Const PhysicalSubmitButtonValue As String = "PhysicalSubmitButton_2f01603b42be843b"

            ''' <summary>
            ''' Sent by ProcessPrompt after a 99 reply, before it throws.
            ''' </summary>
            Private Const RestartCommand As String = "72"

            Private Device As Device_XPI_Engage = Nothing
            Private MessageLine1 As String = ""
            Private MessageLine2 As String = ""
            Private Options As IEnumerable(Of String)

            Private Sub New(Builder As Builder)

                If Builder.Device Is Nothing Then Throw New Exception("Missing: Device")
                Device = Builder.Device
                MessageLine1 = Builder.MessageLine1
                MessageLine2 = Builder.MessageLine2
                Options = Builder.Options

            End Sub

            ''' <summary>
            ''' ProcessPrompt is handed to ExecuteWithRetry with a filter that accepts every
            ''' exception, plus the arguments 3 and 250. If an exception still escapes, it is logged
            ''' and "Error" is returned.
            ''' </summary>
            Public Function Prompt() As String

                Try

                    Return ExecuteWithRetry(Of String)(AddressOf ProcessPrompt, Function(ex) True, 3, 250)

                Catch ex As Exception

                    Logger.LogException_LogOnly(ex)
                    Return ErrorValue

                End Try

            End Function

            ''' <summary>
            ''' Results that need another attempt are raised as exceptions so the retry wrapper in
            ''' Prompt sees them. A 99 reply also sends RestartCommand first.
            ''' </summary>
            Private Function ProcessPrompt() As String

                Dim Command = BuildS13Command()

                Dim Response = Device.GetData(GetBytes(Command))
                Dim Result = HandleS13Response(Response)

                If Result = PhysicalSubmitButtonValue Then
                    Throw New Exception(ErrorValue)
                ElseIf Result = Error99Value Then
                    Device.Send(GetBytes(RestartCommand))
                    Throw New Exception(ErrorValue)
                End If

                Return Result

            End Function

            Private Function BuildS13Command() As String

                ' Sample Command:
                '   "S13" &
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Message_1" &        ' Desc:   Message Line 1
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Message_2" &        ' Desc:   Message Line 2
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Option 1" &         ' Desc:   First selectable option
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Option 2" &         ' Desc:   Second selectable option
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Option 3" &         ' Desc:   Third selectable option
                '   Chr(Keys.FS) &       ' Desc:   Field Separator
                '   "Option 4"           ' Desc:   Fourth selectable option

                Dim StringBuilder As New Text.StringBuilder("S13")
                ' No separator is written between "S13" and MessageLine1. Example: lines "Pay" and
                ' "" with options A and B give "S13Pay<FS><FS>A<FS>B".
                StringBuilder.Append($"{MessageLine1}{xControlCodes.FS}{MessageLine2}")
                For Each Option_ In Options
                    StringBuilder.Append($"{xControlCodes.FS}{Option_}")
                Next

                Return StringBuilder.ToString()

            End Function

            Private Function HandleS13Response(Response As Byte()) As String

                If IsSTX_ETX_LRC(Response) Then Response = RemoveSTX_ETX_LRC(Response)

                ' A reply starting with "99" is a device error report. Its code is taken with xMid
                ' and logged by Handle99Response. Any other reply must be a two-digit selection.
                If GetString(Response).xLeft(2) = "99" Then
                    Dim ErrorType = GetString(Response).xMid(2, 3)
                    Return Handle99Response(ErrorType)
                Else
                    Dim SelectedOption As String = GetSelectedOption(GetString(Response))
                    Return SelectedOption
                End If

            End Function

            ''' <summary>
            ''' Every branch only logs, and every error type returns the same Error99Value. The code
            ''' chooses only the logged exception type and message.
            ''' </summary>
            Private Shared Function Handle99Response(ErrorType As String) As String

                Select Case ErrorType
                    Case "E97" ' Low Power
                        Logger.LogException(New Exception("Device Battery Low (E97)"))
                    Case "E98" ' Invalid Request
                        Logger.LogException(New Exception("Invalid Command (E98)"))
                    Case "E99" ' Busy
                        Logger.LogException(New DeviceBusyException("Device Busy (E99). Please try again."))
                    Case Else ' Unknown
                        Logger.LogException(New Exception($"Invalid 99 Packet ErrorType: ({ErrorType})"))
                End Select

                Return Error99Value
            End Function

            ''' <summary>
            ''' The reply must be exactly two characters that parse as an integer. "00" is the
            ''' physical submit key and "03" is cancel. "10" to "13" index the options from zero, so
            ''' "12" returns the third option. An index past the supplied options makes ElementAt
            ''' throw.
            ''' </summary>
            Private Function GetSelectedOption(Response As String) As String

                Dim SelectedOption = 0
                If Response.Length <> 2 OrElse Not Integer.TryParse(Response, SelectedOption) Then Throw New Exception($"Unexpected response: {Response}")

                Select Case SelectedOption
                    Case 0
                        Return PhysicalSubmitButtonValue
                    Case 3
                        Return CancelValue
                    Case 10 To 13
                        Return Options.ElementAt(SelectedOption - 10)
                    Case Else
                        Throw New Exception($"Unexpected option selected: {SelectedOption}")
                End Select

            End Function

            Public Class Builder

                Public ReadOnly Property Device As Device_XPI_Engage

                Public ReadOnly Property MessageLine1 As String = ""
                Public ReadOnly Property MessageLine2 As String = ""
                ''' <summary>
                ''' Appended to by WithOptions rather than replaced.
                ''' </summary>
                Public ReadOnly Property Options As New List(Of String)

                Public Function WithDevice(Device As Device_XPI_Engage) As Builder
                    _Device = Device
                    Return Me
                End Function

                Public Function WithMessage(Optional Line1 As String = "",
                                            Optional Line2 As String = "") As Builder
                    _MessageLine1 = Nz(Line1, "")
                    _MessageLine2 = Nz(Line2, "")
                    Return Me
                End Function

                ''' <summary>
                ''' More than four entries throw. Entries that fail the IsNullOrWhiteSpace check are
                ''' skipped. If any were skipped, the count comparison throws, so a blank option is
                ''' refused rather than silently dropped.
                ''' </summary>
                Public Function WithOptions(ParamArray Options As String()) As Builder

                    ' Check Option Count
                    If Options.Length > 4 Then Throw New Exception($"Up to 4 options can be set. Exceeded maximum number of options ({Options.Length}).")

                    ' Check Option Values
                    For Each EachOption In Options.Where(Function(x) Not x.IsNullOrWhiteSpace())
                        _Options.Add(EachOption)
                    Next
                    If _Options.Count <> Options.Count Then Throw New Exception("Cannot add option of empty string")

                    Return Me
                End Function

                ''' <summary>
                ''' Fails inside the constructor if WithDevice was never called.
                ''' </summary>
                Public Function Build() As OptionPrompter
                    Return New OptionPrompter(Me)
                End Function

            End Class

        End Class

#End Region

#End Region

    End Class

End Namespace

#End If
