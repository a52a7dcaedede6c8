Option Compare Text

Imports PaymentEngine.Device_XPI_Core
Imports ralroRex

Namespace PaymentEngine
''' <summary>
''' Builds tip choices from settings.TipPromptOption and asks the customer on the pin pad. On an
''' M400 with exactly six choices it uses a touch-screen button form instead.
''' </summary>
Public Class DeviceTipMultiOption
    Implements IDeviceTipPromptMultiOption

    Private ReadOnly settings As modPaymentEngine.PaymentEngineSettings
    Private ReadOnly device As IDevice

    Public Sub New(settings As modPaymentEngine.PaymentEngineSettings, device As IDevice)
        Me.settings = settings
        Me.device = device
    End Sub

    ''' <summary>
    ''' Prompt for tips of multiple options
    ''' </summary>
    Public Function PromptForTipMultiOption(amount As Decimal) As Decimal Implements IDeviceTipPromptMultiOption.PromptForTipMultiOption
        Try
            Logger.Log("Enter", "PromptForTipMultiOption")

            Dim tipIndex As Integer
            Dim AlignedDisplaing As String() = Nothing
            Dim tipResponse As String = ""

            Dim fResp As Boolean = True
            ' Options may be separated by commas or semicolons. Empty entries, such as those left
            ' by a trailing delimiter, are dropped below.
            Dim [Option] As String() = settings.TipPromptOption.Split(","c, ";"c)

            ' "c" becomes Custom, "0" becomes No Tip, and entries with "$" show as currency.
            ' Anything else is a percent, e.g. "15" with amount 40 shows "15% = $6.00" in a
            ' US-dollar culture.
            AlignedDisplaing = [Option].
                Where(Function(x) x.IsNotNullOrEmpty).
                Select(Function(x)
                           If x.Equals("c", StringComparison.OrdinalIgnoreCase) Then
                               Return "Custom"
                           ElseIf x.Equals("0") Then
                               Return "No Tip"
                           ElseIf x.Contains("$"c) Then
                               Return String.Format("{0:c}", solvodexCore.NzDec(x.Replace("$", ""), 0D))
                           Else
                               Return String.Format("{0}% = {1:c}", solvodexCore.Nz(x.Replace("%", ""), ""), amount * solvodexCore.NzDec(x.Replace("%", ""), 0D) / 100D)
                           End If
                       End Function).ToArray()

            ' Any other option count or device model uses the S13 list prompt.
            If AlignedDisplaing.Length = 6 AndAlso device.Settings.Device_Name.Equals("Verifone_M400.4", StringComparison.OrdinalIgnoreCase) Then
                Dim xpiDevice = TryCast(device, Device_XPI_Engage_TouchScreen)
                Dim prompter As New EnhancedTipPrompter(settings, xpiDevice, "Add a tip?", amount, AlignedDisplaing)
                tipResponse = prompter.Prompt()
            Else
                Do While fResp
                    ' 01 and 02 throw, and 03 (cancel) means no tip. Codes 10 to 13 select an
                    ' option, and any other response is checked as text below.
                    tipResponse = modDevice.PinPad(settings).GetData(S13(AlignedDisplaing, "Choose Tip", "Amount"), 0, Nothing)
                    Select Case tipResponse
                        Case "01" : Throw New InvalidValueException("Unsuccessful(error)")
                        Case "02" : Throw New TimeoutException("Time out")
                        Case "03" : tipResponse = "0" ' Cancel button hit (should pass "0" whichever represents cancel.
                        Case "10", "11", "12", "13"
                            ' "12".Substring(1) is "2", which picks the third display option.
                            tipIndex = solvodexCore.NzInt(tipResponse.Substring(1), 0) 'tip option chosen
                            tipResponse = AlignedDisplaing(tipIndex)
                    End Select
                    ' Custom uses the Mx prompt when the device is Device_XPI_Mx, otherwise the
                    ' S23 tip entry.
                    If tipResponse.Equals("Custom", StringComparison.OrdinalIgnoreCase) Then
                        Dim xpiMxDevice As Device_XPI_Mx = TryCast(device, Device_XPI_Mx)
                        If xpiMxDevice IsNot Nothing Then
                            tipResponse = xpiMxDevice.PromptForTip(amount).ToString
                        Else
                            tipResponse = solvodexCore.Nz(DeviceTipMultiOption.PromptForTipEnhanced(settings, amount, "", "", "", ""), "")
                        End If
                        ' "-1" is Skip, so the option list is shown again rather than returning a
                        ' negative tip.
                        If tipResponse = "-1" Then
                            Continue Do
                        End If
                        fResp = False
                    ElseIf {"Cancel", "No Tip", "0"}.Any(Function(x) x.Equals(tipResponse, StringComparison.OrdinalIgnoreCase)) Then
                        tipResponse = "0"
                    ElseIf tipResponse.Contains("% =") Then
                        ' Keeps the amount after "=", e.g. "15% = $6.00" gives "$6.00".
                        tipResponse = tipResponse.Substring(tipResponse.IndexOf("=") + 1).Trim
                    End If
                    fResp = False
                Loop
            End If

            Return solvodexCore.NzDec(tipResponse, 0D)

        Catch ex As Exception
            ' Errors are logged and the returned exception is thrown, so callers still see the
            ' failure.
            Throw Logger.LogException_LogOnly(ex, "PromptForTipMultiOption")
        Finally
            Logger.Log("Exit", "PromptForTipMultiOption")
        End Try

    End Function


    ''' <summary>
    ''' Prompt for tip on pin pad
    ''' </summary>
    Public Shared Function PromptForTipEnhanced(settings As modPaymentEngine.PaymentEngineSettings, amount As Decimal, accountNumber As String, Optional presetDollarAmount As String = "", Optional presetPercentAmount As String = "", Optional transactionId As String = "") As Decimal
        Dim tipAmount As Decimal
        Try
            Logger.Log("Enter", "PromptForTipEnhanced")
            tipAmount = 0D
            'Returns a list of delimited items. 
            'The first item is the Prompt Response with the following codes:
            '00 = Successful, 01 = Unsuccessful,  02 = Timeout, 03 = Cancel, 04 = Skip
            Dim promptValues = modDevice.PinPad(settings).GetData(S23(amount, PromptIndexArray.TipEntry, accountNumber, transactionId, presetDollarAmount, presetPercentAmount), 0, Nothing).Split(FS_c)
            ' The status code is the two characters after the first three. A shorter first field
            ' throws here.
            Select Case promptValues.First.Substring(3, 2)
                Case "00" ' Successful 
                    ' Field 8 holds cents, e.g. "1250" gives 12.50.
                    tipAmount = solvodexCore.NzDec(promptValues(8), 0D) / 100D ' TipAmount is always returned in number of pennies, convert into dollars with 2 decimal places
                    Logger.Log("Tip Amount: " & tipAmount, "PromptForTipEnhanced")
                    Return tipAmount
                Case "01" : Throw New solvodexException("Unsuccessful", "")
                Case "02" : Throw New TimeoutException("Timed out")
                Case "03"
                    Logger.Log("CANCEL key was pressed", "PromptForTipEnhanced")
                    Return 0D
                ' Callers treat -1 as a request to show their option list again.
                Case "04" : Return -1D ' Skip
                Case "50" : Throw New InvalidValueException("Invalid Tip Setup") ' This return value indicates that tip entry is possible data entry is not enabled on the Prior Amount field of the device.
                ' Unknown codes give no tip instead of an error.
                Case Else
                    Return 0D
            End Select

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "PromptForTipEnhanced")
        Finally
            Logger.Log("Exit", "PromptForTipEnhanced")
        End Try

    End Function

    ''' <summary>
    ''' Two message lines, then each option, all FS-separated. Aggregate throws on an empty option
    ''' list.
    ''' </summary>
    Private Shared Function S13(options As IEnumerable(Of String), Optional messageLine1 As String = "", Optional messageLine2 As String = "") As String
        'Data is sent and received from vxPI in binary form. Although actual characters are displayed in 
        'these examples, their AscII code is used as value. Any delimiter character has been coded within 
        'square brackets to distinguish them as codes and not actual characters. 
        'S13{Line1 Data }[FS]{Line2 Data}[FS]{Option1}[FS]…{OptionN}
        Return $"S13{messageLine1}{FS_c}{messageLine2}{FS_c}{options.Aggregate(Function(x, y) x & FS_c & y)}"
    End Function


    'Returns a list of delimited items. 
    'The first item is the Prompt Response, the second is the ID Typed, and the third is the ID Number that was entered.
    'Prompt Response for  indicates Successful, 01 - Unsuccessful, 02 - Timeout, 03 - Cancel
    'S23{Data Bits}[FS]
    '{Data Bits}[FS] = Device transaction ID
    '  {Type of Prompt Bits}[FS] =
    '  00 = No data prompt
    '  01 = Enter ID Type & ID Number for transaction
    '  02 = Enter ID Type & ID Number for transaction, validate ID Type with PLU ID
    '  03 = Not Used
    '  04 = Enter 4-digits of Customer Card for transaction, validate 4-digits with Customer Card
    '  10 = Tip Entry
    '  {ACCOUNT}[FS]
    '  {!1*10000*}[FS] (this is to prompt for a tip of 1 cent thru 10000 dollars
    '  {FS]
    '  {FS]
    Private Shared Function S23(amount As Decimal, promptOption As PromptIndexArray, accountNumber As String, Optional transactionId As String = "1", Optional tipPresetDollarAmount As String = "", Optional tipPresetPercentageAmount As String = "") As String
        Dim option_ = "0"
        Dim tipData = $"1*{tipPresetDollarAmount}*{tipPresetPercentageAmount}"
        ' Presets are sent only when both dollar and percent are given. If either is missing,
        ' tipData is "0".
        If solvodexExtensions.IsNullOrEmpty(tipPresetDollarAmount) OrElse solvodexExtensions.IsNullOrEmpty(tipPresetPercentageAmount) Then
            tipData = "0"
        End If
        ' The amount is interpolated with the current culture's number format.
        Return $"S23{option_}{FS_c}{transactionId}{FS_c}0{Convert.ToInt16(promptOption).ToString}{FS_c}{amount}{FS_c}{accountNumber}{FS_c}{tipData}{FS_c}0{FS_c}1{FS_c}0"
    End Function


    ''' <summary>
    ''' Drives the six-button EnhancedTip form. Each option fills a pair of caption cells, and taps
    ''' arrive as XEVT events carrying button numbers 1 to 6.
    ''' </summary>
    Private Class EnhancedTipPrompter

        Private Const HeaderFieldId As Integer = 10
        Private Const AmountFieldId As Integer = 20
        Private Const EnhancedTipFormName As String = "EnhancedTip"
        Private Const SetPropValueCmd As String = "XSPV"

        Private Device As Device_XPI_Engage_TouchScreen
        Private Settings As modPaymentEngine.PaymentEngineSettings

        Private HeaderValue As String
        Private Amount As Decimal
        Private TipOptions As String()

        Public Sub New(settings As modPaymentEngine.PaymentEngineSettings, device As Device_XPI_Engage_TouchScreen, header As String, amount As Decimal, tipDisplayOptions As String())
            Me.Settings = settings
            Me.Device = device
            Me.HeaderValue = header
            Me.Amount = amount
            Me.TipOptions = tipDisplayOptions
        End Sub


        Public Function Prompt() As String
            Dim tipResponse As String
            Try
                Logger.Log("Enter", "Prompt")

                Dim fResp As Boolean = True
                tipResponse = ""

                ShowForm(EnhancedTipFormName)


                Do While fResp
                    ' Responses other than XEVT are ignored, and the loop waits again.
                    Dim response = modDevice.PinPad(Settings).GetData("", 15000, Nothing).Split(FS_c) ' 15 sec timeout
                    ' Button N maps to the Nth raw non-empty entry ("c", "0", "$5", "15"), not to
                    ' its display text.
                    Dim tipOptionsPopup = solvodexCore.Nz(Settings.TipPromptOption, "").Split(","c, ";"c).Where(Function(x) x.IsNotNullOrEmpty)

                    Select Case response(0)
                        Case "XEVT"
                            Select Case response(2)
                                Case "1", "2", "3", "4", "5", "6"
                                    tipResponse = tipOptionsPopup(CInt(response(2)) - 1)
                                Case Else
                                    Throw New InvalidValueException("Invalid Tip value")
                            End Select


                            ' Either raw form of custom opens the S23 tip entry.
                            If {"c", "custom"}.Any(Function(x) x.Equals(tipResponse, StringComparison.OrdinalIgnoreCase)) Then
                                'Execute the preset amount command.
                                tipResponse = solvodexCore.Nz(DeviceTipMultiOption.PromptForTipEnhanced(Settings, Amount, "", "", "", ""), "")
                                ' This string comparison is case-insensitive under Option Compare
                                ' Text.
                                If tipResponse = "-1" Then
                                    'If Skip button pressed, show the tip form again
                                    ShowForm(EnhancedTipFormName)
                                    Continue Do
                                End If
                            ElseIf tipResponse.Equals("0") Then
                                tipResponse = "0"
                            Else
                                'Tip was selected
                                If tipResponse.Trim.Contains("$"c) Then
                                    tipResponse = tipResponse.Replace("$", "")
                                Else
                                    ' A raw "15" with Amount 40 gives "6"; the tip is rounded to the cent its
                                    ' button shows, so 15% of 40.05 is 6.01.
                                    tipResponse = Math.Round(Amount * solvodexCore.NzDec(tipResponse.Replace("%", ""), 0D) / 100D, 2, MidpointRounding.AwayFromZero).ToString
                                End If
                            End If
                            fResp = False
                    End Select

                Loop
                Return tipResponse
            Catch ex As Exception
                Logger.LogException(ex, "Prompt")
                ' Rethrows with the original stack after logging.
                Throw
            Finally
                Logger.Log("Exit", "Prompt")
            End Try

        End Function

        Private Sub ShowForm()
            Device.MxCommand("XSFM", "")
        End Sub

        ''' <summary>
        ''' Form init and all captions go in one XBATCH, then XSFM displays the form.
        ''' </summary>
        Private Sub ShowForm(formName As String)
            Dim strCommand As New System.Text.StringBuilder("")
            strCommand.Append($"{InitForm(formName)}")
            strCommand.Append(SetFormProperties)
            Device.MxSend("XBATCH", strCommand.ToString)
            ShowForm()
        End Sub

        Private Function InitForm(formName As String) As String
            InitForm = $"XIFM{FS_c}{formName}"
        End Function

        ''' <summary>
        ''' The header goes in cell 10 and the amount in cell 20. Option i fills cells i1 and i2,
        ''' e.g. 11 and 12 for the first button.
        ''' </summary>
        Private Function SetFormProperties() As String
            Try
                Logger.Log("Enter", "SetFormProperties")
                Dim strCommand As New System.Text.StringBuilder("")
                strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{HeaderFieldId}{FS_c}CAPTION{FS_c}STRING{FS_c}{HeaderValue}")
                strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{AmountFieldId}{FS_c}CAPTION{FS_c}STRING{FS_c}{Amount.ToString("C")}")
                Dim buttonCounter = 0
                Dim buttons As Integer() = {11, 12, 21, 22, 31, 32, 41, 42, 51, 52, 61, 62}

                ' Needs six TipOptions. Fewer throw, and the catch below returns "", so the batch
                ' carries only the form init.
                For i = 0 To 5
                    ' "15% = $6.00" splits into "15% " for the top cell and " $6.00" for the
                    ' bottom.
                    Dim buttonLines = TipOptions(i).Split("="c)
                    If buttonLines.Length > 1 Then
                        ' Percent option has 15% = XX.XX
                        strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{buttons(buttonCounter)}{FS_c}CAPTION{FS_c}STRING{FS_c}{buttonLines(0)}")
                        buttonCounter += 1
                        strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{buttons(buttonCounter)}{FS_c}CAPTION{FS_c}STRING{FS_c}{buttonLines(1)}")
                    Else
                        ' Dollar or custom option displays only one value. The other blank.
                        strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{buttons(buttonCounter)}{FS_c}CAPTION{FS_c}STRING{FS_c} ")
                        buttonCounter += 1
                        strCommand.Append($"{RS_c}{SetPropValueCmd}{FS_c}{buttons(buttonCounter)}{FS_c}CAPTION{FS_c}STRING{FS_c}{buttonLines(0)}")
                    End If
                    ' After the last option the counter reaches 12, one past the final cell.
                    buttonCounter += 1
                Next
                Return strCommand.ToString
            Catch ex As Exception
                Logger.LogException(ex, "SetFormProperties")
            Finally
                Logger.Log("Exit", "SetFormProperties")
            End Try

            Return ""
        End Function


    End Class
End Class
End Namespace
