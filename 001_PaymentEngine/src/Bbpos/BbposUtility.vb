' Merges per-request inputs into a transaction request and turns a device response into a
' BbposStatus for the caller. ProcessRequestInputs replaces each setting with the value sent under
' its input key, keeps the current value where none is sent, and returns the same request object.
' GetTransactionStatus reduces the response's xStatus to one of three Status names and keeps the
' error text and response data with it.
Option Compare Text
Imports ralroRex
Namespace PaymentEngine.Bbpos
Module BbposUtility
    ''' <param name="request">Request Received from sockets</param>
    ''' <param name="defaultSettings">Default settings</param>
    ''' <returns>Request object with user inputs, or its current values where user inputs are not available</returns>
    Friend Function ProcessRequestInputs(request As xTransaction.Request, defaultSettings As xTransaction.Request) As xTransaction.Request
        ' Errors are logged and rethrown unchanged, and the Finally block writes the Exit entry
        ' whether the merge succeeds or fails.
        Try
            Logger.Log("Enter", "ProcessRequestInputs")
            With request
                ' Each setting takes the input under its key when Nz finds one there and otherwise
                ' keeps the value already on the request, so a client that sends only
                ' xDeviceComPort changes just the port.
                .Settings.Device_Name = Nz(request.TryGetValue("xDeviceName"), request.Settings.Device_Name)
                .Settings.Device_COM_Port = Nz(request.TryGetValue("xDeviceComPort"), request.Settings.Device_COM_Port)
                .Settings.Device_COM_Baud = Nz(request.TryGetValue("xDeviceComBaud"), request.Settings.Device_COM_Baud)
                .Settings.Device_COM_Parity = Nz(request.TryGetValue("xDeviceComParity"), request.Settings.Device_COM_Parity)
                .Settings.Device_COM_DataBits = Nz(request.TryGetValue("xDeviceComDataBits"), request.Settings.Device_COM_DataBits)
                .Settings.Device_IP_Address = Nz(request.TryGetValue("xDeviceIPAddress"), request.Settings.Device_IP_Address)
                .Settings.Device_IP_Port = Nz(request.TryGetValue("xDeviceIPPort"), request.Settings.Device_IP_Port)
                .Settings.Device_SerialNumber = Nz(request.TryGetValue("xDeviceSerialNumber"), request.Settings.Device_SerialNumber)
                ' The timeout goes through NzInt, so it is stored as an integer, with the current
                ' Device_Timeout as the fallback.
                .Settings.Device_Timeout = NzInt(request.TryGetValue("xDeviceTimeout"), request.Settings.Device_Timeout)
                ' Boolean flags are first resolved as text, with the current value's ToString as
                ' the fallback when the client omits the key, and the text is then passed to
                ' NzBool with False as its second argument.
                .ExitFormOnDeviceError = NzBool(
            Nz(Of String)(request.TryGetValue("xExitFormOnDeviceError"), request.ExitFormOnDeviceError.ToString()), False)
                .EnableSilentMode = NzBool(Nz(Of String)(request.TryGetValue("xEnableSilentMode"), request.EnableSilentMode.ToString()), False)
                .EnableWelcomeScreen = NzBool(Nz(Of String)(request.TryGetValue("xEnableWelcomeScreen"), request.EnableWelcomeScreen.ToString()), False)
                .EnableKeyedEntry = NzBool(Nz(Of String)(request.TryGetValue("xEnableKeyedEntry"), request.EnableKeyedEntry.ToString()), False)
                .EnableStoredAccount = NzBool(Nz(Of String)(request.TryGetValue("xEnableStoredAccount"), request.EnableStoredAccount.ToString()), False)
                .StoredAccount_Message = Nz(request.TryGetValue("xStoredAccountMessage"), request.StoredAccount_Message)
                .ShowMenu_Debit = NzBool(Nz(Of String)(request.TryGetValue("xShowMenuDebit"), request.ShowMenu_Debit.ToString()), False)
                .EnableAmountConfirmationPrompt = NzBool(Nz(Of String)(request.TryGetValue("xEnableAmountConfirmationPrompt"), request.EnableAmountConfirmationPrompt.ToString()), False)
                .EnableServiceFee = NzBool(Nz(Of String)(request.TryGetValue("xEnableServiceFee"), request.EnableServiceFee.ToString()), False)
                .EnableConvenienceFee = NzBool(Nz(Of String)(request.TryGetValue("xEnableConvenienceFee"), request.EnableConvenienceFee.ToString()), False)
                .EnableTipPrompt = NzBool(Nz(Of String)(request.TryGetValue("xEnableTipPrompt"), request.EnableTipPrompt.ToString()), False)
                ' The Form_Height, Form_Width and Form_Timeout keys, and HideAdditionalInfo below,
                ' are read without the x prefix that the other inputs use.
                .Form_Height = NzInt(request.TryGetValue("Form_Height"), request.Form_Height)
                .Form_Width = NzInt(request.TryGetValue("Form_Width"), request.Form_Width)
                .Form_Timeout = NzInt(request.TryGetValue("Form_Timeout"), request.Form_Timeout)
                .ResponseViaSocket = NzBool(Nz(Of String)(request.TryGetValue("xResponseViaSocket"), request.ResponseViaSocket.ToString()), False)
                .Settings.HideAdditionalinfo = NzBool(Nz(Of String)(request.TryGetValue("HideAdditionalInfo"), request.HideAdditionalInfo.ToString()), False)
            End With
            ' The incoming request is changed in place, so the caller gets back the same instance
            ' it passed in.
            Return request
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ProcessRequestInputs")
            Throw
        Finally
            Logger.Log("Exit", "ProcessRequestInputs")
        End Try
    End Function

    ''' <summary>
    ''' Formats a transaction response into an easy-to-use response object. 
    ''' </summary>
    ''' <param name="response">Response received from the Bbpos</param>
    ''' <returns>A formatted response object suitable for responding to the client</returns>
    Public Function GetTransactionStatus(response As xTransaction.Response) As BbposStatus
        ' Creating the status advances the shared counter, so if LastKnownStatusId was 4, this
        ' status gets StatusId 5.
        Dim status As New BbposStatus
        status.StatusType = StatusType.Transaction.ToString()
        ' The error text is copied whatever the outcome, so an approved response with a non-empty
        ' xError still carries a Message.
        status.Message = response.xError
        status.Response = response.ToDictionary().ToCopy(True)

        With status

            ' Option Compare Text makes these matches case-insensitive, so "approved" also maps to
            ' Successful, as does a device command's "Success". Any other xStatus, including an
            ' empty one, maps to Unknown.
            Select Case response.xStatus
                ' Example: an xStatus of "DECLINED" misses this case and matches the next one,
                ' which gives Failure.
                Case "Approved", "Success"
                    .Status = Bbpos.Status.Successful.ToString()
                Case "Declined", "Error"
                    .Status = Bbpos.Status.Failure.ToString()
                Case Else
                    .Status = Bbpos.Status.Unknown.ToString()
            End Select
        End With
        Return status
    End Function
End Module
End Namespace
