' Decides whether a cardholder signature must be captured, captures it, and builds transaction
' requests from raw device data. SignatureRequired reads flags from the shared MyEngine.Response
' and engine settings. GetSignatureInternal stores the captured signature on that same response.
' It then sends a separate Response object, holding only the signature and reference number, to
' local save and gateway upload. GenerateRequestForIDTechKB turns hex device output into a request
' whose magstripe field may have a rewritten tag 57 and RSAv2 encryption.
Imports Newtonsoft.Json
Imports PaymentEngine.CommandResponse
Imports PaymentEngine.xTransaction
Imports ralroRex
Imports ralroRex.Device
Imports ralroRex.xEMV
Imports ralroRex.xGateway
Imports ralroRex.xGateway.Device
Imports ralroRex.xGateway.Enums
Imports ralroRex.xGateway.Transaction
Imports ralroRex.solvodexCombo

Namespace PaymentEngine
Partial Friend Class clsPaymentEngine
    ''' <summary>
    ''' Rules are checked in order and the first match decides. The amount is the authorized amount,
    ''' falling back to the request's xAmount and then 0. So with a minimum of 25 and an authorized
    ''' amount of 10, no signature is asked for.
    ''' </summary>
    Private Function SignatureRequired(ByVal PinSubmitted As Boolean) As Boolean
        Try
            If MyEngine.Response.xSignatureRequired = False AndAlso MyEngine.EnableDeviceSignatureDebit = False Then
                SignatureRequired = False
            ElseIf MyEngine.Settings.Internal.Merchant_SignatureNotRequired = True Then
                SignatureRequired = False
            ElseIf NzDec(Nz(MyEngine.Response.xAuthAmount, MyEngine.Request("xAmount")), 0D) < MyEngine.EnableDeviceSignature_MinAmount Then
                SignatureRequired = False
            ElseIf PinSubmitted = True Then
                If MyEngine.EnableDeviceSignatureDebit = False Then
                    SignatureRequired = False
                Else
                    SignatureRequired = True
                End If
            ElseIf MyEngine.Response.xIsGift = True AndAlso MyEngine.EnableDeviceSignatureGift = False Then
                SignatureRequired = False
            ElseIf MyEngine.Response.xIsGift = False AndAlso MyEngine.Response.xIsSwiped = False AndAlso
                MyEngine.Response.xIsEMV = False AndAlso MyEngine.EnableDeviceSignatureKeyed = False Then
                SignatureRequired = False
            Else
                SignatureRequired = True
            End If
        Catch ex As Exception
            ' Any error yields False, so a failed check never blocks the transaction with a
            ' signature prompt.
            Logger.LogException_LogOnly(ex, "SignatureRequired")
            SignatureRequired = False
        End Try
    End Function
    Private Sub GetSignatureInternal(ByVal ApprovedMessage As String)
        Try
            MyEngine.Response.xSignature = GetSignature(ApprovedMessage)
            ' A value shorter than 3 characters counts as no signature, and nothing is saved or
            ' uploaded.
            If MyEngine.Response.xSignature.Length >= 3 Then
                Dim SignatureResp = New Transaction.Response()
                SignatureResp.xSignature = MyEngine.Response.xSignature
                SignatureResp.xRefNum = MyEngine.Response.xRefNum
                Select Case MyEngine.SignatureFormat
                    ' The THREEBA signature is decoded from Base64, redrawn at 140x210 and
                    ' re-encoded as PNG Base64. Only the copy being saved and uploaded changes;
                    ' MyEngine.Response.xSignature keeps the raw form.
                    Case SignatureRequest.SignatureFormat.THREEBA
                        Dim threeBArray = MyEngine.Response.xSignature.Base64ToBytes()
                        xThreeByteAscii.Load(threeBArray, threeBArray.Length)
                        xThreeByteAscii.Resize(140, 210)
                        SignatureResp.xSignature = ralroRex.Forms.solvodexCoreF.ImageToBase64(xThreeByteAscii.Draw, Imaging.ImageFormat.Png)
                End Select
                If MyEngine.EnableStoreSignature = True Then
                    SetStatus_InProgress("Saving Signature..." & vbCrLf & vbCrLf & ApprovedMessage)
                    Try
                        ' The file is named after xRefNumCurrent, or xRefNum when that is null. A
                        ' failed save is only logged, so upload still runs.
                        Dim SignaturesFolder As String = UserDataPath("PaymentEngine", "Signatures")
                        'For saving signature
                        SignatureResp.xSignature_Save(IO.Path.Combine(SignaturesFolder, Nz(MyEngine.Response.xRefNumCurrent, MyEngine.Response.xRefNum) & ".png"))
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex)
                    End Try
                End If
                SetStatus_InProgress("Uploading Signature..." & vbCrLf & vbCrLf & ApprovedMessage)
                'For uploading signature
                Try
                    ' Upload failures are logged and swallowed, so the transaction result is
                    ' unaffected.
                    SignatureResp.xSignature_Upload(MyRequest.xKey, MyRequest.xVersion, MyRequest.xSoftwareName, MyRequest.xSoftwareVersion, GatewayURL.ToString)
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                End Try
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        End Try
    End Sub
    Private Function GenerateRequestForIDTechKB(ByVal DataFromDevice As String) As xTransaction.Request
        GenerateRequestForIDTechKB = New xTransaction.Request
        Dim StrPOSEntryMode As String = ""
        GenerateRequestForIDTechKB.xTerminalEntryCapability = "12"
        'The payment engine does not support entering the data in key entry mode using this technique
        'Check if has service codes you can't key enter so it must be swiped 
        If DataFromDevice.Trim.ToUpper.Contains("DFEE23") Then
            ' The two hex digits after the DFEE23 tag name give a length, and that many following
            ' characters are read as track 2.
            Dim TagLength As Integer = CInt("&H" & xMid(DataFromDevice.Trim.ToUpper, DataFromDevice.Trim.ToUpper.IndexOf("DFEE23") + 7, 2))
            'Get the Track 2 value to check the service code to see if requires Swiped
            Dim TagValue = xMid(DataFromDevice.Trim.ToUpper, DataFromDevice.Trim.ToUpper.IndexOf("DFEE23") + 9, TagLength)
            Dim ServiceCode = GetServiceCode(TagValue)
            ' Service codes beginning with 2 or 6 set entry mode "80"; otherwise the entry mode
            ' stays empty.
            If ServiceCode.StartsWith("2") OrElse ServiceCode.StartsWith("6") Then
                StrPOSEntryMode = "80"
            End If
        End If
        'Check if FFEE14 is present and if so use it for track 2
        Dim tags = If(solvodexParse.solvodexParse.IsEMVTLVData(DataFromDevice.Trim), solvodexParse.EMV.ParseTags(DataFromDevice.Trim.HexToBytes(), 0, ""), New solvodexDictionary)
        If ShouldReplaceTag57(tags) Then
            ' FFEE14 holds track 2 as ASCII with "=" as separator, while tag 57 uses "D" and is
            ' padded with "F" to whole bytes, so "4111=2512" becomes "4111D2512F".
            Dim temp = tags(MyAlternativeTrack2DataTagName).HexToBytes.GetString(Nothing).Replace("=", "D")
            tags.Item("57") = temp & If(temp.Length Mod 2 = 1, "F", "")
            ' The device data is rebuilt from the parsed tags, so all tags are re-serialized, not
            ' just tag 57.
            DataFromDevice = tags.ToTlv
        End If

        ' Encryption runs after the tag 57 rewrite, so the encrypted payload carries the replaced
        ' track data.
        If modEncryption.RequiresRSAv2Encryption(DataFromDevice.Trim.ToUpper) Then
            DataFromDevice = modEncryption.RSAv2_EncryptTransactionData(MyEngine.Settings.Internal.GetMerchantLoad4(), DataFromDevice.Trim.ToUpper())
        End If
        GenerateRequestForIDTechKB.xPOSEntryMode = StrPOSEntryMode

        GenerateRequestForIDTechKB.xMagstripe = DataFromDevice
    End Function
End Class
End Namespace
