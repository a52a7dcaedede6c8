' Builds and sends one payment gateway transaction. Callers fill the public properties directly,
' through the settings or dictionary constructors, or through a Quick method that sets a command
' type plus a reference number, amount or token and then calls Process. Process runs Validate and
' turns this object into a solvodexDictionary. For Ebtw_Sale it fills blank entries from a stored
' TempStore, then posts with a timeout and wraps the reply in a Response. Empty or failed posts go
' to modGateway.RequestFailedToConnectRecovery, and the eHost overload returns every outcome,
' exceptions included, as a Response that it also passes to OnTransactionComplete. Option Compare
' Text makes this file's =, <> and Select Case string tests case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Namespace xGateway.Transaction
    ''' <summary>
    ''' Treat one instance as one transaction: the Quick methods refuse to run once their command or
    ''' key fields are already set, so reuse needs a fresh Request.
    ''' </summary>
    Public Class Request
        Inherits xGatewayBase

#Region "Datasheet Fields"
        ''' <summary>
        ''' Process gives this whole object to solvodexDictionary with the Properties list type, and
        ''' the code then looks entries up by property name, such as xSoftwareVersion, so renaming a
        ''' property changes the key it is looked up and posted under.
        ''' </summary>
        Public Property xAmount As Decimal
        ''' <summary>
        ''' Zero means no reference number: Validate and the Quick methods both treat 0 as unset.
        ''' </summary>
        Public Property xRefNum As Int64
        Public Property xGatewayCVV As String
        Public Property xGatewayAVS As String
        Public Property xGatewayResponseResult As String
        Public Property xResponse3DSecure As String
        Public Property xGatewayRefNum As String
        Public Property xGiftPIN As String
        Public Property xGiftSetID As String
        Public Property xGiftLocationID As String
        Public Property xGiftRewardExp As String
        Public Property xGiftCardIndicator As String
        ''' <summary>The true/false indicator value which is set if the merchant identity is verified</summary>
        Public Property xIdentityVerified As Boolean = False
#End Region

#Region "Additional Fields"
        Public Property xSequenceNumber As Int32 = 0
        ' This property is set only when sent via IBF
        Public Property xIndex As Int32 = 0

        Public Property xDBA As String = ""
        Public Property xDBAStreet As String = ""
        Public Property xDBACity As String = ""
        Public Property xDBAState As String = ""
        Public Property xDBAZip As String = ""
        Public Property xDBACountry As String = ""
        Public Property xDBAEmail As String = ""

        ''' <summary>
        ''' Marked obsolete in favor of xDBA, so any use of it produces a compiler warning.
        ''' </summary>
        <Obsolete("Use xDBA")>
        Public Property xMerchName As String = ""

        Public Property xURL As String = ""

#End Region

#Region "Healthcare"
        Public Property xHealthcareAmount As Decimal
        Public Property xRxAmount As Decimal
        Public Property xCopayAmount As Decimal
        Public Property xClinicalAmount As Decimal
        Public Property xDentalAmount As Decimal
        Public Property xVisionAmount As Decimal

