' Prompts the device for a tip on the stored amount using one of two prompts. The multi-option
' prompt runs only when the TipPromptOption setting is present, passes validation and the device
' implements the multi-option interface; otherwise the single prompt runs. Validation sorts each
' part of the setting into numbers or text and applies count and format rules, and any broken rule
' makes the check return False.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports ralroRex
Imports DeviceGroup = PaymentEngine.modPaymentEngine.DeviceGroup
Imports PaymentEngineProvider = PaymentEngine.modPaymentEngine.PaymentEngineProvider
Imports xEnum = ralroRex.solvodexEnum
Imports xCT = ralroRex.solvodexConstants
Imports xLogger = ralroRex.modLogger

Namespace PaymentEngine
Friend Class TipPromptRequest
    Inherits BaseRequest

    Public amount As Decimal


    Private Shared TipOptionError As String = $"Invalid Tip Prompt Option.{vbNewLine}Maximum four values separated by comma.{vbNewLine}For M400 maximum six values are allowed. {vbNewLine}Sample: 10,20,0,C {vbNewLine}C = Custom Input{vbNewLine}0 = No Tip{vbNewLine} Include '$' symbol to allow preset dollar tip amount Number. Sample:10,$5,15,0,c,$7 {vbNewLine} must be a positive integer"

    Public Sub New(setSettings As PaymentEngineSettings, amount As Decimal)
        MyBase.New(setSettings, False)
        Me.amount = amount

    End Sub

    Private Sub WorkerBee_DoWork(sender As Object, e As DoWorkEventArgs) Handles WorkerBee.DoWork
        Try
            xLogger.Log("Enter")
            Dim PromptTip As IDevice_TipPrompt
            ' AndAlso keeps the order: validation runs only for a non-empty setting, and the
            ' device type is tested only after validation passes.
            If solvodexExtensions.IsNotNullOrEmpty(MySettings.TipPromptOption) AndAlso IsValidTipPromptOptionValue() AndAlso TypeOf MyDevice Is IDeviceTipPromptMultiOption Then
                Dim Tipper = TryCast(MyDevice, IDeviceTipPromptMultiOption)
                e.Result = ralroRex.solvodexCore.Nz(Tipper.PromptForTipMultiOption(amount), "")

                If CType(sender, BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                End If
            Else
                ' The single prompt's reply is a Decimal clamped at zero, while the multi-option
                ' path passes its reply through Nz, so the result type depends on the path taken.
                PromptTip = TryCast(MyDevice, IDevice_TipPrompt)
                If PromptTip Is Nothing Then Throw New Exception_Info("Device not supported")
                ' Skip (-1) on the single prompt is no tip.
                e.Result = Math.Max(0D, PromptTip.PromptForTip(amount))

            End If

        Catch ex As Exception
            xLogger.LogException_LogOnly(ex, NameOf(WorkerBee_DoWork))
        Finally
            xLogger.Log("Exit")
        End Try

    End Sub

    Private Function IsValidNumber(value As String) As Boolean

        Try
            xLogger.Log("Enter")
            ' A part may carry one $ or one % but not both; "$5%" or "$$5" throws, which is
            ' rethrown here after logging and makes the whole setting invalid.
            Dim countOfLeadingDollarValues = value.Count(Function(x) x.Equals("$"c))
            Dim countOfTrailingPrecentValues = value.Count(Function(x) x.Equals("%"c))
            If ((countOfLeadingDollarValues > 0) AndAlso (countOfTrailingPrecentValues > 0)) OrElse ((countOfLeadingDollarValues > 1) OrElse (countOfTrailingPrecentValues > 1)) Then
                Throw New InvalidValueException(TipOptionError)
            ElseIf IsNumeric(value.Replace("$", "").Replace("%", "").Trim()) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            xLogger.LogException(ex)
            Throw
        Finally
            xLogger.Log("Exit")
        End Try

    End Function


    Private Function IsValidTipPromptOptionValue() As Boolean
        Dim textList As List(Of String)
        Dim numberList As List(Of String)
        Try
            xLogger.Log("Enter")
            If solvodexExtensions.IsNotNullOrEmpty(MySettings.TipPromptOption) Then
                ' Splits on comma or semicolon and drops empty parts, so "10,,20" gives two
                ' entries; parts keep surrounding spaces, which the pattern check later rejects.
                Dim parts = solvodexCore.Nz(MySettings.TipPromptOption, "").Split(","c, ";"c).Where(Function(x) solvodexExtensions.IsNotNullOrEmpty(x))
                textList = New List(Of String)
                numberList = New List(Of String)
                For Each item In parts
                    If IsValidNumber(item) Then
                        numberList.Add(item)
                    Else
                        textList.Add(item)
                    End If
                Next
                ValidateTipOptionValues(textList, numberList)
                Return True
            End If
            Return False
        Catch ex As Exception
            xLogger.LogException_LogOnly(ex)
            Return False
        Finally
            xLogger.Log("Exit")
        End Try

    End Function

    Private Sub ValidateTipOptionValues(texts As List(Of String), numbers As List(Of String))
        Dim regex = New Regex("^[$|%]?[0-9]+[$|%]?$", RegexOptions.Compiled, solvodexCore.DefaultRegexMatchTimeoutTimeSpan)
        Dim defaultOptionsCount = 4
        ' The option limit is 4, or 6 for the one device name matched case-insensitively.
        Dim limitOptionCount = If(MySettings.Device_Name.Equals("Verifone_M400.4", StringComparison.OrdinalIgnoreCase), 6, defaultOptionsCount)
        ' Worked case: "10,20,0,C" gives numbers 10, 20 and 0 and text C, four entries, so it
        ' passes under the default limit.
        If texts.Count > 1 Then
            Throw New InvalidValueException(TipOptionError)
        ElseIf texts.Count > 0 AndAlso Not texts.Exists(Function(x) x.Equals("C", StringComparison.OrdinalIgnoreCase)) Then
            Throw New InvalidValueException(TipOptionError)
        ElseIf numbers.Distinct.Count <> numbers.Count Then
            Throw New InvalidValueException(TipOptionError)
        ElseIf numbers.Exists(Function(x) Not regex.IsMatch(x)) Then
            Throw New InvalidValueException(TipOptionError)
        ElseIf (numbers.Count + texts.Count) > limitOptionCount Then
            Throw New InvalidValueException(TipOptionError)
        End If

    End Sub
End Class

End Namespace
