' Builds the addresses of the payment gateway's endpoints and holds shared gateway helpers. Url
' maps an eHost to a base address, or to BaseUrlOverride, and appends a path; each UrlXxx function
' only supplies that path. ExceptionResponse turns a failure into a result dictionary.
' RequestFailedToConnectRecovery queries the transaction report after a lost connection to find
' out what the gateway recorded. The other helpers translate address-verification codes, put a
' platform into batch numbers and take it out again, recognise timestamp-like strings, and flatten
' line items into numbered request parameters. Option Compare Text makes every = and Select Case
' string comparison in this file case-insensitive.
Option Compare Text

Imports System.Net
Imports System.Reflection
Imports ralroRex.solvodexExtensions

Namespace xGateway
	Public Module modGateway

		''' <summary>
		''' Builds the reply sent back for a failed request rather than throwing: xResult/xStatus
		''' are "D"/Declined or "E"/Error, xError carries the message, and xFailedToConnect is added
		''' when the network call never reached the server.
		''' </summary>
		Public Function ExceptionResponse(ex As Exception) As solvodexDictionary
			Try
				Logger.Log()
				Dim response As New solvodexDictionary
				' The check matches the exact type, so a class derived from DeclinedException is
				' reported as "E"/Error, not as a decline.
				If ex.GetType Is GetType(modGateway.DeclinedException) Then
					response.Add("xResult", "D")
					response.Add("xStatus", xStatus_Declined)
				Else
					response.Add("xResult", "E")
					response.Add("xStatus", xStatus_Error)
				End If

				response.Add("xError", ex.Message)

				' The WebException can sit deeper in the chain of inner exceptions. When none is
				' found, webEx?.Status gives Nothing, the If is treated as False and no flag is
				' added.
				Dim webEx = ex.FirstInnerException(Of WebException)()
				If webEx?.Status.In(WebExceptionStatus.ConnectFailure, WebExceptionStatus.NameResolutionFailure) Then
					response.Add("xFailedToConnect", "True")
				End If
				Return response
			Catch ex2 As Exception
				' A failure while building the reply is logged, and then whatever
				' LogException_LogOnly returns is thrown.
				Throw Logger.LogException_LogOnly(ex2)
			Finally
				Logger.Log("Exit")
			End Try
		End Function

		''' <summary>
		''' Every base address ends in "/", so callers pass paths without a leading slash.
		''' </summary>
		Private Const xGatewayURL_X1 As String = "https://x1.paynode.example/"
		Private Const xGatewayURL_X2 As String = "https://x2.paynode.example/"
		Private Const xGatewayURL_B1 As String = "https://b1.paynode.example/"
		Private Const xGatewayURL_X1_GB As String = "https://x1.altroute.example/"
		Private Const xGatewayURL_B1_GB As String = "https://b1.altroute.example/"
		Private Const xGatewayURL_X1_CB As String = "https://x1.spareroute.example/"
		Private Const xGatewayURL_B1_CB As String = "https://b1.spareroute.example/"
		Private Const xGatewayURL_W8 As String = "https://w8.paynode.example/"
		Private Const xGatewayURL_LB1 As String = "https://lb1.paynode.example/"
		Private Const xGatewayURL_STG1 As String = "https://stg1.paynode.example/"
		Private Const xGatewayURL_E2 As String = "https://e2.paynode.example/"
		Private Const xGatewayURL_W2 As String = "https://w2.paynode.example/"
		Private Const xGatewayURL_W2S As String = "https://w2s.paynode.example/"
		Private Const xGatewayURL_API As String = "https://api.paynode.example/"
		Private Const xGatewayURL_DEV_API As String = "https://devapi.paynode.example/"
		Private Const xGatewayURL_TST_API As String = "https://tstapi.paynode.example/"
		Private Const xGatewayURL_CDN As String = "https://cdn.paynode.example/"
		Private Const xGatewayURL_DEV_CDN As String = "https://devcdn.paynode.example/"
		Private Const xGatewayURL_TST_CDN As String = "https://tstcdn.paynode.example/"
		Private Const xGatewayURL_OB_CDN As String = "http://ob-cdn.paynode.example/"

		Private Const xGatewayURL_OB1_59433 As String = "https://ob1.paynode.example:59443/"
		Private Const xGatewayURL_OB2_59433 As String = "https://ob2.paynode.example:59443/"
		Private Const xGatewayURL_STG1_59433 As String = "https://stg1.paynode.example:59433/"

		Private Const xGatewayURL_X1_60443 As String = "https://x1.paynode.example:60443/"
		Private Const xGatewayURL_X1_61443 As String = "https://x1.paynode.example:61443/"
		Private Const xGatewayURL_X1_62443 As String = "https://x1.paynode.example:62443/"
		Private Const xGatewayURL_STG1_60443 As String = "https://stg1.paynode.example:60443/"
		Private Const xGatewayURL_STG1_61443 As String = "https://stg1.paynode.example:61443/"

		''' <summary>
		''' Status words placed in xStatus. ExceptionResponse uses Declined and Error from this set.
		''' </summary>
		Public Const xStatus_Approved As String = "Approved"
		Public Const xStatus_Declined As String = "Declined"
		Public Const xStatus_Error As String = "Error"
		Public Const xStatus_Success As String = "Success"
		Public Const xStatus_InProgress As String = "InProgress"

		Public Const EncryptedNeo2 As String = "|EncryptedNEO2"

		Public Function UrlPax(webServer As eHost, urlType As String) As String
			' The three functions with a urlType argument add a fixed prefix before urlType; the
			' functions after them pass a fixed path with no argument.
			Return Url(webServer, F("ws/transact.asmx/{0}", urlType))
		End Function
		Public Function UrlSps(webServer As eHost, urlType As String) As String
			Return Url(webServer, F("sps.apl/{0}", urlType))
		End Function
		Public Function UrlConverge(webServer As eHost, urlType As String) As String
			Return Url(webServer, F("virtualmerchant/{0}", urlType))
		End Function
		Public Function UrlGate(webServer As eHost) As String
			Return Url(webServer, "gate")
		End Function
		Public Function UrlRl(webServer As eHost) As String
			Return Url(webServer, "rl")
		End Function
		Public Function URL_Authorize(webServer As eHost) As String
			Return Url(webServer, "authorize")
		End Function
		Public Function UrlGateway(webServer As eHost) As String
			Return Url(webServer, "gateway")
		End Function
		Public Function UrlGatewayJson(webServer As eHost) As String
			Return Url(webServer, "gatewayjson")
		End Function
		''' <summary>
		''' Every data environment resolves to the OB1 address on port 59443 (X1's address when
		''' BaseUrlOverride is set).
		''' </summary>
		Public Function UrlGatewayTls1() As String
			If Not String.IsNullOrEmpty(BaseUrlOverride) Then Return Url(eHost.X1, "gateway")
			Select Case solvodexCore.DataEnvironment
				Case Else : Return xGatewayURL_OB1_59433 & "gateway"
			End Select
		End Function
		Public Function UrlSettle(webServer As eHost) As String
			Return Url(webServer, "settle")
		End Function
		Public Function UrlGatewayAdmin(webServer As eHost) As String
			Return Url(webServer, "gatewaya")
		End Function
		Public Function UrlAdminTest(webServer As eHost) As String
			Return Url(webServer, "admintest")
		End Function
		Public Function UrlEngineAdmin(webServer As eHost) As String
			Return Url(webServer, "enginea")
		End Function
		Public Function UrlReport(webServer As eHost) As String
			Return Url(webServer, "report")
		End Function
		Public Function UrlStatus(webServer As eHost) As String
			Return Url(webServer, "status")
		End Function
		Public Function UrlData(webServer As eHost) As String
			Return Url(webServer, "data")
		End Function
		Public Function UrlVersion(webServer As eHost) As String
			Return Url(webServer, "version")
		End Function
		Public Function UrlVerify(webServer As eHost) As String
			Return Url(webServer, "verify")
		End Function

		''' <summary>
		''' Only "daily" and "hourlynew" select other paths, in any letter case. Every other
		''' interval, including an empty one, gets the hourly summary path.
		''' </summary>
		Public Function UrlEmailResponsesSummary(webServer As eHost, interval As String) As String
			If interval = "daily" Then
				Return Url(webServer, "email/responsesummary/daily")
			ElseIf interval = "hourlynew" Then
				' The "hourlynew" interval reads engine-summary log data through the logdata path
				' with an interval of "60", not through an email path.
				Return UrlGatewayLogData(webServer, "enginesummary", "60")
			Else
				Return Url(webServer, "email/responsesummary/hourly")
			End If
		End Function
		Public Function UrlGatewayLogData(webServer As eHost, logType As String, interval As String) As String
			Return Url(webServer, String.Format("logdata/{0}/{1}", logType, interval))
		End Function

		Private Function ShouldUseObUrl() As Boolean
			Return "net48" = "net40" AndAlso Not xWeb.TryConfigureTls12()
		End Function

		''' <summary>
		''' A base address that replaces every host's own address, for a gateway on this machine.
		''' It starts from the GATEWAY_BASE_URL environment variable; empty keeps the hosts' addresses.
		''' </summary>
		Public Property BaseUrlOverride As String = Environment.GetEnvironmentVariable("GATEWAY_BASE_URL")

		''' <summary>
		''' With ShouldUseObUrl False, X1 and X2 both resolve to the X2 base address; BaseUrlOverride,
		''' when set, replaces every host's address but None's.
		''' </summary>
		Public Function Url(webServer As eHost, path As String) As String
			' The override wins for every host except None. Trailing slashes are trimmed and
			' exactly one is added back, so "B/" and "B" both become "B/" followed by the path.
			If Not String.IsNullOrEmpty(BaseUrlOverride) AndAlso webServer <> eHost.None Then Return BaseUrlOverride.TrimEnd("/"c) & "/" & path

			Select Case webServer

				' X1 and X2 share one branch, and with no override both resolve to the same base
				' address.
				Case eHost.X1,
				     eHost.X2
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB1_59433 & path
					Else
						Return xGatewayURL_X2 & path
					End If

				Case eHost.X1_L : Return xGatewayURL_X1_61443 & path
				Case eHost.X1_L_STANDBY : Return xGatewayURL_X1_62443 & path
				Case eHost.STG1_L : Return xGatewayURL_STG1_61443 & path

				Case eHost.B1
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB2_59433 & path
					Else
						Return xGatewayURL_B1 & path
					End If

				Case eHost.W5, eHost.W8
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB2_59433 & path
					Else
						Return xGatewayURL_W8 & path
					End If
				Case eHost.STG1
					ShouldUseObUrl()
					Return xGatewayURL_STG1 & path

				Case eHost.STG_A
					ShouldUseObUrl()
					Return xGatewayURL_STG1_60443 & path

				Case eHost.E2
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB2_59433 & path
					Else
						Return xGatewayURL_E2 & path
					End If

				Case eHost.W2
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB1_59433 & path
					Else
						Return xGatewayURL_W2 & path
					End If

				Case eHost.W2S
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB1_59433 & path
					Else
						Return xGatewayURL_W2S & path
					End If

				Case eHost.API : Return xGatewayURL_API & path
				Case eHost.DEV_API : Return xGatewayURL_DEV_API & path
				Case eHost.TST_API : Return xGatewayURL_TST_API & path

				Case eHost.CDN
					If ShouldUseObUrl() Then
						Return xGatewayURL_OB_CDN & path
					Else
						Return xGatewayURL_CDN & path
					End If
				Case eHost.DEV_CDN : Return xGatewayURL_DEV_CDN & path
				Case eHost.TST_CDN : Return xGatewayURL_TST_CDN & path

				Case eHost.LB1 : Return xGatewayURL_LB1 & path
				' None adds no base address, so the caller gets the bare path back as a relative
				' address.
				Case eHost.None : Return path

				Case eHost.X1_STANDBY : Return xGatewayURL_X1_60443 & path

				Case eHost.X1_GB : Return xGatewayURL_X1_GB & path
				Case eHost.B1_GB : Return xGatewayURL_B1_GB & path
				Case eHost.X1_CB : Return xGatewayURL_X1_CB & path
				Case eHost.B1_CB : Return xGatewayURL_B1_CB & path
				' A host value not listed above makes every UrlXxx call throw instead of returning
				' a guessed address.
				Case Else : Throw New NotImplementedException("Host type not supported")
			End Select

		End Function

		Public Function TryHost_eHost(host As String, ByRef result As eHost) As Boolean
			' Enum.TryParse ignores case here and also accepts numeric strings. When it returns
			' False, result holds the enum's default value.
			Return [Enum].TryParse(host, True, result)
		End Function
		Public Function Host_eHost(host As String) As eHost
			Dim webServer As eHost = Nothing
			' Text that does not parse falls back to X1, so a mistyped host name silently routes
			' to X1 instead of failing.
			If Not [Enum].TryParse(host, True, webServer) Then webServer = eHost.X1
			Return webServer
		End Function

		''' <summary>
		''' Judges by shape rather than value: the text must have the same number of characters as
		''' the current Unix time in whole seconds and share its first four characters.
		''' </summary>
		Public Function IsUNIXTimestamp(value As String) As Boolean
			If value = "" Then Return False

			' Whole seconds since 1970-01-01 UTC, turned into text so its length and leading
			' characters can be compared.
			Dim now = Nz(NzInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, 0))
			' For example, when the current count has ten digits, a nine-digit value fails, and so
			' does a ten-digit value that differs within its first four characters.
			Return value.Length = now.Length AndAlso xLeft(value, 4) = xLeft(now, 4)
		End Function
		''' <summary>
		''' Applies the same shape test as IsUNIXTimestamp to .NET ticks from NowLambda, but
		''' compares five leading characters.
		''' </summary>
		Public Function IsTick(value As String) As Boolean
			If value = "" Then Return False

			Dim now = NowLambda.Ticks.ToString
			Return value.Length = now.Length AndAlso xLeft(value, 5) = xLeft(now, 5)
		End Function

		''' <summary>
		''' After a request lost its connection, looks up the invoice in the transaction report to
		''' rebuild the response the gateway actually recorded. It throws if nothing is found within
		''' seven attempts.
		''' </summary>
		Public Function RequestFailedToConnectRecovery(request As Transaction.Request, transactionDate As Date, host As eHost, updateStatus As Action(Of String)) As Transaction.Response
			Try
				Logger.Log()

				Dim report As Report.Request
				Dim reportResponse As Report.Response

				' The report search is keyed by invoice, so a request without one cannot be
				' recovered.
				If request.xInvoice = "" Then Throw New MissingRequiredValueException("Requires Invoice")

				' These two command types are refused outright and never looked up.
				Select Case request.xCommandType
					Case Is = EnumCommandType.CC_Balance : Throw New InvalidValueException($"Command excluded: {request.xCommand}")
					Case Is = EnumCommandType.OOS_Validate : Throw New InvalidValueException($"Command excluded: {request.xCommand}")
				End Select

				report = New Report.Request(New RequestSettings(request.xKey, "4.5.4", request.xSoftwareName, request.xSoftwareVersion))
				report.xCommandType = EnumCommandType.Report_Transactions
				report.xInvoice = request.xInvoice
				report.xFields = "xInvoice,xCardType,xEntryMethod,xExp,xErrorCode,xRefNum,xCommand,xName,xMaskedCardNumber," &
												 "xToken,xAmount,xEnteredDate,xResponseResult,xResponseAuthCode,xResponseError,xResponseAVSCode," &
												 "xResponseCVVCode,xResponseBatch,xResponseEMVData"

				' The search window runs from 3 minutes before the transaction date to 3 hours 17
				' minutes after it.
				report.xBeginDate_Set(transactionDate.AddMinutes(-3))
				report.xEndDate_Set(transactionDate.AddMinutes(17).AddHours(3))

				reportResponse = Nothing

				' Attempt i waits three times for 2000*i ms before it queries, which is 6 s on the
				' first attempt and 42 s on the seventh. That adds up to 168 s of waiting over all
				' seven attempts, and each report call has its own 20000 timeout on top.
				For i = 1 To 7

					Try

						' The number of dots cycles from none to three as a progress cue. The
						' trailing line breaks are part of the text that updateStatus receives.
						If updateStatus IsNot Nothing Then updateStatus.Invoke(F("Validating Transaction ({0})", i) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
						Threading.Thread.Sleep(2000 * i)
						If updateStatus IsNot Nothing Then updateStatus.Invoke(F("Validating Transaction ({0}).", i) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
						Threading.Thread.Sleep(2000 * i)
						If updateStatus IsNot Nothing Then updateStatus.Invoke(F("Validating Transaction ({0})..", i) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
						Threading.Thread.Sleep(2000 * i)
						If updateStatus IsNot Nothing Then updateStatus.Invoke(F("Validating Transaction ({0})...", i) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
						reportResponse = report.Process(host, 20000)
						' Each failed check throws Exception_Info, which the inner Catch logs
						' before the loop moves on to the next attempt.
						If Not reportResponse.Approved Then Throw New Exception_Info(reportResponse.FormattedResponse)
						If reportResponse.xReportData = "" Then Throw New Exception_Info("ReportData: ''")

						Dim dv = reportResponse.xReportData.JsonToDataView
						If dv.Count = 0 Then Throw New Exception_Info("Rows: 0")
						' Voided rows are filtered out. When more than one row remains, the newest
						' xEnteredDate comes first and row 0 is used.
						dv.RowFilter = "xVoid = 0"
						If dv.Count = 0 Then Throw New Exception_Info("Rows (V): 0")
						If dv.Count > 1 Then
							dv.Sort = "xEnteredDate DESC"
						End If

						' The reply is built from the report row's columns, and then the report's
						' xResponse* fields are copied into the usual response fields.
						Dim response = New Transaction.Response(New solvodexDictionary(dv(0)))
						response.xStatus = response.TryGetValue("xResponseResult")
						' xResult is the first character of the recorded status, for example "A"
						' from "Approved".
						response.xResult = response.xStatus.xLeft(1)
						response.xError = response.TryGetValue("xResponseError")

						response.xAuthCode = response.TryGetValue("xResponseAuthCode")
						response.xAuthAmount = response.TryGetValue("xAmount")
						response.xAvsResultCode = response.TryGetValue("xResponseAVSCode")
						response.xCvvResultCode = response.TryGetValue("xResponseCVVCode")
						response.xEMVResponseData = response.TryGetValue("xResponseEMVData")
						response.xBatch = response.TryGetValue("xResponseBatch")

						' Only these four results count as a recorded outcome. Any other result
						' falls through to the next attempt.
						Select Case response.xResult
							Case "A", "S", "D", "E"
								Logger.Log("Recovery Successful")
								Return response
						End Select

					Catch ex As Exception
						Logger.LogException_LogOnly(ex)

					End Try

				Next

				Throw New Exception_Info("Recovery Attempts Failed")

			Catch ex As Exception
				Logger.LogException_LogOnly(ex)
				' A bare Throw keeps the original stack trace after the exception is logged.
				Throw

			Finally
				Logger.Log("Exit")

			End Try

		End Function

		''' <summary>
		''' Removes any earlier numbered line-item parameters, then adds one parameter per row and
		''' column. The row number, counted from 1, goes after the first character of the column
		''' name.
		''' </summary>
		Friend Sub AddLineItems(request As Transaction.Request, dv As Data.DataView)
			Try
				Logger.Log()

				Dim i As Integer

				LineItems_Remove(request)

				For i = 0 To dv.Count - 1

					With dv(i)

						For Each c As Data.DataColumn In dv.Table.Columns
							' For example, column "xSku" in the first row becomes "x1Sku". This is
							' the "x" plus digit shape that LineItems_Remove looks for.
							request.AdditionalParameters.Add(c.ColumnName.xLeft(1) & CStr(i + 1) & c.ColumnName.xMid(2), Nz(dv(i)(c.ColumnName)))
						Next

					End With

				Next

			Catch ex As Exception
				Throw Logger.LogException_LogOnly(ex)

			Finally
				Logger.Log("Exit")

			End Try

		End Sub
		''' <summary>
		''' Does the same job as the DataView overload, taking each item's keys from its
		''' ToDictionary with the item's 1-based index. Keys that already exist are overwritten.
		''' </summary>
		Friend Sub AddLineItems(request As Transaction.Request, items As IEnumerable(Of LineItem))
			Try
				Logger.Log()
				LineItems_Remove(request)
				request.AdditionalParameters.AddOrUpdateRange(Enumerable.Range(0, items.Count).SelectMany(Function(i) items.ElementAtOrDefault(i).ToDictionary(i + 1)))

			Catch ex As Exception
				Logger.LogException_LogOnly(ex)
				Throw

			Finally
				Logger.Log("Exit")

			End Try

		End Sub
		''' <summary>
		''' Strips every parameter whose key starts with lowercase "x" followed by a digit, which is
		''' the numbered shape both AddLineItems overloads produce.
		''' </summary>
		Friend Sub LineItems_Remove(request As Transaction.Request)
			Try
				Logger.Log()

				If request.AdditionalParameters.Count = 0 Then Exit Sub

				Dim i As Integer
				' The loop walks backwards so that removing a key does not shift the positions of
				' keys not yet visited.
				For i = request.AdditionalParameters.Keys.Count - 1 To 0 Step -1

					' String.StartsWith is not affected by Option Compare Text, so a key starting
					' with uppercase "X" is kept.
					If request.AdditionalParameters.Keys(i).StartsWith("x") AndAlso IsNumeric_0to9(request.AdditionalParameters.Keys(i).xMid(2, 1)) Then

						request.AdditionalParameters.RemoveIfExists(request.AdditionalParameters.Keys(i))

					End If

				Next

			Catch ex As Exception
				Throw Logger.LogException_LogOnly(ex)

			Finally
				Logger.Log("Exit")

			End Try

		End Sub

		''' <summary>
		''' Collapses three-letter codes, and a few single-letter ones, into one letter. AVS_1to3
		''' maps back only to the first code listed for each letter, so "YYA" becomes "Y" and then
		''' "YYY".
		''' </summary>
		Public Function AVS_3to1(avsResultCode As String) As String

			Select Case avsResultCode
				Case "YYY", "YYA", "YYD" : Return "Y"
				Case "NYZ" : Return "Z"
				Case "YNA", "YNY" : Return "A"
				Case "NNN", "NN" : Return "N"
				Case "YYX" : Return "X"
				Case "NYW" : Return "W"
				Case "XXR", "U", "E" : Return "R"
				Case "XXS" : Return "S"
				Case "XXG", "C", "I" : Return "G"
				Case "YYG", "M" : Return "B"
				Case "GGG" : Return "D"
				Case "YGG" : Return "P"

				' Unknown codes, including "" and codes that are already single letters such as
				' "Y", are returned unchanged.
				Case Else : Return avsResultCode
			End Select

		End Function
		''' <summary>
		''' Expands each of the twelve letters produced by AVS_3to1 into its main three-letter code.
		''' Anything else is returned as given.
		''' </summary>
		Public Function AVS_1to3(avsResultCode As String) As String

			Select Case avsResultCode
				Case "Y" : Return "YYY"
				Case "Z" : Return "NYZ"
				Case "A" : Return "YNA"
				Case "N" : Return "NNN"
				Case "X" : Return "YYX"
				Case "W" : Return "NYW"
				Case "R" : Return "XXR"
				Case "S" : Return "XXS"
				Case "G" : Return "XXG"
				Case "B" : Return "YYG"
				Case "D" : Return "GGG"
				Case "P" : Return "YGG"

				Case Else : Return avsResultCode
			End Select

		End Function

		''' <summary>
		''' Puts the platform in front of a short batch number by adding platform*100000; for
		''' example, platform 2 with batch "37" gives "200037". Platform -1, "0", "" and batch
		''' numbers of five or more characters are returned unchanged.
		''' </summary>
		Public Function CalculatedBatchNumber(platform As Int32, batchNumber As String) As String
			If platform = -1 Then Return batchNumber

			If batchNumber = "0" Or batchNumber = "" Then Return batchNumber

			If Len(batchNumber) >= 5 Then Return batchNumber

			' The multiplication is done in Int32, so a platform above 21474 overflows, and Visual
			' Basic's checked arithmetic throws OverflowException.
			Return Nz((platform * 100000) + NzInt(batchNumber, 0))
		End Function

		''' <summary>
		''' Reverses CalculatedBatchNumber by keeping the last five digits' value: "200037" becomes
		''' "37". Text that is not an integer is returned as given.
		''' </summary>
		Public Function GetBatchNumberFromCalculated(batchNumber As String) As String
			Dim n As Integer
			If Not (Integer.TryParse(batchNumber, n)) Then Return batchNumber

			Return Nz(n Mod 100000)
		End Function

		''' <summary>
		''' Takes the platform from the first character of a number with five or more characters, so
		''' "200037" gives "2". Shorter input gives "0".
		''' </summary>
		Public Function GetPlatformFromCalculatedBatch(batchNumber As String) As String
			If Len(batchNumber) < 5 Then Return "0"

			Return batchNumber.Substring(0, 1)
		End Function

		Public Class DeclinedException : Inherits System.Exception
			''' <summary>
			''' Reflection resolves to DeclinedException itself and stores that type for code that
			''' compares types.
			''' </summary>
			Public Shared CachedType As Type = MethodBase.GetCurrentMethod().DeclaringType
			Public Sub New(message As String)
				MyBase.New(message)
			End Sub
		End Class

	End Module

End Namespace
