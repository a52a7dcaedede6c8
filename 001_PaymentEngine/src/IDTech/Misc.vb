' Connects to an IDTech reader and turns what it reports into engine data. Connect gets a comm
' link from GetIdtechComm, trying USB first, then the COM port, then a serial adapter.
' GetDeviceName and GetSerialNumber query the reader through ExecuteWithRetry, and
' ValidateReturnCode turns a return code that is not allowed into an IDTechException.
' ProcessCardData merges a transaction's TLV groups into one dictionary keyed by hex tag name,
' using ParseContactlessData and MapFF8105Tag to unwrap contactless containers, and asks the
' reader for tags that are still missing. Option Compare Text makes the Select Case on device
' names case-insensitive, but String.Contains and Replace stay ordinal.
Option Compare Text

Imports IDTechSDK
Imports ralroRex
Imports PaymentEngine.modPaymentEngine

Namespace PaymentEngine.IDTech
    Friend Module Misc

        ''' <summary>
        ''' Turns a failed link (GetIdtechComm returning Nothing) into a DeviceException; other
        ''' errors, such as an unknown device name, are logged and rethrown unchanged. The comm
        ''' object is not kept.
        ''' </summary>
        Public Sub Connect(settings As PaymentEngineSettings)
            Try
                Logger.Log("Enter", MethodName_Caller)

                If GetIdtechComm(settings) Is Nothing Then
                    Throw New DeviceException("Device Connection Failed.")
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the SDK comm link for the reader named in settings, or Nothing when every route
        ''' fails; an unsupported Device_Name throws NotImplementedException.
        ''' </summary>
        Friend Function GetIdtechComm(settings As PaymentEngineSettings) As IDTechComm
            Try
                Logger.Log("Enter", MethodName_Caller)
                Dim deviceType As IDT_DEVICE_Types
                ' The match ignores case, so "idtech_vp6800.12" also selects the VP6300 device
                ' type, as the VP6825 and VP3350 names do.
                Select Case settings.Device_Name

                    Case "IDTech_VP6300.12", "IDTech_VP6800.12", "IDTech_VP3350.12", "IDTech_VP6825.12"
                        deviceType = IDT_DEVICE_Types.IDT_Device_VP6300
                    Case "IDTech_VP3300.12"
                        deviceType = IDT_DEVICE_Types.IDT_Device_VP3300
                    Case Else
                        Throw New NotImplementedException()
                End Select


                Logger.Log($"DeviceType: {deviceType}", MethodName_Caller)

                ' On the Android and iOS POS platforms only USB is tried, without starting USB
                ' monitoring, and whatever getComm gives is returned, Nothing included.
                If CurrentRuntimePlatform.In(RuntimePlatform.AndroidPOS, RuntimePlatform.iOSPOS) Then
                    Return Profile.getComm(deviceType, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB, "")
                End If

                'ONLY WINDOWS PROCEDURE HAS COM PORT
                Dim comPort As Integer
                ' Only the digits are kept, so "COM3" gives 3; a value with no digits fails
                ' TryParse and leaves 0, which skips both serial routes.
                Integer.TryParse(settings.Device_COM_Port.RemoveNonNumerics, comPort)

                Logger.Log($"ComPort: {comPort}", MethodName_Caller)

                'TRY USB FIRST. STOP IF SUCCESSFUL.
                IDT_Device.startUSBMonitoring()
                ' When USB succeeds, monitoring is left running; Core.CloseConnection stops it.
                ' When USB fails, it is stopped before the serial routes.
                Dim comm = Profile.getComm(deviceType, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_USB, "")
                Logger.Log($"UsbComm Connected: {comm IsNot Nothing}", MethodName_Caller)

                If comm IsNot Nothing Then
                    Return comm
                End If
                IDT_Device.stopUSBMonitoring()

                ' Both serial routes need a port above zero, and the adapter is tried only when
                ' useSerialPort reports false.
                If comPort > 0 Then
                    'TRY SERIALPORT USING COMPORT IF NOT USB
                    Dim useSerialPort = IDT_Device.useSerialPort(deviceType, comPort, 0, "")
                    Logger.Log($"UseSerialPort COM{comPort}: {useSerialPort}", MethodName_Caller)

                    If useSerialPort Then
                        Return Profile.getComm(deviceType, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_SERIAL_COMPORT, "")
                    End If

                    'TRY SERIAL ADAPTER IF ALL ELSE FAIL
                    Dim useAdapter = IDT_Device.useSerialAdapter(deviceType, NzInt(settings.Device_COM_Baud, 0))
                    ' The adapter uses Device_COM_Baud, with NzInt's fallback of 0, and gets the
                    ' same serial COM port profile as the direct port.
                    Logger.Log($"UseSerialAdapter: {useAdapter}", MethodName_Caller)

                    If useAdapter Then
                        Return Profile.getComm(deviceType, DEVICE_INTERFACE_Types.DEVICE_INTERFACE_SERIAL_COMPORT, "")
                    End If

                End If

                Return Nothing 'connection failed
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' Maps the firmware version to a settings device name by prefix, ignoring case: "VP6825…"
        ''' gives "IDTech_VP6825.12", and an unknown prefix throws DeviceException.
        ''' Core.Validate_Identifier compares the result with Settings.Device_Name.
        ''' </summary>
        Friend Function GetDeviceName() As String

            Try
                Dim fwVersion As String = ""
                Logger.Log("Enter", MethodName_Caller)

                ExecuteWithRetry(3, 1000, Sub() ValidateReturnCode(IDT_NEO2.SharedController.device_getFirmwareVersion(fwVersion)))
                Logger.Log($"Firmware Version: {fwVersion}", MethodName_Caller)

                Select Case True
                    Case fwVersion.StartsWith("VP3300", StringComparison.OrdinalIgnoreCase)
                        Return "IDTech_VP3300.12"
                    Case fwVersion.StartsWith("VP6300", StringComparison.OrdinalIgnoreCase)
                        Return "IDTech_VP6300.12"
                    Case fwVersion.StartsWith("VP6800", StringComparison.OrdinalIgnoreCase)
                        Return "IDTech_VP6800.12"
                    Case fwVersion.StartsWith("VP3350", StringComparison.OrdinalIgnoreCase)
                        Return "IDTech_VP3350.12"
                    Case fwVersion.StartsWith("VP6825", StringComparison.OrdinalIgnoreCase)
                        Return "IDTech_VP6825.12"
                    Case Else
                        'Additional device types can be mapped here if required 
                        Throw New DeviceException($"Unrecognized Device: {fwVersion}")
                End Select
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' Reads the serial number with the same retry and return-code check. On failure it throws
        ''' what LogException_LogOnly returns, and it logs no Exit.
        ''' </summary>
        Friend Function GetSerialNumber() As String
            Try
                Dim sn As String = ""
                Logger.Log("Enter", MethodName_Caller)
                ExecuteWithRetry(3, 1000, Sub() ValidateReturnCode(IDT_NEO2.SharedController.config_getSerialNumber(sn)))
                Return sn
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' Returns returnCode when it is allowed and throws IDTechException otherwise. By default
        ''' the message is "&lt;caller&gt; Failed". Passing extras such as {X} makes a return of X
        ''' come back to the caller instead of throwing.
        ''' </summary>
        Friend Function ValidateReturnCode(returnCode As RETURN_CODE,
                                           Optional exceptionMessage As String = "",
                                           Optional additionalAllowedReturnCodes As RETURN_CODE() = Nothing) As RETURN_CODE
            ' New RETURN_CODE(0) {} holds one element, the enum's default zero value. New
            ' RETURN_CODE(-1) {} is empty and is used when no extras are given.
            Dim allowedReturnCodes As RETURN_CODE() = Enumerable.Union(New RETURN_CODE(0) {}, If(
                                                                           additionalAllowedReturnCodes, New RETURN_CODE(
                                                                               -1) {})).ToArray()
            If Not returnCode.NotIn(allowedReturnCodes) Then Return returnCode
            Logger.Log($"{MethodName_Caller} - Return Code: {returnCode:F}")
            If exceptionMessage = "" Then
                exceptionMessage = $"{MethodName_Caller} Failed"
            End If
            Throw New IDTechException(exceptionMessage, returnCode)
        End Function

        ''' <summary>
        ''' Values come back as hex strings keyed by tag name; ParseContactlessData feeds them back
        ''' through StringToByteArray.
        ''' </summary>
        Private Function TlvToDictionary(tlv() As Byte) As Dictionary(Of String, String)
            Return Common.processTLVUnencrypted(tlv, False)
        End Function

        ''' <summary>
        ''' Order matters because Add throws on a duplicate key. Any exception, including the
        ''' general-error one below, is caught at the end and logged, and the caller gets Nothing. Masked tags
        ''' get a "_" suffix so they don't collide with clear tags of the same name.
        ''' </summary>
        Friend Function ProcessCardData(card As IDTTransactionData) As Dictionary(Of String, String)
            Try
                Dim emvData As New Dictionary(Of String, String)

                ' The clearing record, when present, replaces the empty dictionary and becomes the
                ' base that later groups are added to.
                If card.emv_clearingRecord IsNot Nothing Then
                    emvData = TlvToDictionary(card.emv_clearingRecord)
                End If

                If card.emv_unencryptedTags?.Length > 0 Then
                    For Each entry In TlvToDictionary(card.emv_unencryptedTags)
                        ' A container is unwrapped before it is added itself, so its inner tags
                        ' sit beside it under their own keys.
                        ParseContactlessData(emvData, entry)
                        emvData.Add(entry.Key, entry.Value)
                    Next
                End If

                If card.emv_encryptedTags?.Length > 0 Then
                    For Each entry In TlvToDictionary(card.emv_encryptedTags)
                        emvData.Add(entry.Key, entry.Value)
                    Next
                End If

                If card.emv_maskedTags?.Length > 0 Then
                    For Each entry In TlvToDictionary(card.emv_maskedTags)
                        ' Masked tags take a "_" suffix, so 57 becomes "57_"; Core reads "57_" to
                        ' tell an encrypted track 57 from a clear one.
                        emvData.Add(entry.Key & "_", entry.Value)
                    Next
                End If

                ' 9F41 is requested only when no group supplied it, and a fetched value fills a
                ' missing key without overwriting one.
                If String.IsNullOrEmpty(emvData.TryGetValue("9F41")) Then
                    Dim card2 As New IDTTransactionData(Nothing)
                    Dim DesiredTagList As String() = {"9F41"}
                    ExecuteWithRetry(3, 1000, Sub() IDT_NEO2.SharedController.emv_retrieveTransactionResult(Common.getByteArray(String.Join("", DesiredTagList)), card2))

                    If card2.emv_unencryptedTags?.Length > 0 Then
                        For Each entry In TlvToDictionary(card2.emv_unencryptedTags)
                            If Not emvData.ContainsKey(entry.Key) Then
                                emvData.Add(entry.Key, entry.Value)
                            End If
                        Next
                    End If
                End If

                ' On a go-online result, this tag list is fetched the same way and again fills
                ' only missing keys.
                If card.emv_resultCode = EMV_RESULT_CODE.EMV_RESULT_CODE_GO_ONLINE Then
                    Dim card2 As New IDTTransactionData(Nothing)
                    Dim DesiredTagList As String() = {
                        "5F24", "5F30", "9F07", "9F09", "9F41", "9A", "DFED0A", "9F40", "9F34", "9F35",
                        "9C", "9F06", "82", "9F39", "9F21", "9F6E", "DFEE25", "4F", "84", "95",
                        "5F2A", "9F1A", "9F1E", "9F26", "9F27", "9F33", "9F36", "9F37", "9F10"
                    }
                    ExecuteWithRetry(3, 1000, Sub() IDT_NEO2.SharedController.emv_retrieveTransactionResult(Common.getByteArray(String.Join("", DesiredTagList)), card2))

                    If card2?.emv_unencryptedTags?.Length > 0 Then
                        For Each entry In TlvToDictionary(card2.emv_unencryptedTags)
                            If Not emvData.ContainsKey(entry.Key) Then
                                emvData.Add(entry.Key, entry.Value)
                            End If
                        Next
                    End If
                End If

                ' Both fallback codes set the mark; Core reads it as xTagIDTechFallback and sets
                ' POS entry mode 80.
                If card.emv_resultCode.In(EMV_RESULT_CODE.EMV_RESULT_CODE_MAGSTRIPE_FALLBACK_ERROR, EMV_RESULT_CODE.EMV_RESULT_CODE_MAGSTRIPE_FALLBACK_SUCCESS) Then emvData.Add("IDTechFallback", "1")
                ' This throws after the follow-up fetches. The Catch returns Nothing, which Core
                ' reports as "Card Data Could Not Be Read".
                If card.emv_resultCode = EMV_RESULT_CODE.EMV_RESULT_CODE_GENERAL_ERROR Then Throw New InvalidValueException("Invalid EMV Result Code")


                ' Both values must be non-empty. Core joins them into xDUKPT, PIN block first,
                ' then KSN.
                If card.pin_KSN.IsNotNullOrEmpty AndAlso card.pin_pinblock.IsNotNullOrEmpty Then
                    emvData.Add("99", card.pin_pinblock)
                    emvData.Add("DFEE51", card.pin_KSN)
                End If

                Return emvData
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unwraps the contactless containers FF8105 and FF8106 into emvData, adding only keys not
        ''' already present; other tags pass through untouched.
        ''' </summary>
        Private Sub ParseContactlessData(emvData As Dictionary(Of String, String), pair As KeyValuePair(Of String, String))
            Select Case pair.Key
                Case "FF8105"
                    Dim ff8105 = pair.Value
                    ' Tags are renamed in the hex text before parsing, so the parse yields the
                    ' names used below.
                    ff8105 = MapFF8105Tag(ff8105)

                    For Each entry In TlvToDictionary(StringToByteArray(ff8105))
                        If Not emvData.ContainsKey(entry.Key) Then
                            emvData.Add(entry.Key, entry.Value)
                        End If
                    Next

                    ' The renamed 57A1 and 5AA1 move to the masked keys "57_" and "5A_". If either
                    ' key already exists, Add throws and ProcessCardData returns Nothing.
                    If emvData.ContainsKey("DFEF6B") Then
                        emvData.Add("57_", emvData.Item("DFEF6B"))
                        emvData.Remove("DFEF6B")
                    End If

                    If emvData.ContainsKey("DFEF6A") Then
                        emvData.Add("5A_", emvData.Item("DFEF6A"))
                        emvData.Remove("DFEF6A")
                    End If

                    'add back values
                    If emvData.ContainsKey("FFEE01") Then
                        'Attach the BINA and VERSION BACK TO EMV DATA (FROM FF8105)
                        For Each entry In TlvToDictionary(StringToByteArray(emvData.Item("FFEE01")))
                            If Not emvData.ContainsKey(entry.Key) Then
                                emvData.Add(entry.Key, entry.Value)
                            End If
                        Next
                        ' The container is dropped once its inner tags are copied.
                        emvData.Remove("FFEE01")
                    End If

                Case "FF8106"

                    Dim emvProblemTag As Byte() = StringToByteArray(pair.Value)
                    For Each entry In TlvToDictionary(emvProblemTag)
                        If Not emvData.ContainsKey(entry.Key) Then
                            emvData.Add(entry.Key, entry.Value)
                        End If

                    Next

            End Select

        End Sub

        ''' <summary>
        ''' Renames 5AA1→DFEF6A, 5AC1→5A, 57A1→DFEF6B, 9F6BC1→9F6B and 57C1→57 anywhere in the text.
        ''' Contains and Replace are ordinal, so only lower-case text matches.
        ''' </summary>
        Private Function MapFF8105Tag(ByVal tagFF8105 As String) As String
            If tagFF8105.Contains("5aa1".ToLower) Then
                tagFF8105 = tagFF8105.Replace("5aa1".ToLower, "DFEF6A")
            End If
            If tagFF8105.Contains("5ac1".ToLower) Then
                tagFF8105 = tagFF8105.Replace("5ac1".ToLower, "5A")
            End If
            If tagFF8105.Contains("57a1".ToLower) Then
                tagFF8105 = tagFF8105.Replace("57a1".ToLower, "DFEF6B")
            End If
            If tagFF8105.Contains("9f6bc1".ToLower) Then
                tagFF8105 = tagFF8105.Replace("9f6bc1".ToLower, "9F6B")
            End If
            If tagFF8105.Contains("57c1".ToLower) Then
                tagFF8105 = tagFF8105.Replace("57c1".ToLower, "57")
            End If
            Return tagFF8105
        End Function
    End Module
End Namespace
