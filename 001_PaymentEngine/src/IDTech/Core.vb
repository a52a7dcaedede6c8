Option Compare Text

Imports System.ComponentModel
Imports System.Threading
Imports IDTechSDK
Imports ralroRex
Imports PaymentEngine.modPaymentEngine

Namespace PaymentEngine.IDTech
    Partial Friend Class Core
        Implements IDevice
        Implements IDevice_Serial
        Implements IDevice_EMV
        Implements IDevice_Swipe
        Implements IDevice_Cancel
        Implements IDevice_Welcome
        Implements IDevice_CloseConnection
        Implements IDevice_Validate
        Implements IDevice_ShowMessage
        Implements IDevice_Signature

        ''' <summary>
        ''' callbackException, callbackRequest and waitHandle carry state between a device callback
        ''' and the waiting caller. The AutoResetEvent starts unsignaled, so a wait blocks until
        ''' Set; each Set releases one waiter and then resets itself.
        ''' </summary>
        Protected callbackException As Exception
        Protected callbackRequest As xTransaction.Request
        Protected ReadOnly waitHandle As AutoResetEvent = New AutoResetEvent(False)

        Private _MySettings As modPaymentEngine.PaymentEngineSettings

        Private Property Settings As modPaymentEngine.PaymentEngineSettings Implements IDevice.Settings
            Get
                Return _MySettings
            End Get
            Set(value As modPaymentEngine.PaymentEngineSettings)
                _MySettings = value
            End Set
        End Property

        ''' <summary>
        ''' Under Option Compare Text this Select Case is case-insensitive, so "5a33" matches too.
        ''' Only that code sets 9F27 to "80" and 9B to "E800". Any other code gives 9F27 "00" and
        ''' leaves 9B unset.
        ''' </summary>
        Friend Function HostResponse_2GAC(Tag8A As String,
                                          Tag91 As String,
                                          HostDecision As ralroRex.xEMV.EnumHostDecision) As modPaymentEngine.HostResponse_2GAC Implements IDevice_EMV.HostResponse_2GAC
            Dim OutDat As New modPaymentEngine.HostResponse_2GAC

            Select Case Tag8A
                Case "5A33"
                    OutDat.xTag9F27 = "80"
                    OutDat.xTag9B = "E800"
                Case Else
                    OutDat.xTag9F27 = "00"
            End Select

            Return OutDat
        End Function

        Public Sub HostResponse_IssuerScript(ScriptTagName As String,
                                             ScriptTagData As String) Implements IDevice_EMV.HostResponse_IssuerScript
            ' do nothing
        End Sub

        Public Sub HostResponse_ChangeAuthAmount(authAmount As Decimal) Implements IDevice_EMV.HostResponse_ChangeAuthAmount

            'Do Nothing 

        End Sub

        ''' <summary>
        ''' Errors are logged and not rethrown, so closing never fails the caller.
        ''' </summary>
        Public Sub CloseConnection() Implements IDevice_CloseConnection.CloseConnection

            Try
                Logger.Log("Enter", MethodName_Caller)
                IDT_Device.stopUSBMonitoring()
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try

        End Sub

        ''' <summary>
        ''' Tags must be an even-length hex string because Tools.StringToByteArray parses digit
        ''' pairs. Any return code outside the allowed set throws IDTechException. Errors are logged
        ''' and rethrown.
        ''' </summary>
        Friend Function StartTransaction(amount As Decimal,
                                         tags As String) As xTransaction.Request
            Try
                Return GetRequest(
                    Sub()
                        ExecuteWithRetry(3, 1000,
                            Sub() ValidateReturnCode(IDT_NEO2.SharedController.emv_startTransaction(
                                                                                                    (Tools.StringToByteArray(tags)),
                                                                                                    (Tools.StringToByteArray(tags)),
                                                                                                    5003,
                                                                                                    0,
                                                                                                    Nothing,
                                                                                                    "")))


                    End Sub)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, MethodName_Caller)
                Throw
            Finally
                Logger.Log("Exit", MethodName_Caller)
            End Try
        End Function

        ''' <summary>
        ''' Always returns Nothing.
        ''' </summary>
        Public Function Signature(workerBee As BackgroundWorker,
                                  message As String,
                                  mySignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
            Signature = Nothing

        End Function

    End Class
End Namespace
