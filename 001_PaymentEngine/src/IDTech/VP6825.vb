' Supplies this reader's EMV host-response, PIN and PIN-CVM steps on top of Core. Issuer scripts
' from the host are collected one at a time in a shared dictionary by HostResponse_IssuerScript.
' HostResponse_2GAC then sends all of them as one TLV block when it completes the transaction, and
' empties the dictionary afterwards, so every script must be added before that call. PinCvm only
' moves PIN data already present in the card data into xDUKPT, and Pin takes the PIN from the
' reader's own card read.
Imports IDTechSDK
Imports ralroRex
Imports ralroRex.xEMV

Namespace PaymentEngine.IDTech
    Partial Friend Class VP6825
        Inherits Core
        Implements IDeviceEmvPinCvm, IDevice_Pin, IDevice_EMV

        ''' <summary>
        ''' Stores issuer scripts.
        ''' </summary>
        Private ReadOnly issuerScripts As New solvodexDictionary

#Region "IDeviceEmvPinCvm"

        Public Function PinCvm(workerBee As System.ComponentModel.BackgroundWorker, amount As Decimal, isNegativeAmount As Boolean, data As solvodexDictionary, command As String) As solvodexDictionary Implements IDeviceEmvPinCvm.PinCvm
            Try
                Logger.Log("Enter", "PinCvm")

                'xTag99 should only be sent in if encrypted.  Because it is currently hard coded, need
                'remove the value if not in clear text.
                data.Add("xDUKPT", data.TryGetValue("xTag99") & data.TryGetValue("xTagDFEE51"))
                ' Once the value is copied, removing xTag99 leaves the PIN data only in xDUKPT, so
                ' later steps do not also carry it under its own tag.
                data.RemoveIfExists("xTag99")

                Return data
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "PinCvm")
                ' Throw with no argument rethrows the same exception after logging, keeping its
                ' stack trace.
                Throw
            Finally
                Logger.Log("Exit", "PinCvm")
            End Try
        End Function

#End Region
#Region "IDevice_EMV"

        Friend Function HostResponse_2GAC(Tag8A As String, Tag91 As String, HostDecision As xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC Implements IDevice_EMV.HostResponse_2GAC
            Try
                Logger.Log("Enter", "HostResponse_2GAC")
                ' Only HostAuthorized counts as approved; every other host decision reaches the
                ' reader as not approved.
                Dim isApproved As Boolean = (HostDecision = EnumHostDecision.HostAuthorized)

                ' The completion is handed to GetRequest as an action; a Nothing result throws
                ' MissingRequiredValueException below.
                Dim request = GetRequest(
                    Sub()
                        ' All scripts collected so far go to the reader as one TLV byte block in a
                        ' single completion call.
                        Dim issuerScriptTlv = ToTlv(issuerScripts)
                        ' The return-code check sits inside the retried action, so a failing code
                        ' raises within ExecuteWithRetry, which is given 3 and 1000.
                        ExecuteWithRetry(3, 1000,
                        Sub()
                            Misc.ValidateReturnCode(
                                IDT_NEO2.SharedController.emv_completeTransaction(
                                isApproved, HexToBytes(Tag8A), HexToBytes(Tag91),
                                HexToBytes(issuerScriptTlv), {}, ""), "Device Transaction Error", {CType(3427, RETURN_CODE)})
                        End Sub)
                        ' The clear runs only after ExecuteWithRetry returns; an exception leaving
                        ' it skips the clear, and the scripts stay for the next call.
                        issuerScripts.Clear()
                    End Sub)

                If request Is Nothing Then Throw New MissingRequiredValueException("No response received")

                ' Only these five tags are copied from the reader's answer into the result.
                Return New modPaymentEngine.HostResponse_2GAC With {
                    .xTag95 = request.xTag95,
                    .xTag9B = request.xTag9B,
                    .xTag9F26 = request.xTag9F26,
                    .xTag9F27 = request.xTag9F27,
                    .xTag9F10 = request.xTag9F10
                }

            Catch ex As Exception
                Logger.LogException(ex, "HostResponse_2GAC")
                Throw
            Finally
                Logger.Log("Exit", "HostResponse_2GAC")
            End Try
        End Function

        Public Sub HostResponse_IssuerScript(ScriptTagName As String, ScriptTagData As String) Implements IDevice_EMV.HostResponse_IssuerScript
            Logger.Log("Enter", "HostResponse_IssuerScript")

            Logger.Log("Adding script: " & ScriptTagName, "HostResponse_IssuerScript")

            ' Scripts pile up here until HostResponse_2GAC sends and clears them; nothing goes to
            ' the reader at this point.
            solvodexParse.EMV.AddWithDistinctKey(issuerScripts, New KeyValuePair(Of String, String)(ScriptTagName, ScriptTagData))

            Logger.Log("Exit", "HostResponse_IssuerScript")
        End Sub

#End Region

        ''' <summary>The PIN comes in the reader's own card read (PinFromCardRead).</summary>
        Public Function Pin(workerBee As System.ComponentModel.BackgroundWorker,
                            amount As Decimal,
                            cardNumber As String,
                            isCardNumberEncrypted As Boolean,
                            command As String) As String Implements IDevice_Pin.Pin
            Return PinFromCardRead(workerBee, amount)
        End Function

    End Class
End Namespace
