Option Compare Text

Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports PaymentEngine.BbposEngine
Imports PaymentEngine.xTransaction
Imports PaymentEngine.Bbpos.InputRequestParser
Imports ralroRex
Imports ralroRex.xGateway
Imports System.Net.Sockets
Imports System.Net

Namespace PaymentEngine.Bbpos
''' <summary>
''' Serves payment requests that arrive as plain HTTP, HTTPS or deep link strings, and answers each
''' one with an HTTP reply, a redirect or a formatted response. Each request is parsed into a
''' solvodexDictionary and mapped onto a Request. RequestBbposTransaction then calls Process, which
''' tries the non-transaction handlers first and otherwise sends the request to
''' PaymentEngineExt.ProcessRequest. The resulting Response goes either into a 200 reply or into a
''' redirect address with the response values appended. When a request asks for xResponseViaSocket,
''' the caller gets an InProgress reply at once while a separate thread runs the transaction and
''' pushes the final status through TransactionStatusSocketServer; otherwise status updates are
''' switched off around the synchronous call. Module-wide state is PaymentSettings, which seeds keys
''' and settings, and EbtwBalanceRequest, which links a get-balance request to the set-balance
''' request that follows it.
''' </summary>
Public Module RequestProcessor

#Region "Declarations"

    ''' <summary>
    ''' Holds the standard http status header
    ''' </summary>
    Private Const Header_HTTP As String = "HTTP/1.0 200 OK"

    ''' <summary>
    ''' Holds the standard content type header
    ''' </summary>
    Private Const Header_ContentType As String = "Content-Type: text/html"

    ''' <summary>
    ''' Holds the standard connection type header
    ''' </summary>
    Private Const Header_Connection As String = "Connection: close"

    ''' <summary>
    ''' Holds the standard access control allow origin header
    ''' </summary>
    Private Const Header_AccessControlAllowOrigin As String = "Access-Control-Allow-Origin: *"

    ''' <summary>
    ''' Holds the standard access control allow methods header
    ''' </summary>
    Private Const Header_AccessControlAllowMethods As String = "Access-Control-Allow-Methods: POST, GET"

    ''' <summary>
    ''' Holds the standard access control max age header
    ''' </summary>
    Private Const Header_AccessControlMaxAge As String = "Access-Control-Max-Age: 1000"

    ''' <summary>
    ''' Holds the standard access control allow headers
    ''' </summary>
    Private Const Header_AccessControlAllowHeaders As String = "Access-Control-Allow-Headers: x-requested-with, Content-Type, origin, authorization, accept, client-security-token, cache-control"

    ''' <summary>
    ''' Holds the http header for favicon request
    ''' </summary>
    Private Const Header_Favicon As String = "HTTP/1.0 404 " & vbCrLf & vbCrLf

    ''' <summary>
    ''' Stores the previous ebtw balance request
    ''' </summary>
    Private EbtwBalanceRequest As Request

#End Region