#End Region

        Public Property xTransitAmount As Decimal
        Public Property xShipAmount As String = ""
        Public Property xUploadName As String = ""

        Public Property xDeviceAuthURL As String = ""
        Public Property xDeviceData As String = ""
        Public Property xDeviceDataType As String = ""
        Public Property xData As String = ""
        Public Property xSerializationType As String = ""

        ''' <summary>
        ''' Invoked once at the end of the eHost Process overload with this request and the final
        ''' Response. It runs from a Finally block, so it fires on success, on failure responses and
        ''' after caught exceptions. Any exception it throws is logged and discarded.
        ''' </summary>
        Public OnTransactionComplete As OnTransactionComplete

        ''' <summary>
        ''' The LoadParam record containing the properties which should automatically be set 
        ''' in this transaction request, based on this request settings. Adding a LoadParamID 
        ''' to the request will automatically populate the Request with additional properties 
        ''' gathered from the LoadParam record.
        ''' </summary>
        Public Property xLoadParamID As String = ""

        ''' <summary>
        ''' Used for EBT and EMV transactions. Indicates if contactless card brand (EMV Contactless or MSD) is used.
        ''' </summary>
        Public Property xContactless As Boolean = False

        ''' <summary>
        ''' When issuing a transaction, this field can be used to indicate that this transaction 
        ''' should be processed through Fraud systems as if it was submitted to Trust Fraud Center. 
        ''' Otherwise, the fraud status will be returned as "NotSent".
        ''' </summary>
        Public Property xSendToFraud As Boolean = False

        ''' <summary>
        ''' When issuing a transaction, this field can be used to indicate that a 3ds credential 
        ''' match (or no match) has been accomplished but does not need to evaluate the rest of 
        ''' Fraud Protect rules and generate a Fraud Protect decision. 
        ''' </summary>
        Public Property xReturnMatchStatusOnly As Boolean = False

        ''' <summary>
        ''' Used to hold the ExternalAccountID returned by a previous transaction
        ''' </summary>
        Public Property xExternalAccountID As Integer

#Region "Fleet"

        Public Property xFleetOdometer As String = ""
        Public Property xFleetVehicleNumber As String = ""
        Public Property xFleetVehicleIdentificationNumber As String = ""
        Public Property xFleetCustomerData As String = ""
        Public Property xFleetDriverNumber As String = ""
        Public Property xFleetUserId As String = ""
        Public Property xFleetDepartmentNumber As String = ""
        Public Property xFleetLicenseNumber As String = ""
        Public Property xFleetEmployeeNumber As String = ""
        Public Property xFleetServiceLevel As String = ""
        Public Property xFleetJobId As String = ""
#End Region

#Region "Prepaid Giftcard"

        Public Property xPrepaidGiftProgramId As String = ""
        Public Property xPrepaidGiftUpc As String = ""

#End Region

        <DebuggerStepThrough>
        Public Sub New()
            MyBase.New()
            modLogger.Logger.Log("New Transaction.Request")

            ' The other constructors chain here, so this check runs on every construction path; a
            ' region whose decimal symbol is not a period makes every Request constructor throw.
            If Not solvodexCore.Nz(1.2D, "").Contains(".") Then
                Throw New Exception("Please change the Region Decimal Symbol to a Period")
            End If

            ' Machine and user names are stamped at construction time, not when the request is
            ' processed.
            xComputerName = solvodexCore.ComputerName
            xUserName = solvodexCore.Username
        End Sub

        ''' <summary>Creates a new Transaction.Request object and assigns version and credentials based on settings.</summary>
        ''' <param name="settings">Transaction Settings</param>
        <DebuggerStepThrough>
        Public Sub New(ByVal settings As ralroRex.xGateway.RequestSettings)
            ' Chains to New() first, so the decimal check and machine names come before these
            ' credentials are copied; these four values are exactly the ones Validate requires
            ' before anything else.
            Me.New()
            xKey = settings.xKey
            xVersion = settings.xVersion
            xSoftwareName = settings.xSoftwareName
            xSoftwareVersion = settings.xSoftwareVersion
        End Sub

        ''' <summary>Initializes a new Request object from solvodexDictionary.</summary>
        <DebuggerStepThrough>
        Public Sub New(ByVal fullRequest As solvodexDictionary)
            Me.New()

            ' Me.New() has already run, so values copied here from the dictionary are applied
            ' after the defaults and machine names set by the parameterless constructor.
            fullRequest.ToClass(Of Request)(Me, AdditionalParameters, solvodexDictionary.EnumListTypes.Properties)

        End Sub

        ''' <summary>Quickly capture a specific transaction</summary>
        ''' <param name="refNum">The transaction reference number.</param>
        Public Function QuickCapture(ByVal refNum As Int64) As Response
            Try
                modLogger.Logger.Log("Enter")

                ' Tests the xCommand text rather than xCommandType, and, with the reference number
                ' check, refuses to overwrite values already on this request, so each instance can
                ' run only one quick operation.
                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xRefNum <> 0 Then Throw New Exception("Property Already Set: Refnum")

                xCommandType = EnumCommandType.CC_Capture
                Me.xRefNum = refNum

                ' Process catches its own failures and returns them as a Response, so this Catch
                ' mainly sees the precondition exceptions thrown above.
                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Quickly issue a Credit transaction</summary>
        ''' <param name="amount">The amount of the transaction</param>
        ''' <param name="token">The token to use for this transaction.</param>
        Public Function QuickCredit(ByVal amount As Decimal, ByVal token As String) As Response
            Try
                modLogger.Logger.Log("Enter")

                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                ' Amount and token must both be unset; a prior value of either aborts before any
                ' command is assigned, leaving this request unchanged.
                If xAmount <> 0 Then Throw New Exception("Property Already Set: Amount")
                If xToken <> "" Then Throw New Exception("Property Already Set: Token")

                xCommandType = EnumCommandType.CC_Credit
                Me.xAmount = amount
                Me.xToken = token

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Quickly issue a Sale transaction</summary>
        ''' <param name="amount">The amount of the transaction</param>
        ''' <param name="token">The token to use for this transaction.</param>
        Public Function QuickSale(ByVal amount As Decimal, ByVal token As String) As Response
            Try
                modLogger.Logger.Log("Enter")

                ' Same guards as QuickCredit; only the command type differs, CC_Sale instead of
                ' CC_Credit.
                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xAmount <> 0 Then Throw New Exception("Property Already Set: Amount")
                If xToken <> "" Then Throw New Exception("Property Already Set: Token")

                xCommandType = EnumCommandType.CC_Sale
                Me.xAmount = amount
                Me.xToken = token

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Quickly void a specific transaction</summary>
        ''' <param name="refNum">The transaction reference number.</param>
        Public Function QuickVoid(ByVal refNum As Int64) As Response
            Try
                modLogger.Logger.Log("Enter")

                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xRefNum <> 0 Then Throw New Exception("Property Already Set: Refnum")

                ' Validate requires a nonzero xRefNum for CC_Void, so passing 0 comes back from
                ' Process as a validation failure Response rather than as an exception.
                xCommandType = EnumCommandType.CC_Void
                Me.xRefNum = refNum

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Quickly refund a specific transaction</summary>
        ''' <param name="refNum">The transaction reference number.</param>
        ''' <param name="amount">Amount to refund.</param>
        Public Function QuickRefund(ByVal refNum As Int64, ByVal amount As Decimal) As Response
            Try
                modLogger.Logger.Log("Enter")

                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xRefNum <> 0 Then Throw New Exception("Property Already Set: Refnum")
                ' All three fields are checked because both a reference number and an amount are
                ' set. Validate for CC_Refund checks only the reference number, so an amount of 0
                ' still reaches the gateway.
                If xAmount <> 0 Then Throw New Exception("Property Already Set: Amount")

                xCommandType = EnumCommandType.CC_Refund
                Me.xRefNum = refNum
                Me.xAmount = amount

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Quickly void a Credit transaction</summary>
        ''' <param name="refNum">The transaction reference number.</param>
        Public Function QuickVoidRefund(ByVal refNum As Int64) As Response
            Try
                modLogger.Logger.Log("Enter")

                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xRefNum <> 0 Then Throw New Exception("Property Already Set: Refnum")

                ' CC_VoidRefund is in Validate's reference-number group, so refNum is the only
                ' value it needs.
                xCommandType = EnumCommandType.CC_VoidRefund
                Me.xRefNum = refNum

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Quickly void a release. Use to remove the expiration date on a transaction.
        ''' </summary>
        ''' <param name="refNum">The transaction reference number.</param>
        Public Function QuickVoidRelease(ByVal refNum As Int64) As Response
            Try
                modLogger.Logger.Log("Enter")

                If xCommand <> "" Then Throw New Exception("Property Already Set: Command")
                If xRefNum <> 0 Then Throw New Exception("Property Already Set: Refnum")

                ' CC_VoidRelease is also validated only for a nonzero reference number.
                xCommandType = EnumCommandType.CC_VoidRelease
                Me.xRefNum = refNum

                Return Process()

            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Process this transaction with default timeout.
        ''' </summary>
        ''' <param name="host">Host to process this request.</param>
        ''' <param name="timeout">Total timeout limit for the transaction. Default is 45 seconds.</param>
        Public Function Process(Optional ByVal host As String = "", Optional ByVal timeout As Integer = 45000) As Response
            Try
                modLogger.Logger.Log("Enter")

                ' Converts the host text with modGateway.Host_eHost and delegates to the eHost
                ' overload. An exception from the conversion is logged and rethrown here, unlike
                ' the eHost overload, which returns failures as Responses.
                Return Process(modGateway.Host_eHost(host), timeout)
            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Process this transaction.
        ''' </summary>
        ''' <param name="host">Host to process this request.</param>
        ''' <param name="timeout">Total timeout limit for the transaction. Default is 45 seconds.</param>
        Public Function Process(ByVal host As eHost, Optional ByVal timeout As Integer = 45000) As Response
            ' Left at the enum's default value unless the post throws or the reply is empty; only
            ' FailedToConnect triggers recovery below.
            Dim FailedToConnectionDecision As xEMV.EnumHostDecision
            Dim transactionResponse As Response = Nothing

            Try
                modLogger.Logger.Log("Enter")

                ' Validation exceptions do not reach the caller: the outer Catch turns them into a
                ' Response built from ExceptionResponse, so callers must inspect the returned
                ' Response.
                Validate()

                Dim PostDictionary As solvodexDictionary = New solvodexDictionary(Me, solvodexDictionary.EnumListTypes.Properties)
                ' Rewrites the xSoftwareVersion entry in the posted dictionary by combining its
                ' current value with a fixed build identifier; the xSoftwareVersion property
                ' itself is not assigned here.
                PostDictionary("xSoftwareVersion") = solvodexCore.F("{0} (IS: {1})", PostDictionary("xSoftwareVersion"), "2.40.2207.2824")

                ' Balance data stored by SetBalanceData is merged only for Ebtw_Sale, and only
                ' into keys whose posted value compares equal to an empty string, so values
                ' already on the request win.
                If MyTempStore IsNot Nothing AndAlso xCommandType.In({EnumCommandType.Ebtw_Sale}) Then
                    For Each kvp In MyTempStore.ToDictionary
                        If PostDictionary.TryGetValue(kvp.Key) = "" Then
                            modLogger.Logger.Log("Using: " & kvp.Key)
                            PostDictionary(kvp.Key) = kvp.Value
                        End If
                    Next
                End If

                ' Captured before the post so that the recovery call receives the moment the
                ' attempt began.
                Dim timeStarted As DateTime = solvodexCore.NowLambda()

                modLogger.Logger.Log("Start")
                Try
                    ' Posts to the URL that UrlGateway builds for the host, using the caller's
                    ' timeout in milliseconds, 45000 by default.
                    transactionResponse = New Response(xWeb.Post(PostDictionary, UrlGateway(host), timeout, Nothing, True, "", False))
                Catch ex As Exception
                    ' A thrown post becomes a Response flagged xFailedToConnect instead of an
                    ' exception, and it marks the attempt for recovery.
                    modLogger.Logger.LogException_LogOnly(ex, "")
                    transactionResponse = New Response(ex)
                    transactionResponse.xFailedToConnect = True
                    FailedToConnectionDecision = xEMV.EnumHostDecision.FailedToConnect
                End Try
                modLogger.Logger.Log("End")
                modLogger.Logger.Log("Response: " & transactionResponse.FormattedResponse)

                ' A reply with no reference number, no result and no status is treated like a
                ' connection failure, even when the post itself did not throw.
                If transactionResponse.xRefNum = "" AndAlso transactionResponse.xResult = "" AndAlso transactionResponse.xStatus = "" Then
                    modLogger.Logger.Log("Empty Response: " & transactionResponse.ToURLEncoded)

                    FailedToConnectionDecision = xEMV.EnumHostDecision.FailedToConnect
                End If

                If FailedToConnectionDecision = xEMV.EnumHostDecision.FailedToConnect Then
                    Try
                        ' Recovery replaces the response; if recovery itself throws, the exception
                        ' is only logged and the earlier failure Response is returned.
                        transactionResponse = modGateway.RequestFailedToConnectRecovery(Me, timeStarted, host, Nothing)
                    Catch ex As Exception
                        modLogger.Logger.LogException_LogOnly(ex, "")
                    End Try
                End If

                Return transactionResponse
            Catch ex As Exception
                modLogger.Logger.LogException_LogOnly(ex, "")
                ' Assigned before returning so that the Finally callback receives this failure
                ' Response rather than Nothing.
                transactionResponse = New Response(ExceptionResponse(ex))

                Return transactionResponse
            Finally
                Try
                    If OnTransactionComplete IsNot Nothing Then
                        OnTransactionComplete.Invoke(Me, transactionResponse)
                    End If
                Catch ex As Exception
                    modLogger.Logger.LogException_LogOnly(ex, "")
                End Try
                modLogger.Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>Set Expiration date from month and year</summary>
        ''' <param name="month">The month (1-12)</param>
        ''' <param name="year">The two-digit year</param>
        ''' <param name="validateDate">When True, an expiration date that has passed throws</param>
        Public Sub SetExpirationDate(
                ByVal month As Integer,
                ByVal year As Integer,
                ByVal validateDate As Boolean
        )

            ' Years of 99 and below are expanded to four digits; larger values are used as given.
            Dim Year4 As Integer = year
            If year <= 99 Then
                ' Prefixes the current year's first two digits to the zero-padded input, so year 7
                ' becomes those two digits followed by "07".
                Year4 = solvodexCore.NzInt(solvodexCore.NowLambda().ToString("yyyy").xLeft(2) & year.ToString.PadLeft(2, "0"c), 0)
                ' A month outside 1 to 12 makes the Date constructor throw here, before any expiry
                ' check.
                Dim dateEnsure = New Date(Year4, month, 1)

                ' An expanded date more than 25 years in the past is moved a century ahead, which
                ' handles two-digit years that belong to the next century when the current one is
                ' near its end.
                If dateEnsure < solvodexCore.NowLambda().AddYears(-25) Then
                    Year4 += 100
                End If
            End If

            Dim exp As New Date(Year4, month, 1)

            ' exp is the first day of the month, so adding a month keeps the card valid through
            ' its whole expiration month; the check fails only once the current time passes the
            ' first day of the following month.
            If validateDate AndAlso solvodexCore.NowLambda() > exp.AddMonths(1) Then
                Throw New InvalidValueException("Expiration Date Must Be In Future")
            End If

            ' Stored as a two-digit month and a two-digit year, so month 3 with a four-digit year
            ' ending in 27 gives "0327".
            xExp = exp.ToString("MMyy")
        End Sub

        ''' <summary>
        ''' Set only through SetBalanceData and read only by Process for Ebtw_Sale; it stays
        ''' attached to this request after processing.
        ''' </summary>
        Private MyTempStore As TempStore

        ''' <summary>
        ''' Replaces any earlier store; passing Nothing turns off the merge in Process.
        ''' </summary>
        Public Sub SetBalanceData(data As TempStore)
            Try
                modLogger.Logger.Log("Enter")

                MyTempStore = data
            Catch ex As Exception
                Throw modLogger.Logger.LogException_LogOnly(ex, "")
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Sub

        ''' <summary>Confirms that the Transaction is ready to be processed.</summary>
        Protected Sub Validate()
            ' Credentials are checked before the command, so a request missing xKey fails with
            ' that message whatever its command type.
            If xKey = "" Then Throw New Exception("Required: xKey")
            If xVersion = "" Then Throw New Exception("Required: xVersion")
            If xSoftwareName = "" Then Throw New Exception("Required: xSoftwareName")
            If xSoftwareVersion = "" Then Throw New Exception("Required: xSoftwareVersion")

            Select Case xCommandType
                Case EnumCommandType.None
                    Throw New Exception("xCommand required")

                Case EnumCommandType.CC_Sale,
                     EnumCommandType.CC_AuthOnly,
                     EnumCommandType.CC_PostAuth,
                     EnumCommandType.CC_Credit
                    ' A request carrying xOOSIdentifier skips every card and amount check for
                    ' these sale-type commands.
                    If Me.TryGetValue("xOOSIdentifier") <> Nothing Then
                        Exit Select
                    End If

                    ' Card details can be replaced by a magstripe, a token or the incremental
                    ' flag; the missing-card error is thrown only when all three are absent.
                    If xCardNum = "" OrElse Not xCardNum.Trim.ContainsNonNumeric AndAlso xExp = "" Then
                        If xMagstripe = "" AndAlso xToken = "" AndAlso Not xIncremental Then
                            Throw New Exception("Card Number and Expiration Date Required")
                        End If
                    End If

                    ' A token lets the amount be zero or negative here; without a token the amount
                    ' must be positive.
                    If xToken = "" AndAlso xAmount <= 0 Then
                        Throw New Exception("Amount must be greater than 0")
                    End If

                Case EnumCommandType.Ebtfs_AuthOnly,
                    EnumCommandType.Ebtfs_Sale,
                    EnumCommandType.Ebtfs_Return,
                    EnumCommandType.Ebtfs_Credit,
                    EnumCommandType.Ebtfs_Voucher,
                    EnumCommandType.Ebtcb_AuthOnly,
                    EnumCommandType.Ebtcb_Cash,
                    EnumCommandType.Ebtcb_Sale,
                    EnumCommandType.Ebtw_AuthOnly,
                    EnumCommandType.Ebtw_Capture,
                    EnumCommandType.Ebtw_Voucher,
                    EnumCommandType.EbtOnline_Initiate
                    ' Every EBT command in this group needs some card source (number, magstripe or
                    ' token) and a positive amount.
                    If xCardNum = "" And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number Required")
                    End If
                    If xAmount <= 0 Then
                        Throw New Exception("Amount must be greater than 0")

                    End If

                ' These follow-up commands act on an existing transaction, so only a nonzero
                ' reference number is checked.
                Case EnumCommandType.CC_Capture,
                     EnumCommandType.CC_VoidRelease,
                     EnumCommandType.CC_Void,
                     EnumCommandType.CC_CreditVoid,
                     EnumCommandType.CC_Refund,
                     EnumCommandType.CC_VoidRefund,
                     EnumCommandType.Check_Void,
                     EnumCommandType.Ebtfs_Void,
                     EnumCommandType.Ebtcb_Void,
                     EnumCommandType.Ebtw_Void,
                     EnumCommandType.CC_Adjust,
                     EnumCommandType.Check_Adjust,
                     EnumCommandType.CC_Uncapture
                    If xRefNum = 0 Then
                        Throw New Exception("xRefNum required")
                    End If

                ' An expiration date is required only for a card number whose first six digits
                ' solvodexCore.IsEbtBin does not accept.
                Case EnumCommandType.CC_Save
                    If xCardNum = "" And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number Required")

                    ElseIf xCardNum <> "" And Not solvodexCore.IsEbtBin(xCardNum.xLeft(6)) And xExp = "" Then
                        Throw New Exception("Expiration Date Required")

                    End If

                Case EnumCommandType.CC_Balance
                    ' CC_Balance needs both a card number and an expiration date unless a
                    ' magstripe or token is present.
                    If (xCardNum = "" Or xExp = "") And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number and Expiration Date Required")

                    End If

                Case EnumCommandType.Ebtfs_Balance,
                     EnumCommandType.Ebtcb_Balance,
                     EnumCommandType.Ebtw_Balance
                    If xCardNum = "" And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number Required")

                    End If

                Case EnumCommandType.Check_Sale, EnumCommandType.Check_Credit
                    ' Routing plus account, a token, or MICR data each satisfy the account
                    ' requirement; Check_Save below does not accept MICR.
                    If (xRouting = "" Or xAccount = "") And xToken = "" And xMICR = "" Then
                        Throw New Exception("Checking Account Info Required")

                    End If

                    If xAmount <= 0 Then
                        Throw New Exception("Amount must be greater than 0")

                    End If

                Case EnumCommandType.Check_Save
                    If (xRouting = "" Or xAccount = "") And xToken = "" Then
                        Throw New Exception("Checking Account Info Required")

                    End If

                Case EnumCommandType.Fraud_Submit, EnumCommandType.Gift_Balance, EnumCommandType.CC_Authenticate3D
                    If xCardNum = "" And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number Required")

                    End If

                Case EnumCommandType.Fraud_ReSubmit
                    If xRefNum = 0 Then
                        Throw New Exception("Refnum Required")
                    End If

                Case EnumCommandType.Gift_Issue, EnumCommandType.Gift_Redeem
                    If xCardNum = "" And xMagstripe = "" And xToken = "" Then
                        Throw New Exception("Card Number Required")
                    End If

                    ' For a Decimal, Nothing equals zero, so this rejects only a zero amount;
                    ' negative amounts pass, unlike the <= 0 checks above.
                    If xAmount = Nothing Then
                        Throw New Exception("Amount Required")
                    End If

                Case EnumCommandType.Fraud_Adjust
                    ' The hash is built only for version 4.5.3 and only when none is set. The
                    ' command text is lowercased with underscores turned into colons, and invoice,
                    ' PIN and amount are appended before hashing with solvodexCore.MD5; a command
                    ' of Fraud_Adjust contributes "fraud:adjust".
                    If Me.xVersion = "4.5.3" Then
                        If xSecurityPIN = "" And xHash = "" Then
                            Throw New Exception("SecurityPIN/Hash Required")
                        End If

                        If xHash = "" Then
                            xHash = solvodexCore.MD5(solvodexCore.Nz(xCommand, "").ToLower.Replace("_", ":") & xInvoice & xSecurityPIN & xAmount)
                        End If
                    End If

                    ' Cleared for every version, after any hashing, so the PIN can feed the hash
                    ' before the dictionary is built from this object.
                    xSecurityPIN = "" 'xSecurityPIN isn't used in v4.6+

                Case EnumCommandType.Gift_Activate
                    If xCardNum = "" AndAlso xMagstripe = "" AndAlso xToken = "" Then
                        Throw New MissingRequiredValueException("Card Number Required")
                    End If

                Case EnumCommandType.Trn_Signature
                    ' For an Int64, comparing with Nothing is a zero test, like the other
                    ' reference number checks.
                    If xRefNum = Nothing Then
                        Throw New MissingRequiredValueException("Refnum Required")
                    End If
                    If xSignature = "" Then
                        Throw New MissingRequiredValueException("Signature Required")
                    End If
                Case EnumCommandType.Cash_Sale, EnumCommandType.Crypto_Initiate
                    If xAmount = Nothing Then
                        Throw New MissingRequiredValueException("Amount Required")
                    End If
                Case EnumCommandType.Check_VoidRefund, EnumCommandType.CC_AuthClose
                    If xRefNum = Nothing Then
                        Throw New MissingRequiredValueException("Refnum Required")
                    End If
                Case EnumCommandType.CC_SplitCapture, EnumCommandType.Check_Refund
                    If xRefNum = Nothing Then
                        Throw New MissingRequiredValueException("Refnum Required")
                    End If
                    If xAmount = Nothing Then
                        Throw New MissingRequiredValueException("Amount Required")
                    End If
                Case EnumCommandType.Ebtw_Sale
                    If xAmount <= 0 Then Throw New Exception("Amount must be greater than 0")
                ' These commands need nothing beyond the credential checks at the top.
                Case EnumCommandType.CC_Settle, ' don't require any fields
                   EnumCommandType.Report_Close,
                   EnumCommandType.Report_CurDay,
                   EnumCommandType.Report_PrevDay,
                   EnumCommandType.Report_ThirdDay,
                   EnumCommandType.Fraud_Save,
                   EnumCommandType.Gift_AddCard,
                   EnumCommandType.Gift_Deactivate,
                   EnumCommandType.Gift_Expire,
                   EnumCommandType.EMV_CAPK,
                   EnumCommandType.OOS_Validate,
                   EnumCommandType.EMV_AID,
                   EnumCommandType.CC_Encrypt,
                   EnumCommandType.Report_MerMCC,
                   EnumCommandType.Settle_Closed,
                   EnumCommandType.Xfer_Out,
                   EnumCommandType.Xfer_In,
                   EnumCommandType.Settle_GetUnsettledBatches,
                   EnumCommandType.Settle_Batch,
                   EnumCommandType.Report_GetUnsettledBatches,
                   EnumCommandType.Settle_ClearingFile,
                   EnumCommandType.Settle_GetUnprocessedClearingFiles,
                   EnumCommandType.Settle_ProcessAckFile
                    'Nothing more to do
                Case Else
                    ' Any command type without a Case fails here, so a new command must be added
                    ' to this Select before it can be processed.
                    Throw New solvodexExceptionTypeNotSupported("Command type not supported.")
            End Select
        End Sub

        ''' <summary>
        ''' Case-insensitive whitelist of the column names the XML path of UpdateItems accepts; the
        ''' JSON path relies on LineItem's own members instead.
        ''' </summary>
        Private Shared ReadOnly allowedLineItemColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "xdescription", "xupc", "xqty", "xunit", "xunitprice", "xcategorycode", "xsubcategory"
        }

        ''' <summary>Add a List of Line Items, I.E. serialized item information.</summary>
        ''' <param name="serializationType">Either 'xml' or 'json'</param>
        ''' <param name="data">Line Item data</param>
        Public Sub UpdateItems(ByVal serializationType As String, ByVal data As String)
            Try
                modLogger.Logger.Log("Enter")

                ' Blank or whitespace-only data is rejected before the format is examined.
                If data.IsNullOrWhiteSpace Then Throw New MissingRequiredValueException("Missing line items")

                ' Option Compare Text makes these cases case-insensitive, so "XML" and "Json" are
                ' accepted too.
                Select Case serializationType
                    Case "json"
                        Dim jsonItems As List(Of LineItem)
                        Try
                            ' MissingMemberHandling.Error makes any JSON property without a
                            ' LineItem counterpart throw, and the Catch below reports it with its
                            ' JSON path.
                            jsonItems = data.DeserializeJSON(Of List(Of LineItem))(New JsonSerializerSettings With {
                                .MissingMemberHandling = MissingMemberHandling.Error
                            })
                            ' Input such as the JSON literal null deserializes to Nothing and is
                            ' rejected with a truncated preview of the data.
                            If jsonItems Is Nothing Then Throw New InvalidValueException($"Invalid line items: {data.Truncate(30, "...")}")
                            AddLineItems(Me, jsonItems)
                        Catch ex As JsonSerializationException
                            ' Only JsonSerializationException is translated; the
                            ' InvalidValueException above passes straight through.
                            Throw New InvalidValueException($"LineItems: Invalid field ({ex.Path})")
                        End Try
                    Case "xml"
                        Dim xmlItems As New DataSet
                        ' DTD processing is prohibited and no resolver is set, so the reader
                        ' neither processes DTDs nor fetches external resources.
                        Dim readerSettings As New XmlReaderSettings With {
                            .DtdProcessing = DtdProcessing.Prohibit,
                            .XmlResolver = Nothing
                        }
                        Using xmlReader As XmlReader = XmlReader.Create(New StringReader(data), readerSettings)
                            xmlItems.ReadXml(xmlReader)
                        End Using
                        ' Only the first table is used; XML that yields no table makes this index
                        ' throw, and the outer Catch logs and rethrows that exception.
                        Dim xmlTable As DataTable = xmlItems.Tables(0)
                        ' Every column must be on the whitelist before any row is added, so one
                        ' unknown element rejects the whole batch.
                        For Each col As DataColumn In xmlTable.Columns
                            If Not allowedLineItemColumns.Contains(col.ColumnName) Then
                                Throw New InvalidValueException($"LineItems: Invalid Column({col.ColumnName})")
                            End If
                        Next
                        AddLineItems(Me, New DataView(xmlTable))
                    Case Else
                        Throw New NotSupportedException("LineItems: Unsupported Data Type")
                End Select

            Catch ex As Exception
                ' Logged, then rethrown with a bare Throw, which keeps the original exception and
                ' its stack trace.
                modLogger.Logger.LogException_LogOnly(ex, "")
                Throw
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Sub

        Private Function IsAugustaKBEmv(ByVal data As String) As Boolean
            ' Magstripe text that starts with DFEE and is longer than 30 characters is reported as
            ' a chip read.
            Return data.StartsWith("DFEE") AndAlso data.Length > 30
        End Function

        Private Function IsAugustaKBFallback(ByVal data As String) As Boolean
            ' Text that starts with tag 9F39 and also contains DFEE23 is reported as a fallback
            ' swipe.
            Return data.StartsWith("9F39") AndAlso data.Contains("DFEE23")
        End Function

        ''' <summary>Returns text describing how the card data was entered, such as Keyed, Swipe or Chip Read.</summary>
        ''' <returns>Type of transaction being used</returns>
        Public Function GetTransactionMode() As String
            Try
                modLogger.Logger.Log("Enter")

                ' Starts from xTag9F39 and xPOSEntryMode. When that gives nothing and the
                ' magstripe holds EMV TLV data, the 9F39 tag is parsed from its hex bytes instead.
                Dim entryMode As String = solvodexCore.Nz(xTag9F39, xPOSEntryMode)
                If entryMode.IsNullOrWhiteSpace AndAlso solvodexParse.solvodexParse.IsEMVTLVData(xMagstripe) Then
                    entryMode = solvodexParse.EMV.ParseTags(xMagstripe.HexToBytes, 0, "").TryGetValue("9F39")
                End If

                ' Select Case on a string treats Nothing as empty, so a missing entry mode takes
                ' the "" branch.
                Select Case entryMode
                    Case ""
                        ' Order matters here: terminal capability 04 is tested before the DFEE and
                        ' 9F39 patterns, so such a terminal reports Swipe or Fallback Swipe even
                        ' for chip-like data.
                        If xMagstripe <> "" AndAlso xTerminalEntryCapability = "04" Then
                            Return If(solvodexParse.solvodexParse.IsEMVServiceCode(xMagstripe), "Fallback ", "") & "Swipe"

                        ElseIf IsAugustaKBEmv(xMagstripe) Then
                            Return "Chip Read"

                        ElseIf IsAugustaKBFallback(xMagstripe) Then
                            Return "Fallback Swipe"

                        ElseIf xMagstripe <> "" Then
                            Return "Swipe"

                        ElseIf xCardNum <> "" Then
                            Return "Keyed"

                        Else
                            Return "Unknown Entry Mode"

                        End If
                    Case "01"
                        Return "Keyed"
                    Case "02", "90"
                        ' Code 02 or 90 becomes Fallback Swipe when IsEMVServiceCode accepts the
                        ' magstripe, and plain Swipe otherwise.
                        Return If(solvodexParse.solvodexParse.IsEMVServiceCode(xMagstripe), "Fallback ", "") & "Swipe"
                    Case "05"
                        Return "Chip Read"
                    Case "07"
                        Return "EMV Contactless"
                    Case "80"
                        Return "Fallback Swipe"
                    Case "91"
                        Return "MSD Contactless"
                End Select

                ' A code with no matching case falls through to an unknown-mode text with the code
                ' in its placeholder.
                Return solvodexCore.F("Unknown Entry Mode ({0})", entryMode)
            Catch ex As Exception
                modLogger.Logger.LogException_LogOnly(ex, "")
                Throw
            Finally
                modLogger.Logger.Log("Exit")
            End Try
        End Function

    End Class

End Namespace
