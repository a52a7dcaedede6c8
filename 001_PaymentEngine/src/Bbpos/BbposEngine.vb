Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports PaymentEngine.Bbpos
Imports PaymentEngine.xTransaction
Imports ralroRex

Namespace PaymentEngine
''' <summary>
''' The HTTP side of the local request path: reads a request from the client's stream, turns it
''' into a transaction request, and writes the answer back as HTTP.
''' </summary>
Friend Module BbposEngine

    ''' <summary>
    ''' The server certificate for HTTPS, kept with the engine's other files.
    ''' </summary>
    Private Const CertificateFileName As String = "PaymentEngine.pfx"

    ''' <summary>Reads one HTTP request from a plain connection.</summary>
    ''' <param name="settings">Stream_Read_Wait is the pause between reads while the request is incomplete</param>
    Friend Function GetHttpRequest(networkStream As NetworkStream, settings As PaymentEngineExtSettingsBase) As StringBuilder
        Return ReadHttpMessage(networkStream, If(settings, New PaymentEngineExtSettingsBase).Stream_Read_Wait)
    End Function

    ''' <summary>Reads one HTTP request from an encrypted connection.</summary>
    Friend Function GetHttpsRequest(sslStream As SslStream) As StringBuilder
        Return ReadHttpMessage(sslStream, If(RequestProcessor.PaymentSettings, New PaymentEngineExtSettingsBase).Stream_Read_Wait)
    End Function

    ''' <summary>
    ''' Reads until the headers are complete and the body holds Content-Length bytes, or the
    ''' client stops sending.
    ''' </summary>
    Private Function ReadHttpMessage(stream As Stream, readWait As Integer) As StringBuilder
        Dim message As New MemoryStream
        Dim buffer(4095) As Byte
        Do
            Dim count = stream.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            message.Write(buffer, 0, count)

            ' One character per byte, so the header's end is found at its byte offset.
            Dim text = Encoding.GetEncoding(28591).GetString(message.ToArray)
            Dim headerEnd = text.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
            If headerEnd >= 0 Then
                Dim lengthMatch = RegularExpressions.Regex.Match(text.Substring(0, headerEnd), "^Content-Length:\s*(\d+)", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Multiline)
                Dim bodyLength = If(lengthMatch.Success, CInt(lengthMatch.Groups(1).Value), 0)
                If message.Length - (headerEnd + 4) >= bodyLength Then Exit Do
            End If
            Thread.Sleep(readWait)
        Loop
        Return New StringBuilder(Encoding.UTF8.GetString(message.ToArray))
    End Function

    ''' <summary>
    ''' The request's values: the query of the request line and a form body, both URL-encoded.
    ''' A request for the browser's icon gives only the key "favicon.ico", and a browser's preflight
    ''' (OPTIONS), which asks whether the access headers allow the request, only "OPTIONS".
    ''' </summary>
    Friend Function ParseHttpRequest(rawRequest As String) As solvodexDictionary
        Logger.Log(solvodexCore.MaskSensitiveData(PaymentEngineExt.MaskBelvilixKey(rawRequest)), "ParseHttpRequest")

        Dim headerEnd = rawRequest.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        Dim requestLine = rawRequest.Split({vbCrLf}, StringSplitOptions.None)(0).Split(" "c)
        Dim target = If(requestLine.Length > 1, requestLine(1), "")
        If target.Split("?"c)(0).EndsWith("favicon.ico") Then Return New solvodexDictionary("favicon.ico", "")
        If requestLine(0) = "OPTIONS" Then Return New solvodexDictionary("OPTIONS", "")

        Dim request As New solvodexDictionary(If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), ""))
        If headerEnd >= 0 AndAlso rawRequest.Length > headerEnd + 4 Then
            For Each kvp In New solvodexDictionary(rawRequest.Substring(headerEnd + 4).Trim)
                request.AddOrUpdate(kvp.Key, kvp.Value)
            Next
        End If
        Return request
    End Function

    ''' <summary>
    ''' Opens TLS over the client's connection with the certificate in PaymentEnginePath. With no
    ''' certificate there, AuthenticationException lets the listener answer over plain HTTP.
    ''' </summary>
    Friend Function GetSslStream(networkStream As NetworkStream, endPoint As EndPoint) As SslStream
        Logger.Log("Endpoint: " & endPoint?.ToString, "GetSslStream")

        Dim certificatePath = PaymentEnginePath(CertificateFileName)
        If Not File.Exists(certificatePath) Then Throw New AuthenticationException("No server certificate: " & CertificateFileName)

        Dim sslStream As New SslStream(networkStream, True)
        sslStream.AuthenticateAsServer(New X509Certificate2(certificatePath, CStr(Nothing)), False, SslProtocols.Tls12, False)
        Return sslStream
    End Function

    ''' <summary>
    ''' A transaction request carrying the client's values, signed with the service's settings
    ''' when it has any.
    ''' </summary>
    Friend Function GetTransactionRequest(request As solvodexDictionary, settings As PaymentEngineExtSettingsBase) As Request
        Dim transactionRequest As New Request()
        If settings IsNot Nothing Then
            transactionRequest.CustomSettings = settings
            transactionRequest.xKey = settings.xKey
            transactionRequest.xSoftwareName = solvodexCore.ApplicationProductName()
            transactionRequest.Settings_Load()
        End If
        request.ToClass(transactionRequest)
        ' As over plain HTTP, the redirect addresses also go with the request's parameters.
        For Each key In {"xRedirectURL", "xRedirectErrorURL"}
            If request.ContainsKey(key) Then transactionRequest.AdditionalParameters(key) = request(key)
        Next
        Return transactionRequest
    End Function

    ''' <summary>
    ''' The HTTP answer in the request's xResponseFormat (KVP when none is given). A format that
    ''' can't be used, or can't hold the answer (XML and a control character in device data), is
    ''' answered as that error, in KVP.
    ''' </summary>
    Friend Function GetHttpResponse(request As Request, response As xTransaction.Response) As StringBuilder
        Try
            Return PrepareHttpResponseBuilder(response, PaymentEngineExt.ResponseFormat(request, PaymentEngineExt.EnumResponseFormats.KVP.ToString))
        Catch ex As Exception
            Return PrepareHttpResponseBuilder(New xTransaction.Response(ex), PaymentEngineExt.EnumResponseFormats.KVP)
        End Try
    End Function

    ''' <summary>
    ''' The address an answer is redirected to: xRedirectErrorURL for a reply that is not approved,
    ''' when the caller gave one, and xRedirectURL otherwise ("" when neither was given).
    ''' </summary>
    Friend Function RedirectAddress(response As xTransaction.Response) As String
        Dim errorUrl = response.AdditionalParameters.TryGetValue("xRedirectErrorURL")
        Return If(Not response.Approved() AndAlso errorUrl <> "", errorUrl, response.AdditionalParameters.TryGetValue("xRedirectURL"))
    End Function

    ''' <summary>The response's values as a URL query, without the redirect addresses themselves.</summary>
    Friend Function BuildRedirectResponse(response As xTransaction.Response) As String
        Dim values = response.ToDictionary.ToCopy(True)
        values.Remove("xRedirectURL")
        values.Remove("xRedirectErrorURL")
        Return values.ToString
    End Function

    ''' <summary>
    ''' The answer to a request that is not a transaction, or Nothing for a transaction.
    ''' </summary>
    Friend Function ProcessNonTransactionRequests(request As Request) As xTransaction.Response
        Dim key = {"favicon.ico", "OPTIONS"}.FirstOrDefault(Function(k) request.AdditionalParameters.ContainsKey(k))
        If key Is Nothing Then Return Nothing

        Dim response As New xTransaction.Response
        response.AdditionalParameters.Add(key, "")
        Return response
    End Function

    ''' <summary>
    ''' Stops status from a finished request going to the status socket.
    ''' </summary>
    Friend Sub TransactionCleanUp(request As Request)
        request.Settings.Listener_DeviceStatus = Nothing
        request.Settings.Listener_TransactionStatus = Nothing
    End Sub

End Module
End Namespace