#Region "Properties"

    ''' <summary>
    ''' When set, supplies the key and custom settings copied onto each plain HTTP request, and the
    ''' default key and software name used in GetDefaultSettingRequest; when Nothing, those values
    ''' come only from the request itself.
    ''' </summary>
    Public Property PaymentSettings As PaymentEngineExtSettingsBase

#End Region

#Region "Process Routines"


    ''' <summary>
    ''' Reads one plain HTTP request from the stream, runs it, and writes the reply back on the same
    ''' stream; the HTTPS handler also falls back to this method for its raw stream.
    ''' </summary>
    Friend Sub ProcessHttpRequestStream(networkStream As NetworkStream)
        Try
            Logger.Log("Enter")

            Dim requestString = GetHttpRequest(networkStream, PaymentSettings).ToString()

            Dim transactionRequest As New Request()
            ' These defaults are placed on the object before the parsed request fields are mapped
            ' onto it by ProcessAndCreateTransactionRequest.
            If PaymentSettings IsNot Nothing Then
                transactionRequest.CustomSettings = PaymentSettings
                transactionRequest.xKey = PaymentSettings.xKey
                transactionRequest.xSoftwareName = solvodexCore.ApplicationProductName()
                transactionRequest.Settings_Load()
            End If

            ProcessAndCreateTransactionRequest(requestString, transactionRequest, False)

            Console.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.ffff}{1}Request received: xCommand = {2}",
                                            solvodexCore.NowLambda,
                                            vbTab,
                                            transactionRequest.xCommand))

            Dim transactionResponse As xTransaction.Response = Nothing
            ' NzBool falls back to False when the field is missing, so a request without
            ' xResponseViaSocket takes the synchronous branch.
            If solvodexCore.NzBool(transactionRequest.TryGetValue("xResponseViaSocket"), False) Then
                transactionResponse = New xTransaction.Response
                transactionResponse.xStatus = Status.InProgress.ToString()
                ' The thread gets the request itself: the variable is cleared below once the answer is sent.
                Dim queuedRequest = transactionRequest
                ' The InProgress reply below is written without waiting for this thread; the
                ' transaction's final outcome reaches the client only through the status socket.
                Dim transactionThread As New Thread(New ThreadStart(Sub() ProcessBbposTransactionRequest(queuedRequest)))
                transactionThread.Start()
            Else
                ' The result goes back in this HTTP reply, so socket status updates are paused
                ' meanwhile; RequestBbposTransaction catches every exception itself, so the
                ' re-enable on the next line is reached after failures too.
                TransactionStatusSocketServer.Instance().EnableStatusUpdate = False
                transactionResponse = RequestBbposTransaction(transactionRequest)
                TransactionStatusSocketServer.Instance().EnableStatusUpdate = True
            End If

            ' The buffered writer holds the reply until Flush, which pushes the whole text onto
            ' the network stream in one go.
            Dim writer As New StreamWriter(New BufferedStream(networkStream))
            Dim responseString = GetHttpResponse(transactionRequest, transactionResponse)
            Logger.Log(solvodexCore.MaskSensitiveData(responseString.ToString()))
            writer.Write(responseString)
            writer.Flush()

            transactionRequest = Nothing
            transactionResponse = Nothing
        Catch ex As Exception
            ' The exception is logged, and the object returned by the logger is thrown on to the
            ' caller.
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub


    ''' <summary>Method builds the deep link redirect response data</summary>
    ''' <param name="transactionResponse">Response: Transaction response object</param>
    ''' <returns>String: Returns the deep link response data </returns>
    Friend Function PrepareDeepLinkResponseBuilder(transactionResponse As xTransaction.Response) As String

        Dim responseBuilder = New StringBuilder
        Dim redirectUrl As String = RedirectAddress(transactionResponse)
        If redirectUrl <> "" Then
            ' An address with a query of its own gets the reply's values added to it.
            responseBuilder.AppendLine($"{redirectUrl}{If(redirectUrl.Contains("?"), "&", "?")}{BuildRedirectResponse(transactionResponse)}")
        End If

        Return responseBuilder.ToString()

    End Function

    ''' <summary>
    ''' Produces one of three replies: a 307 redirect when the redirect address is an absolute http
    ''' or https URL, a bare 404 for a favicon request, or a 200 with CORS headers and the response
    ''' formatted in responseFormat.
    ''' </summary>
    Friend Function PrepareHttpResponseBuilder(transactionResponse As xTransaction.Response,
                                              responseFormat As PaymentEngineExt.EnumResponseFormats) As StringBuilder

        Dim responseBuilder = New StringBuilder

        Dim redirectUri As Uri = Nothing
        Dim redirectUrl As String = RedirectAddress(transactionResponse)
        ' Addresses with any other scheme, or relative ones, leave redirectUri as Nothing, so the
        ' client gets the normal 200 body instead of a redirect.
        If ValidateUrl(redirectUrl) Then
            redirectUri = New Uri(redirectUrl, UriKind.Absolute)
        End If

        If redirectUri Is Nothing Then

            If transactionResponse.AdditionalParameters.ContainsKey("favicon.ico") Then
                ' Header_Favicon already ends in a blank line, so this reply carries no body at
                ' all.
                responseBuilder.AppendLine(Header_Favicon)
            Else

                responseBuilder.AppendLine(Header_HTTP)
                responseBuilder.AppendLine(Header_ContentType)
                responseBuilder.AppendLine(Header_Connection)
                responseBuilder.AppendLine(Header_AccessControlAllowOrigin)
                responseBuilder.AppendLine(Header_AccessControlAllowMethods)
                responseBuilder.AppendLine(Header_AccessControlMaxAge)
                responseBuilder.AppendLine(Header_AccessControlAllowHeaders)
                ' The empty line ends the header block; everything after it is the HTTP body.
                responseBuilder.AppendLine("")
                Dim formattedResponse As String = PaymentEngineExt.FormattedResponse(transactionResponse, responseFormat)
                responseBuilder.AppendLine(formattedResponse)

            End If
        Else

            responseBuilder.AppendLine("HTTP/1.0 307 Temporary Redirect")
            responseBuilder.AppendLine(solvodexCore.F("Location: {0}{1}{2}", redirectUri.AbsoluteUri, If(redirectUri.Query <> "", "&", "?"), BuildRedirectResponse(transactionResponse)))
            responseBuilder.AppendLine()

        End If

        Return responseBuilder

    End Function

    ''' <summary>
    ''' HTTPS counterpart of ProcessHttpRequestStream: it decrypts through an SslStream, builds the
    ''' Request with GetTransactionRequest and writes the reply as UTF-8 bytes straight onto the SSL
    ''' stream.
    ''' </summary>
    Friend Sub ProcessHttpsRequestStream(httpsStream As NetworkStream, endPoint As System.Net.EndPoint)

        Try
            Logger.Log("Enter")

            'Build Ssl stream
            Dim sslStream As SslStream = GetSslStream(httpsStream, endPoint)

            ' The decrypted request text is parsed into a dictionary first; GetTransactionRequest
            ' then turns it into a Request using PaymentSettings.
            Dim request = ParseHttpRequest(GetHttpsRequest(sslStream).ToString())


            Dim transactionRequest As Request = GetTransactionRequest(request, PaymentSettings)
            Console.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.ffff}{1}Request received: xCommand = {2}",
                                            solvodexCore.NowLambda,
                                            vbTab,
                                            transactionRequest.xCommand))


            Dim transactionResponse As xTransaction.Response = Nothing
            ' A missing xResponseViaSocket value is replaced by "False" before conversion, so the
            ' default is the synchronous path.
            If solvodexCore.NzBool(solvodexCore.Nz(transactionRequest.TryGetValue("xResponseViaSocket"), "False"), False) Then
                transactionResponse = New xTransaction.Response With {.xStatus = Status.InProgress.ToString()}
                ' The thread gets the request itself: the variable is cleared below once the answer is sent.
                Dim queuedRequest = transactionRequest
                Dim transactionThread As New Thread(New ThreadStart(Sub() ProcessBbposTransactionRequest(queuedRequest)))
                transactionThread.Start()
            Else
                TransactionStatusSocketServer.Instance().EnableStatusUpdate = False
                transactionResponse = RequestBbposTransaction(transactionRequest)
                TransactionStatusSocketServer.Instance().EnableStatusUpdate = True
            End If


            Dim httpResponseString = GetHttpResponse(transactionRequest, transactionResponse)
            ' The reply is written unbuffered onto the SSL stream, so no flush step is needed as
            ' in the plain HTTP path.
            sslStream.Write(httpResponseString.ToString().ToBytes_UTF8())
            Logger.Log(solvodexCore.MaskSensitiveData(httpResponseString.ToString()))
            transactionRequest = Nothing
            transactionResponse = Nothing

        Catch ex As System.Security.Cryptography.CryptographicException
            ' Only a CryptographicException whose message matches this text is logged and retried
            ' as plain HTTP on the same underlying stream; every other cryptographic error is
            ' rethrown unchanged.
            If ex.Message = "The specified network password Is Not correct." & vbCrLf Then
                Logger.LogException_LogOnly(ex)
                Logger.Log("Using HTTP")
                ProcessHttpRequestStream(httpsStream)
            Else
                Throw
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' True only for absolute URIs whose scheme is http or https; Nothing, empty, relative or
    ''' custom-scheme strings all give False.
    ''' </summary>
    Public Function ValidateUrl(url As String) As Boolean
        Dim uri As Uri = Nothing
        Dim urlCreated As Boolean = Uri.TryCreate(url, UriKind.Absolute, uri)
        If urlCreated Then
            Return uri.Scheme = Uri.UriSchemeHttp OrElse
                uri.Scheme = Uri.UriSchemeHttps
        Else
            Return False
        End If
    End Function
    ''' <summary>Method processes the deep link request, creates a transaction request and stores the response</summary>
    ''' <param name="deepLinkRequest">String representation of deep link request</param>
    ''' <returns>Response : Transaction Response object</returns>
    Friend Function ExecuteDeepLinkRequest(deepLinkRequest As String, isWebviewRequest As Boolean) As xTransaction.Response

        Dim transactionRequest As New Request
        Dim transactionResponse As xTransaction.Response

        Try
            Logger.Log("Enter")
            Dim redirectURL = ""
            Dim redirectErrorURL = ""


            ProcessAndCreateTransactionRequest(deepLinkRequest, transactionRequest, True)

            If Not isWebviewRequest Then
                redirectURL = transactionRequest.AdditionalParameters.TryGetValue("xRedirectURL")
                redirectErrorURL = transactionRequest.AdditionalParameters.TryGetValue("xRedirectErrorURL")
                ' The check runs before any device work, so a missing or non-http address throws
                ' before a transaction is started; xRedirectErrorURL is not checked.
                If Not ValidateUrl(redirectURL) Then
                    Throw New InvalidValueException("xRedirectURL is not present in the request")
                End If
            End If

            ' The outcome is returned to the caller directly, so status socket updates stay off
            ' while the transaction runs.
            TransactionStatusSocketServer.Instance().EnableStatusUpdate = False

            'BBPos request
            transactionResponse = RequestBbposTransaction(transactionRequest)

            If Not isWebviewRequest Then
                transactionResponse.AdditionalParameters.Add("xRedirectUrl", redirectURL)
                transactionResponse.AdditionalParameters.Add("xRedirectErrorURL", redirectErrorURL)
                transactionRequest.AdditionalParameters.Add("xRedirectURL", redirectURL)
                transactionRequest.AdditionalParameters.Add("xRedirectErrorURL", redirectErrorURL)
            End If


            TransactionStatusSocketServer.Instance().EnableStatusUpdate = True

        Catch ex As Exception
            Logger.Log(ex.Message)
            Throw
        Finally
            Logger.Log("Exit")
        End Try


        Return transactionResponse
    End Function

    ''' <summary>Method processes the deep link request, creates a transaction request and sends the required response</summary>
    ''' <param name="deepLinkRequest">String representation of deep link request</param>
    ''' <returns>String: Returns the deep link response data </returns>
    Public Function ProcessDeepLinkRequest(deepLinkRequest As String) As String

        Dim responseString As String

        Try

            'Deep Link request
            responseString = PrepareDeepLinkResponseBuilder(ExecuteDeepLinkRequest(deepLinkRequest, False))
            Logger.Log(solvodexCore.MaskSensitiveData(responseString))
        Catch ex As Exception

            Logger.Log(ex.Message)

            'Prepare deep link error response
            responseString = PrepareDeepLinkResponseBuilder(New xTransaction.Response(ex))

            Logger.Log(solvodexCore.MaskSensitiveData(responseString))

        Finally
            Logger.Log("Exit")
        End Try

        Return responseString
    End Function

