Option Compare Text

Imports System.Collections.Concurrent
Imports ralroRex

Namespace PaymentEngine
Module modDevice
    ''' <summary>
    ''' Cache of device connections, keyed by COM port and IP address joined with no separator, for
    ''' example "COM3" &amp; "" gives "COM3". ConcurrentDictionary lets several callers read and add
    ''' at the same time.
    ''' </summary>
    Private MyPinPad As New System.Collections.Concurrent.ConcurrentDictionary(Of String, IComm)
    ''' <summary>
    ''' Returns Nothing when nothing is cached for this port and address. The caller then creates
    ''' the IComm and registers it with TryAddOrUpdatePinPad.
    ''' </summary>
    Friend Function PinPad(ByVal Settings As PaymentEngineSettings) As IComm
        If Settings.IExternalComm IsNot Nothing Then
            'If you are hitting this case, IExternalComm was set via the PaymentEngineSettings object.
            'Given that the supposed purpose of IExternalComm(Settings) is to return a specific IComm
            '  to be used by PaymentEngine, We do not want to cache this value (We cannot lifetime manage it),
            '  so we simply return it here.
            Logger.Log("External Comm: Resolved custom PinPad from PaymentEngineSettings", )
            Return Settings.IExternalComm
        End If
        Dim ret As IComm = Nothing
        If MyPinPad.TryGetValue(Settings.Device_COM_Port & Settings.Device_IP_Address, ret) = False Then
            Logger.Log("New",)
        Else
            ' A cached instance is shared, so every hit points it at the latest caller's Settings.
            ret.ICommSettings = Settings
        End If
        Return ret
    End Function
    Friend Sub TryAddOrUpdatePinPad(ByVal Settings As PaymentEngineSettings, ByVal PinPad As IComm)
        If Settings.IExternalComm IsNot Nothing Then
            Logger.Log("External Comm: Skip (Custom PinPad from PaymentEngineSettings doesn't need to be cached)", )
            Exit Sub
        End If
        ' TryAdd keeps an existing entry for the key. In that case the new PinPad is not stored
        ' and only the log records it.
        If MyPinPad.TryAdd(Settings.Device_COM_Port & Settings.Device_IP_Address, PinPad) = False Then
            Logger.Log("Add failed",)
        End If
    End Sub

    Friend Sub UpdateDeviceOs(ByVal Settings As PaymentEngineSettings)
        Dim MyDeviceObject As New DeviceRequest
        MyDeviceObject.UpdateOs(Settings)
    End Sub

    ''' <summary>
    ''' Sets Settings.Merchant_Key on the caller's object as a side effect. Returns the device
    ''' response, except for ResolveSerialNumberToIp, which returns an IP address.
    ''' </summary>
    Friend Function GetDeviceData(ByVal RequestType As EnumRequestTypes, ByVal xKey As String, ByVal Settings As PaymentEngineSettings, ByVal Force_Validate_Identifier As Boolean, Optional ByVal Amount As Decimal = 0, Optional ByVal dataForPin As (PAN As String, IsEncrypted As Boolean)? = Nothing, Optional Message As String = "", Optional Request As xTransaction.Request = Nothing, Optional MessageLine2 As String = "") As String
        Try
            Logger.Log("Enter",)
            Settings.Merchant_Key = xKey
            Dim MyDevice As New DeviceRequest
            Logger.Log(RequestType.ToString,)
            Select Case RequestType
                Case EnumRequestTypes.Swipe
                    MyDevice.Swipe(Settings, Amount)
                Case EnumRequestTypes.Pin
                    ' Pin needs the PAN, so a missing tuple fails before the device is contacted.
                    If dataForPin Is Nothing Then
                        Throw New ArgumentNullException(NameOf(dataForPin))
                    End If
                    MyDevice.Pin(Settings, Amount, dataForPin?.PAN, Force_Validate_Identifier, Request?.xCommand, NzBool(dataForPin?.IsEncrypted, False))
                Case EnumRequestTypes.Signature
                    Dim SignatureFormat As SignatureRequest.SignatureFormat
                    ' PNG is used when there is no request or the format text is blank.
                    If Request Is Nothing OrElse Request.SignatureFormat.IsNullOrWhiteSpace Then
                        SignatureFormat = SignatureRequest.SignatureFormat.PNG
                    Else
                        SignatureFormat = xEnum.ConvertFrom(Of SignatureRequest.SignatureFormat)(Request.SignatureFormat)
                    End If

                    MyDevice.Signature(Settings, Message, Force_Validate_Identifier, SignatureFormat)
                Case EnumRequestTypes.Transaction
                    MyDevice.Transaction(Settings, Request, False)
                    Logger.Log("Response:" & MyDevice.response,)
                Case EnumRequestTypes.Email
                    MyDevice.Email(Settings, Force_Validate_Identifier)
                Case EnumRequestTypes.Phone
                    MyDevice.Phone(Settings, Force_Validate_Identifier)
                Case EnumRequestTypes.Zip
                    MyDevice.Zip(Settings)
                Case EnumRequestTypes.UpdateOS
                    MyDevice.UpdateOs(Settings)
                Case EnumRequestTypes.UpdateFirmware
                    MyDevice.UpdateFirmware(Settings)
                Case EnumRequestTypes.Confirmation
                    MyDevice.Confirmation(Settings, Message, MessageLine2)
                Case EnumRequestTypes.PromptEntry
                    MyDevice.PromptEntry(Settings)
                Case EnumRequestTypes.CashBack
                    MyDevice.CashBack(Settings, Amount)
                Case EnumRequestTypes.PromptTip
                    MyDevice.TipPrompt(Settings, Amount)
                Case EnumRequestTypes.ResolveSerialNumberToIp
                    ' Returns early with the address from the constructed request's settings
                    ' instead of a device response. Using disposes the request before the value is
                    ' returned.
                    Using dev As New BaseRequest(Settings, False)
                        Return dev.MySettings.Device_IP_Address
                    End Using
                Case Else
                    Throw New Exception("Type Not Supported")
            End Select

            Logger.Log("ResponseReceived: " & MyDevice.responseReceived, )
            Return MyDevice.response
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function

    ''' <summary>
    ''' With no device there is nothing to cancel, so this reports success.
    ''' </summary>
    Friend Function TryCancelTransaction(device As BaseRequest) As Boolean
        If device IsNot Nothing Then
            Return device.TryCancelTransaction()
        End If
        Return True
    End Function

    Friend Sub RemoveCard(Device As BaseRequest, Optional Line1 As String = "", Optional Line2 As String = "", Optional ShowMessageIfCardRemoved As Boolean = False)
        If Device IsNot Nothing Then
            Device.RemoveCard(Line1, Line2, ShowMessageIfCardRemoved)
        End If
    End Sub

    ''' <summary>
    ''' Any running transaction is cancelled first and the result is ignored. Device must not be
    ''' Nothing, because SendCommand is called on it directly.
    ''' </summary>
    Friend Function SendCommand(ByVal Device As BaseRequest, ByVal Command As String) As String
        TryCancelTransaction(Device)
        Return Device.SendCommand(Command)
    End Function


    ''' <summary>
    ''' The cached MAC address is tried by ARP first, then the whole subnet is scanned. The IP
    ''' address must be stored in Settings before InstantiateIP is called.
    ''' </summary>
    Sub InitiateIpDiscover(device As IDeviceIpVerifySerialNumber, useCache As Boolean)
        Try
            Logger.Log("Enter",)
            Dim newIp As String = Nothing
            Dim serial = device.Settings.Device_SerialNumber
            ' if the mac address is in our map file, ping it first.  We'll probably find the device on the first shot that way w/o scanning the whole subnet.
            If useCache Then
                Dim macStr = device.Settings.Internal.MacAddressMap.TryGetValue(serial)
                ' In VB, Nothing = "" is True, so a serial with no cached MAC also skips the ARP
                ' lookup.
                If Not macStr = "" Then
                    device.Settings.Form_SetStatus_InProgress($"Attempting to verify MAC Address ({macStr})")
                    newIp = ArpLookup.GetIpAddress(System.Net.NetworkInformation.PhysicalAddress.Parse(macStr)).ToString
                End If
            End If
            ' otherwise, scan the subnet.
            If newIp Is Nothing Then
                device.Settings.Form_SetStatus_InProgress("Searching subnet for device...")
                ' .Result blocks the calling thread until the combined scan task finishes.
                newIp = CreateVerifySerialNumberTaskList(device).WhenAnySuccessfulAsync.Result
            End If
            If newIp Is Nothing Then
                Throw New ralroRex.InvalidValueException($"Serial number ({serial}) not found")
            End If

            device.Settings.Form_SetStatus_InProgress($"Device found at IP address {newIp}")
            device.Settings.Device_IP_Address = newIp
            device.InstantiateIP()
            ' The MAC address is saved only when the cache is in use and this serial has no entry
            ' yet. Save persists it for the next discovery.
            If useCache AndAlso device.Settings.Internal.MacAddressMap.ContainsKey(serial) = False Then
                Dim macAddress = ArpLookup.GetMacAddress(System.Net.IPAddress.Parse(newIp)).ToString()
                device.Settings.Internal.MacAddressMap.Add(serial, macAddress)
                device.Settings.Internal.Save()
            End If
        Catch ex As Exception
            Logger.LogException(ex)
            Throw
        Finally
            Logger.Log("Exit", )
        End Try
    End Sub
    ''' <summary>
    ''' Starts one verification task per subnet address. The first task that completes cancels the
    ''' shared token.
    ''' </summary>
    Private Function CreateVerifySerialNumberTaskList(device As IDeviceIpVerifySerialNumber) As List(Of Task(Of String))
        Dim Tasks As New List(Of Task(Of String))
        Dim cts = New System.Threading.CancellationTokenSource
        For Each address In xIO.GetSubnetIPs
            ' After a match, the loop stops queuing tasks for the remaining addresses.
            If cts.IsCancellationRequested Then Exit For
            Dim verifyTask As Task(Of String) = Task(Of String).Factory.StartNew(Function(state)
                                                                                     Logger.Log($"Attempting to connect to IP address: {state}", )
                                                                                     ' A mismatch throws, so the task faults instead of
                                                                                     ' completing. Only a task that reached the right
                                                                                     ' device returns an address.
                                                                                     If device.VerifySerialNumber(device.Settings.Device_SerialNumber, state.ToString) = False Then
                                                                                         Throw New ralroRex.InvalidValueException("Incorrect IP address")
                                                                                     End If
                                                                                     Return state.ToString()
                                                                                 End Function, address.ToString, cts.Token)
            ' Faulted tasks do not cancel the scan; only a successful one does.
            verifyTask.ContinueWith(Sub(t) cts.Cancel(),
            TaskContinuationOptions.OnlyOnRanToCompletion)
            Tasks.Add(verifyTask)
        Next
        Return Tasks
    End Function

    Public Function IsEngageCanada(ByVal settings As PaymentEngineSettings) As Boolean
        ' Option Compare Text makes "Cad" match any letter case. Trim strips surrounding spaces
        ' first.
        Return IsEngageDeviceName(settings.Device_Name) AndAlso settings.Internal.Merchant_Currency.Trim = "Cad"
    End Function
    ''' <summary>
    ''' A terminal's serial number as its chip reads carry it in tag 9F1E (eight bytes, as hex):
    ''' its last eight characters.
    ''' </summary>
    Friend Function SerialNumberTag(serialNumber As String) As String
        Return serialNumber.Trim.xRight(8).ToHex.RemoveHexWhitespace
    End Function

    ''' <summary>
    ''' Gives the card the host's answer through device: the reply's issuer scripts (71, 72, each
    ''' repeat in the order the host sent it, as the tag reader names it: 72, 72_1, ...), then
    ''' its 8A and 91 ("Z3", unable to go online, when the host gave no decision). The host's tags
    ''' come in the reply's EMV data (xEMVResponseData), or as reply fields of their own. A
    ''' partial approval first gives the card the approved amount. The card's second cryptogram
    ''' tags go onto Response and its 9F27 gives the result. Any failure to give the card the answer
    ''' (a removed card, a reply without its cryptogram, a lost link) counts as the card declining it
    ''' (AAC), so an approval is reversed and the payment still reaches its final status.
    ''' </summary>
    Friend Function HostResponse_EMV(device As IDevice_EMV, Request As xTransaction.Request, ByRef Response As xGateway.Transaction.Response, HostDecision As xEMV.EnumHostDecision) As xEMV.EnumCryptogram
        Try
            Logger.Log("Enter")
            Dim hostTags = solvodexParse.EMV.ParseTags(Nz(Response.xEMVResponseData, "").HexToBytes, 0)
            Dim reply = Response
            Dim hostTag = Function(name As String) Nz(hostTags.TryGetValue("xTag" & name), reply.TryGetValue("xTag" & name))
            For Each scriptTagName In {"71", "72"}
                If hostTag(scriptTagName) <> "" Then device.HostResponse_IssuerScript(scriptTagName, hostTag(scriptTagName))
                For Each repeatKey In hostTags.Keys.Where(Function(key) key.StartsWith($"xTag{scriptTagName}_")).ToList
                    device.HostResponse_IssuerScript(scriptTagName, hostTags(repeatKey))
                Next
            Next

            Dim authAmount = NzDec(Response.xAuthAmount, 0D)
            If Request IsNot Nothing AndAlso HostDecision = xEMV.EnumHostDecision.HostAuthorized AndAlso authAmount > 0 AndAlso authAmount < Request.xAmount Then device.HostResponse_ChangeAuthAmount(authAmount)
            Dim tag8A As String = If(HostDecision.In(xEMV.EnumHostDecision.HostAuthorized, xEMV.EnumHostDecision.HostDeclined), hostTag("8A"), "5A33")
            Dim result = device.HostResponse_2GAC(tag8A, hostTag("91"), HostDecision)
            Call New solvodexDictionary(result, solvodexDictionary.EnumListTypes.Fields).ToCopy(True).ToClass(Response)
            Return xEMV.GetCryptogram(result.xTag9F27)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return xEMV.EnumCryptogram.AAC
        Finally
            Logger.Log("Exit")
        End Try
    End Function
End Module
End Namespace
