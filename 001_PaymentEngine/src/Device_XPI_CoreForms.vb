Option Compare Text

Namespace PaymentEngine
''' <summary>
''' What the Mx and Engage models share: form agent prompts and screens, the signature, file
''' downloads and the OS and firmware updates.
''' </summary>
Partial Class Device_XPI_Core

#Region "Forms"
    ''' <summary>
    ''' Waits for the next form event (XEVT) the device sends; anything else that arrives is passed
    ''' over.
    ''' </summary>
    Protected Friend Function ReadFormEvent() As String
        Do
            Dim text = GetData(New Byte() {}).ToChrW
            If text.StartsWith("XEVT") Then Return text
            Logger.Log($"Not a form event: {text}")
        Loop
    End Function

    ''' <summary>
    ''' Shows the named form (LongMessage or Confirmation) with message in control 1 and the button
    ''' captions, when given, in controls 3 and 4. The screen is cleared before the form loads so no
    ''' earlier content shows under the message.
    ''' </summary>
    Protected Friend Function ShowMessageForm(formName As String, message As String, ParamArray buttonTexts As String()) As FormAgentClient
        Dim FormAgent As New FormAgentClient(Me)
        FormAgent.ClearScreen()
        FormAgent.InitForm(formName, True)
        FormAgent.SetPropertyValue(1, FormAgentClient.FormAgentPropertyName.Caption, FormAgentClient.FormAgentPropertyType.String, message)
        For button = 0 To buttonTexts.Length - 1
            FormAgent.SetPropertyValue(3 + button, FormAgentClient.FormAgentPropertyName.Caption, FormAgentClient.FormAgentPropertyType.String, buttonTexts(button))
        Next
        FormAgent.ShowForm(FormAgentClient.PresentationMode.Normal)
        Return FormAgent
    End Function

    ''' <summary>
    ''' Shows an entry form (loaded by initForm), waits for the customer to finish and returns the
    ''' entry field's text (control 2).
    ''' </summary>
    Protected Friend Function PromptFormEntry(initForm As Action(Of FormAgentClient), workerBee As BackgroundWorker) As String
        Dim FormAgent As New FormAgentClient(Me)
        FormAgent.ClearScreen()
        initForm(FormAgent)
        FormAgent.ShowForm()
        ReadFormEvent()
        workerBee.Verify
        Return FormAgent.GetPropertyValue(2, FormAgentClient.FormAgentPropertyName.Input_String, FormAgentClient.FormAgentPropertyType.String)
    End Function

    Protected Friend Function Prompt_Entry() As String
        Return PromptFormEntry(Sub(f) f.InitForm("PromptEntry"), Nothing)
    End Function

    Protected Friend Function Prompt_ForEmail(WorkerBee As BackgroundWorker) As String
        Return PromptFormEntry(Sub(f) f.InitForm("PromptEmail"), WorkerBee)
    End Function

    Protected Friend Function Prompt_ForPhone(WorkerBee As BackgroundWorker) As String
        Return PromptFormEntry(Sub(f) f.InitForm("PromptPhone"), WorkerBee)
    End Function

    Protected Friend Function Prompt_ForZip(WorkerBee As BackgroundWorker) As String
        Return PromptFormEntry(Sub(f) f.InitForm("PromptZip"), WorkerBee)
    End Function

    ''' <summary>
    ''' S13: two message lines, then up to four options. Returns the option chosen (replies 10 to
    ''' 13), "Cancel", or "Error" when the prompt timed out or failed, as the Engage prompter does;
    ''' it never throws.
    ''' </summary>
    Protected Friend Function Prompt_Base(PromptType As String, Options As IEnumerable(Of String), Optional MessageLine1 As String = "", Optional MessageLine2 As String = "") As String
        Logger.Log($"Prompt: {PromptType}")
        Dim optionList = Options.ToArray
        Try
            Dim code = GetReply($"S13{MessageLine1}{xControlCodes.FS}{MessageLine2}{xControlCodes.FS}{optionList.ToJoin(xControlCodes.FS)}".ToBytes_UTF8, Settings.Device_Timeout).ToChrW
            Select Case code
                Case "10", "11", "12", "13" : Return optionList(CInt(code) - 10)
                Case "03" : Return "Cancel"
                Case Else : Throw New Exception($"Command: S13, Error Code: {code}")
            End Select
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Sets the text area to the whole screen, less the bottom quarter where a form's buttons sit
    ''' when leaveRoomForButtons.
    ''' </summary>
    Protected Friend Sub DeviceSize(options As FormAgentClient.DisplayTextOptions, leaveRoomForButtons As Boolean)
        Dim size = GetDeviceScreenSize(Settings.Device_Name).Split("x"c)
        options.Width = CInt(size(0))
        options.Height = CInt(size(1)) * If(leaveRoomForButtons, 3, 4) \ 4
    End Sub

    ''' <summary>
    ''' Lists the request's items (quantity, description, price) and the total in a scrolling text
    ''' area. A list past the text's 1024 bytes is cut, and the total still ends it.
    ''' </summary>
    Protected Friend Sub ShowItems_Mx(Request As xTransaction.Request)
        Dim lines = xTransaction.GetLineItems(Request).Select(Function(x) $"{x.Quantity:0.##} {x.Description} {x.Quantity * x.UnitPrice:C}").ToList
        Dim total = $"Total {Request.xAmount:C}"
        Dim options As New FormAgentClient.DisplayTextOptions With {.OptionFlags = FormAgentClient.DisplayTextOptionFlags.Visible Or FormAgentClient.DisplayTextOptionFlags.ShowVerticalScrollbar Or FormAgentClient.DisplayTextOptionFlags.StripLeadingBlanks Or FormAgentClient.DisplayTextOptionFlags.WrapText}
        DeviceSize(options, False)
        Dim FormAgent As New FormAgentClient(Me)
        FormAgent.ClearScreen()
        FormAgent.DisplayText(String.Join(vbLf, lines.ToJoin(vbLf).xLeftBytes(1023 - Text.Encoding.UTF8.GetByteCount(total)), total).TrimStart(ControlChars.Lf), options)
        FormAgent.EnableForm()
    End Sub

    ''' <summary>
    ''' The screen (XSCR), as hex.
    ''' </summary>
    Protected Friend Function GetScreenshot_Mx() As String
        Dim reply = GetReply("XSCR".ToBytes_UTF8, Settings.Device_Timeout)
        Return reply.Skip("XSCR".Length + 1).ToArray.ToHex.RemoveHexWhitespace
    End Function
#End Region

#Region "Signature"
    ''' <summary>
    ''' Reads the signature in S22 packets: "S22", FS, "0" for the first and "1" for each next one
    ''' while the device answers 04 (more packets); 00 ends it. The packets' data, joined.
    ''' </summary>
    Private Function CaptureSignature() As Byte()
        Dim signature As New List(Of Byte)
        Dim morePackets As Boolean = False
        Do
            Dim reply = GetReply($"S22{xControlCodes.FS}{If(morePackets, "1", "0")}".ToBytes_UTF8, Settings.Device_Timeout)
            Dim status = reply.Skip(3).Take(2).ToArray.ToChrW
            If Not reply.ToChrW.StartsWith("S22") OrElse status.NotIn("00", "04") Then Throw New Exception($"Command: S22, Error Code: {status}")
            signature.AddRange(reply.Skip(5))
            morePackets = (status = "04")
        Loop While morePackets
        Return signature.ToArray
    End Function

    ''' <summary>
    ''' The signature image (PNG, the only format the device gives), in Base64.
    ''' </summary>
    Protected Friend Function Signature_Mx(WorkerBee As BackgroundWorker, Message As String, SignatureFormat As SignatureRequest.SignatureFormat) As String
        If SignatureFormat <> SignatureRequest.SignatureFormat.PNG Then Throw New Exception($"Signature format '{SignatureFormat}' not supported")
        WorkerBee.Verify
        Return CaptureSignature().ToBase64String
    End Function

    ''' <summary>
    ''' The signature the device gives, as hex.
    ''' </summary>
    Protected Friend Function GetSignatureData_Mx() As String
        Return CaptureSignature().ToHex.RemoveHexWhitespace
    End Function
#End Region

#Region "Downloads and updates"
    ''' <summary>
    ''' Puts a file on the device. With useD50 it goes in D50 blocks of 1024 bytes, each carrying
    ''' the file's SHA-1 when withChecksum is set; otherwise in one XDLD command (name, FS, data).
    ''' </summary>
    Protected Friend Sub MxDld(data As Byte(), name As String, useD50 As Boolean, timeout As Integer, withChecksum As Boolean)
        If Not useD50 Then
            SimpleCommand("XDLD", (name & xControlCodes.FS).ToBytes_UTF8.Concat(data).ToArray, "1", timeout)
            Exit Sub
        End If
        Dim checksum = If(withChecksum, System.Security.Cryptography.SHA1.Create.ComputeHash(data).ToHex.RemoveHexWhitespace, "")
        Dim blockNumber = 0
        Do
            Dim block = data.Skip(blockNumber * 1024).Take(1024).ToArray
            Run(XPI_D.D50_UploadINICommand(blockNumber, name, data.Length, block.Length, block, checksum), timeout)
            blockNumber += 1
        Loop While blockNumber * 1024 < data.Length
    End Sub

    ''' <summary>
    ''' A firmware or OS file from the firmware server.
    ''' </summary>
    Protected Friend Shared Function DownloadFirmware(fileName As String) As Byte()

        ' The file name fills the {0} slot of the firmware path.
        Dim firmwareUrl = F(xGateway.Url(xGateway.eHost.PaymentEngineFirmware_Verifone, "pe/fw/verifone/{0}"), fileName)
        Dim response = xWeb.DownloadData(firmwareUrl, "", 60000, "", "", "", False)

        ' An empty download counts as a missing file, so callers never receive a zero-length
        ' image.
        If response.Length = 0 Then Throw New IO.FileNotFoundException("Download Failed: File Not Found")

        Return response

    End Function

    ''' <summary>
    ''' An Mx800 whose OS (S95) is one of the old ones; an Mx900 likewise, or one whose contactless
    ''' kernel is not the current one on a contactless model. S95 gives the first nine characters
    ''' of the OS version, so an old version is matched by its start.
    ''' </summary>
    Protected Friend Function OsUpdateAvailable_Core() As Boolean
        Dim s95 = GetS95(PinPad(Settings))
        Dim deviceType = GetDeviceType(Settings.Internal)
        Dim osVersion = s95.OSVersion.Trim
        Dim isOld = Function(versions As String()) osVersion <> "" AndAlso versions.Any(Function(version) version.StartsWith(osVersion))
        If deviceType = XPI_D.EnumXpi.XPI_Mx800 Then Return isOld(Mx800_OldOSVersions)
        Return isOld(Mx900_OldOSVersions) OrElse (XPI_D.IsContactless(deviceType) AndAlso s95.CTLSFirmwareVersion <> Mx900_CurrentCtlsVersion)
    End Function

    ''' <summary>
    ''' Puts the current OS of the model on the device.
    ''' </summary>
    Protected Friend Sub UpdateOS_Core()
        Dim osVersion = If(GetDeviceType(Settings.Internal) = XPI_D.EnumXpi.XPI_Mx800, Mx800_CurrentOSVersion, Mx900_CurrentOSVersion)
        MxDld(DownloadFirmware(osVersion), osVersion, False, Settings.Device_Timeout, False)
    End Sub

    Protected Friend Function FirmwareUpdateAvailable_Core() As Boolean
        Return XPI_D.IsContactless(GetDeviceType(Settings.Internal)) AndAlso ContactlessFirmwareUpdateAvailable()
    End Function

    ''' <summary>
    ''' Puts the current contactless firmware on the device and records it there (ctls_fw).
    ''' </summary>
    Protected Friend Sub UpdateFirmware_Core()
        MxDld(DownloadFirmware(MyCurrentCtlsFwVersion), MyCurrentCtlsFwVersion, False, Settings.Device_Timeout, False)
        MxSetVar("ctls_fw", MyCurrentCtlsFwVersion)
    End Sub
#End Region

End Class
End Namespace