#End Region

    ''' <summary>
    ''' Webview variant: no redirect address is required, and success returns the response formatted
    ''' with JSON as the fallback format name, resolved from transactionRequest.
    ''' </summary>
    Public Function ProcessDeepLinkWebviewRequest(deepLinkRequest As String) As String
        Dim responseString As String
        Dim transactionRequest As New Request
        Try
            Logger.Log("Enter")
            Dim response = ExecuteDeepLinkRequest(deepLinkRequest, True)
            Dim responseFormat = PaymentEngineExt.ResponseFormat(transactionRequest, PaymentEngineExt.EnumResponseFormats.JSON.ToString())
            responseString = PaymentEngineExt.FormattedResponse(response, responseFormat)
            Logger.Log(solvodexCore.MaskSensitiveData(responseString))
            Return responseString
        Catch ex As Exception
            Logger.Log(ex.Message)
            Dim response = New xTransaction.Response(ex)
            ' On failure, the whole HTTP reply text, headers included, is percent-escaped with
            ' Uri.EscapeDataString and returned in place of a formatted body.
            responseString = Uri.EscapeDataString(GetHttpResponse(transactionRequest, response).ToString())
        Finally
            Logger.Log("Exit")
        End Try
        Return responseString
    End Function

#Region "Private Routines"

    ''' <summary>
    ''' Returns -1 when xDeviceTimeout is missing, empty or not an integer; for example "30" gives
    ''' 30, while "abc" or "99999999999" throws inside Integer.Parse, is logged and gives -1.
    ''' </summary>
    Private Function GetDeviceTimeoutValue(request As solvodexDictionary) As Integer
        Dim deviceTimeout As String
        Dim timeOut As Integer
        Try
            deviceTimeout = request.TryGetValue("xDeviceTimeout")
            If deviceTimeout.IsNullOrEmpty() Then
                Return -1
            End If
            timeOut = Integer.Parse(deviceTimeout)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return -1
        End Try
        Return timeOut
    End Function

    ''' <summary>
    ''' Fills the caller's Request in place; parsing follows the deep link or HTTP format as chosen
    ''' by isDeepLinkRequest.
    ''' </summary>
    Private Sub ProcessAndCreateTransactionRequest(rawRequestData As String, transactionRequest As Request, isDeepLinkRequest As Boolean)
        Dim request As solvodexDictionary
        Try
            If isDeepLinkRequest Then
                request = ParseDeepLinkRequest(rawRequestData)
            Else
                request = ParseHttpRequest(rawRequestData)
            End If
            request.ToClass(transactionRequest)
            request.ToClass(transactionRequest)

            Dim redirectURL As String = request.TryGetValue("xRedirectURL")
            Dim redirectErrorURL As String = request.TryGetValue("xRedirectErrorURL")

            ' Only a missing value is skipped; an empty string still gets added as a parameter.
            If redirectURL IsNot Nothing Then
                transactionRequest.AdditionalParameters.Add("xRedirectURL", redirectURL)
            End If

            If redirectErrorURL IsNot Nothing Then
                transactionRequest.AdditionalParameters.Add("xRedirectErrorURL", redirectErrorURL)
            End If

        Catch ex As Exception
            Logger.Log("Exception occured in ProcessAndCreateTransactionRequest" & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background thread started by the socket-response branches; because
    ''' RequestBbposTransaction turns failures into an error Response, a failed transaction is still
    ''' reported through SendStatus.
    ''' </summary>
    Private Sub ProcessBbposTransactionRequest(transactionRequest As Request)

        TransactionStatusSocketServer.Instance().EnableStatusUpdate = True
        Dim transactionStatus = BbposUtility.GetTransactionStatus(RequestBbposTransaction(transactionRequest))
        TransactionStatusSocketServer.Instance().SendStatus(transactionStatus)

    End Sub

    ''' <summary>
    ''' Wraps Process so that callers receive a Response and not an exception: an IOException
    ''' becomes an "Instance already running" error, and any other exception becomes a Response
    ''' built from it.
    ''' </summary>
    Private Function RequestBbposTransaction(transactionRequest As Request) As xTransaction.Response

        Dim transactionResponse As xTransaction.Response = Nothing

        Try


            transactionResponse = Process(transactionRequest)

        Catch ioEx As IOException
            Logger.LogException_LogOnly(ioEx)
            transactionResponse = New xTransaction.Response(New Exception("Instance already running"))
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            transactionResponse = New xTransaction.Response(ex)
        End Try

        Return transactionResponse

    End Function

    ''' <summary>
    ''' Builds a new Request that carries only identity fields; for example, with settings of Type
    ''' "BBP" the software name is the product name plus "_BBP", any other Type gives the bare
    ''' product name, and a key on the request wins over the settings key.
    ''' </summary>
    Private Function GetDefaultSettingRequest(request As Request) As Request
        Dim requestCopy = New Request
        If PaymentSettings IsNot Nothing Then
            requestCopy.xKey = solvodexCore.Nz(request.xKey, PaymentSettings.xKey)
            requestCopy.xSoftwareName = solvodexCore.ApplicationProductName & If(PaymentSettings.Type = "BBP", "_" & PaymentSettings.Type, "")
            requestCopy.xSoftwareVersion = solvodexCore.ApplicationVersion
        Else
            requestCopy.xKey = solvodexCore.Nz(request.xKey, "")
            requestCopy.xSoftwareName = request.xSoftwareName
            requestCopy.xSoftwareVersion = request.xSoftwareVersion
        End If
        requestCopy.xVersion = request.xVersion
        Return requestCopy
    End Function


    ''' <summary>
    ''' Runs one request: non-transaction commands are answered by ProcessNonTransactionRequests,
    ''' and a Nothing result from it means the request goes on as a payment transaction.
    ''' </summary>
    Private Function Process(request As Request) As xTransaction.Response

        Dim transactionResponse As xTransaction.Response
        Dim defaultSettingRequest As Request
        Dim redirectURL As String
        Dim redirectErrorURL As String

        Try
            Logger.Log("Enter")

            'Process Non-Transaction request xType                
            transactionResponse = ProcessNonTransactionRequests(request)

            If transactionResponse Is Nothing Then
                ' A get-balance request is saved; an immediately following set-balance request is
                ' merged into it, and the saved request is processed instead. Any other command
                ' clears the saved request, so the pairing only spans back-to-back calls.
                If request.xCommandType = EnumCommandType.getEBTWbalance Then
                    EbtwBalanceRequest = request
                ElseIf request.xCommandType = EnumCommandType.setEBTWbalance AndAlso EbtwBalanceRequest IsNot Nothing Then
                    ' The set request's fields are written onto the saved get request through a
                    ' dictionary round trip; the saved request, flagged UsingEbtwBalance, is what
                    ' gets processed from here on.
                    request.ToDictionary.ToClass(EbtwBalanceRequest)
                    request = EbtwBalanceRequest
                    request.AdditionalParameters.Add("UsingEbtwBalance", "1")
                    EbtwBalanceRequest = Nothing
                Else
                    EbtwBalanceRequest = Nothing
                End If

                ' Both month and year must be present before the expiration date is set; with only
                ' one of them, the date is left untouched.
                If request.AdditionalParameters.ContainsKey("ccExpMonth") AndAlso request.AdditionalParameters.ContainsKey("ccExpYear") Then
                    request.SetExpirationDate(solvodexCore.NzInt(request.TryGetValue("ccExpMonth")), solvodexCore.NzInt(request.TryGetValue("ccExpYear")), True)
                End If
                defaultSettingRequest = GetDefaultSettingRequest(request)
                'process Transaction request
                transactionResponse = PaymentEngineExt.ProcessRequest(request, defaultSettingRequest)
            End If

            redirectURL = request.TryGetValue("xRedirectURL")
            ' In VB a Nothing string compares equal to "", so a missing address is skipped here as
            ' well as an empty one.
            If redirectURL <> "" Then
                transactionResponse.AdditionalParameters.Add("xRedirectURL", redirectURL)
            End If

            redirectErrorURL = request.TryGetValue("xRedirectErrorURL")
            If redirectErrorURL <> "" Then
                transactionResponse.AdditionalParameters.Add("xRedirectErrorURL", redirectErrorURL)
            End If

            Return transactionResponse

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return New xTransaction.Response(ex)
        Finally
            ' Cleanup runs after success and after failure, on whichever request was processed,
            ' which may be the saved balance request.
            TransactionCleanUp(request)
            Logger.Log("Exit")
        End Try

    End Function

#End Region

End Module

''' <summary>
''' Per-connection holder for socket reads: the socket, a byte buffer and the text collected so far.
''' Because VB array declarations give the upper bound, buffer(bufferSize) has bufferSize + 1
''' elements.
''' </summary>
Public Class StateObject

    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public Const bufferSize As Integer = 256
    ' Receive buffer.
    Public buffer(bufferSize) As Byte
    ' Received data string.
    Public sb As New StringBuilder
End Class
End Namespace
