Option Compare Text
Namespace PaymentEngine
''' <summary>
''' Runs one device request at a time and stores the reply that Done delivers. The caller reads
''' response after a method returns. Nothing in this class clears response or responseReceived.
''' </summary>
Friend Class DeviceRequest

    ''' <summary>
    ''' Starts as "", and the "-2" checks compare against this "". Once any reply has been stored,
    ''' later calls that get no reply keep that earlier text instead of getting "-2".
    ''' </summary>
    Friend response As string = ""
    ''' <summary>
    ''' Only Done sets this to True. After the first reply it stays True, so the "-2" checks in
    ''' Signature, Email, Phone, Zip and Confirmation never fire again on this instance.
    ''' </summary>
    Friend responseReceived as Boolean
    ''' <summary>
    ''' Each public method overwrites this with a newly built request before sending. Only the most
    ''' recent request is held, and the support checks inspect this object.
    ''' </summary>
    Dim request As BaseRequest

    ''' <summary>
    ''' Swipe builds and sends with no device support check, unlike most methods below.
    ''' </summary>
    Friend Sub Swipe(settings As PaymentEngineSettings, amount As Decimal)

        Try
            modLogger.Logger.Log("Enter", "Swipe")
            request = new SwipeTapRequest(settings, amount)
            ' Swipe, Pin, Transaction, PromptEntry, CashBack, TipPrompt and the update methods
            ' never set "-2", so no reply leaves response as "".
            request.Request(AddressOf Done, true, "Waiting for Swipe...", true)

        Catch ex As Exception
            ' Logged and then rethrown, so the caller still sees the failure. Finally logs Exit on
            ' the success and failure paths alike.
            Logger.LogException_LogOnly(ex, "Swipe")
            Throw
        Finally
            Logger.Log("Exit", "Swipe")
        End Try

    End Sub


    ''' <summary>
    ''' Pin passes cardData, validateIdentifier, command and isCardNumberEncrypted to PinRequest
    ''' unchanged, with Nothing as its fourth argument. It has no support check, so it sends
    ''' straight away.
    ''' </summary>
    Friend Sub Pin(settings As PaymentEngineSettings, amount As Decimal, cardData As String, validateIdentifier As Boolean, command As String, isCardNumberEncrypted As Boolean)

        Try
            modLogger.Logger.Log("Enter", "Pin")
            request = new PinRequest(settings, amount, cardData, Nothing, validateIdentifier, command, isCardNumberEncrypted)
            request.Request(AddressOf Done, true, "Waiting for Pin...", true)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Pin")
            Throw
        Finally
            Logger.Log("Exit", "Pin")
        End Try

    End Sub


    ''' <summary>
    ''' Signature follows the pattern that Email, Phone, Zip and Confirmation repeat: build the
    ''' request, check device support, send with Done as the callback, then mark a missing reply as
    ''' "-2".
    ''' </summary>
    Friend Sub Signature(settings As PaymentEngineSettings, message As String, validateIdentifier As Boolean, signatureFormat As SignatureRequest.SignatureFormat)

        Try
            modLogger.Logger.Log("Enter", "Signature")

            ' Nothing becomes "" so the Contains check below cannot fail and the request gets an
            ' empty prompt.
            If message Is Nothing Then
                message = ""
            End If
            ' The request is built with the message as it stands after the Nothing check. For
            ' example, "Sign=Here" reaches the device intact even though the status text drops it.
            request = new SignatureRequest(settings, message, validateIdentifier, signatureFormat)
            ' Support is checked after the request is built but before anything is sent.
            ' Exception_Info is logged and passed to the caller.
            if Not modIDevice.IsIDevice_Signature(request)
                throw new Exception_Info("Device not supported")
            End If
            ' This only changes the status text. The request built above still carries the
            ' original message.
            message = If(message.Contains("="), "", message)
            request.Request(AddressOf Done, true, IIfNotNull("Prompt: ",message,CR) & "Waiting for Signature...", true)
            ' "-2" marks a request that returned with no Done callback and no response.
            If Not responseReceived AndAlso response = "" Then
                ' Traced on a new instance: the device returns without calling Done, so
                ' responseReceived is False and response is "", and response becomes "-2". Had
                ' Done been called with "", responseReceived would be True and response would stay
                ' "".
                response = "-2"
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Signature")
            Throw
        Finally
            Logger.Log("Exit", "Signature")
        End Try

    End Sub

    ''' <summary>
    ''' The transaction request from the caller and the isDebit flag go into TransactionRequest. No
    ''' support check is made before sending.
    ''' </summary>
    Friend Sub Transaction(settings As PaymentEngineSettings, request As xTransaction.Request, isDebit As Boolean)

        Try
            modLogger.Logger.Log("Enter", "Transaction")
            ' Me. is needed because the parameter named request hides the field.
            me.request = new TransactionRequest(settings, request,isDebit) 
            ' This call uses the field, not the parameter. Calling request.Request here would call
            ' the caller's xTransaction.Request object instead.
            me.request.Request(AddressOf Done, true, "Waiting for Transaction...", true)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Transaction")
            Throw
        Finally
            Logger.Log("Exit", "Transaction")
        End Try

    End Sub

    ''' <summary>
    ''' Email, Phone and Zip differ only in the request type, the support check and the status text.
    ''' </summary>
    Friend Sub Email(settings As PaymentEngineSettings, validateIdentifier As Boolean)

        Try
            modLogger.Logger.Log("Enter", "Email")
            request = new EmailRequest(settings, validateIdentifier)
            ' The check runs on the newly built request stored in the field, before anything is
            ' sent.
            if Not modIDevice.IsIDevice_EmailPrompt(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for Email Address...", true)
            ' The missing-reply marking is the same as in Signature.
            If Not responseReceived AndAlso response = "" Then
                response = "-2"
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Email")
            Throw
        Finally
            Logger.Log("Exit", "Email")
        End Try

    End Sub

    Friend Sub Phone(settings As PaymentEngineSettings, validateIdentifier As Boolean)

        Try
            modLogger.Logger.Log("Enter", "Phone")
            request = new PhoneRequest(settings, validateIdentifier)
            ' An unsupported device throws before the request is sent.
            if Not modIDevice.IsIDevice_PhonePrompt(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for Phone Number...", true)
            If Not responseReceived AndAlso response = "" Then
                response = "-2"
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Phone")
            Throw
        Finally
            Logger.Log("Exit", "Phone")
        End Try

    End Sub

    Friend Sub Zip(settings As PaymentEngineSettings)

        Try
            modLogger.Logger.Log("Enter", "Zip")
            ' ZipRequest takes only the settings, so nothing from the caller shapes the prompt.
            request = new ZipRequest(settings)
            if Not modIDevice.IsIDevice_ZipPrompt(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for Zip Code...", true)
            If Not responseReceived AndAlso response = "" Then
                response = "-2"
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Zip")
            Throw
        Finally
            Logger.Log("Exit", "Zip")
        End Try

    End Sub

    Friend Sub UpdateOs(settings As PaymentEngineSettings)

        Try
            modLogger.Logger.Log("Enter", "UpdateOs")

            ' The request is built before the support check, so even an unsupported device
            ' replaces the previously held request.
            request = new UpdateOsRequest(settings)
            if Not modIDevice.IsIDevice_UpdateOS(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, F("Updating OS{CR}This may take a few minutes..."), true)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "UpdateOs")
            Throw
        Finally
            Logger.Log("Exit", "UpdateOs")
        End Try

    End Sub

    ''' <summary>
    ''' Like UpdateOs, this returns after the request call with no "-2" marking. Callers can only
    ''' tell success from response and responseReceived.
    ''' </summary>
    Friend Sub UpdateFirmware(settings As PaymentEngineSettings)

        Try
            modLogger.Logger.Log("Enter", "UpdateFirmware")
            request = new UpdateFirmwareRequest(settings)
            if Not modIDevice.IsIDevice_UpdateFirmware(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, F("Updating Firmware{CR}This may take a few minutes..."), true)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "UpdateFirmware")
            Throw
        Finally
            Logger.Log("Exit", "UpdateFirmware")
        End Try

    End Sub

    ''' <summary>
    ''' Done is the callback handed to every request. It writes the reply into the shared fields
    ''' that the public methods and the caller read afterwards.
    ''' </summary>
    Private Sub Done(data As String)

        Try
            modLogger.Logger.Log("Enter", "Done")
            ' Only the length is logged, keeping the reply contents out of the log. A Nothing
            ' reply throws here and is logged, and response and responseReceived stay unchanged.
            modLogger.Logger.Log("Data: " & data.Length, "Done")
            ' This overwrites whatever an earlier request left, so response always holds the
            ' latest delivered reply.
            response = data
            responseReceived = True

        Catch ex As Exception
            ' There is no Throw here, unlike in the public methods. A failure inside the callback
            ' is only logged and does not reach the request that invoked Done.
            Logger.LogException_LogOnly(ex, "Done")
        Finally
            Logger.Log("Exit", "Done")
        End Try

    End Sub
    
    ''' <summary>
    ''' When messageLine2 is omitted it is "". For example, "Thank you" gives the status "Displaying
    ''' message:", CR, "Thank you", CR, with an empty last line.
    ''' </summary>
    Friend Sub Confirmation(settings As PaymentEngineSettings, messageLine1 As String, optional messageLine2 As String = "")

        Try
            modLogger.Logger.Log("Enter", "Confirmation")
            request = new ConfirmationRequest(settings, messageLine1, messageLine2)
            ' Confirmation is checked through the general prompt capability. Both lines are passed
            ' to the request as given.
            if Not modIDevice.IsIDevice_Prompt(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, $"Displaying message:{CR}{messageLine1}{CR}{messageLine2}", true)
            If Not responseReceived AndAlso response = "" Then
                response = "-2"
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "Confirmation")
            Throw
        Finally
            Logger.Log("Exit", "Confirmation")
        End Try

    End Sub

    ''' <summary>
    ''' PromptEntry takes only the settings, checks support, and leaves response as it was if no
    ''' reply arrives.
    ''' </summary>
    Friend Sub PromptEntry(settings As PaymentEngineSettings)

        Try
            modLogger.Logger.Log("Enter", "PromptEntry")
            request = new PromptEntryRequest(settings)
            if Not modIDevice.IsIDevice_PromptEntry(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for Input... ", true)
            

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "PromptEntry")
            Throw
        Finally
            Logger.Log("Exit", "PromptEntry")
        End Try

    End Sub

    ''' <summary>
    ''' The amount goes into CashBackRequest. The status text does not show it.
    ''' </summary>
    Friend Sub CashBack(settings As PaymentEngineSettings, amount As Decimal)

        Try
            modLogger.Logger.Log("Enter", "CashBack")
            request = new CashBackRequest(settings, amount)
            if Not modIDevice.IsIDevice_CashBack(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for CashBack... ", true)


        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "CashBack")
            Throw
        Finally
            Logger.Log("Exit", "CashBack")
        End Try

    End Sub

    Friend Sub TipPrompt(settings As PaymentEngineSettings, amount As Decimal)

        Try
            modLogger.Logger.Log("Enter", "TipPrompt")
            request = new TipPromptRequest(settings, amount)
            ' Tip support is checked through IsIDeviceTipPrompt before the amount is sent, and an
            ' unsupported device throws Exception_Info here.
            If Not modIDevice.IsIDeviceTipPrompt(request)
                throw new Exception_Info("Device not supported")
            End If
            request.Request(AddressOf Done, true, "Waiting for Tip... ", true)


        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "TipPrompt")
            Throw
        Finally
            Logger.Log("Exit", "TipPrompt")
        End Try

    End Sub

End Class
End Namespace
