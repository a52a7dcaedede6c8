Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Public Module xWeb2
    ''' <summary>
    ''' Key under which the per-request timeout is stored in request.Properties. TimeoutHandler
    ''' reads it back through GetTimeout.
    ''' </summary>
    Private Const RequestTimeout As String = "RequestTimeout"

    ''' <summary>
    ''' One client is shared by the process and built on first call. Its own Timeout is infinite so
    ''' only TimeoutHandler decides when a request times out. Otherwise the client's 100-second
    ''' default would also apply.
    ''' </summary>
    Private Function HttpClient() As HttpClient
        Static _client As HttpClient = (Function()
                                            ' Gzip and deflate bodies are decompressed before the
                                            ' content reaches callers.
                                            Return New HttpClient(New TimeoutHandler() With {.InnerHandler = New HttpClientHandler() With {.AutomaticDecompression = (System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate)}}) With {.Timeout = Timeout.InfiniteTimeSpan}
                                        End Function)()

        Return _client
    End Function

    Public Sub SetTimeout(request As HttpRequestMessage, timeout As TimeSpan)
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        request.Properties(RequestTimeout) = timeout
    End Sub

    Public Function GetTimeout(request As HttpRequestMessage) As TimeSpan?
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        Dim value As Object = Nothing
        ' Only an exact TimeSpan counts. Any other value stored under the key is treated as no
        ' timeout.
        If request.Properties.TryGetValue(RequestTimeout, value) AndAlso value IsNot Nothing AndAlso value.[GetType]() = GetType(TimeSpan) Then
            Return CType(value, TimeSpan)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets an HTTP header value(s) from an HttpResponseMessage
    ''' </summary>
    ''' <param name="headers">Response message to get the header value from.</param>
    ''' <param name="names">Name of the header to get.</param>
    ''' <returns>value</returns>
    Public Function GetByNames(headers As HttpResponseHeaders, ParamArray names As String()) As String
        If headers Is Nothing Then
            Return Nothing
        End If

        If names IsNot Nothing AndAlso names.Length = 0 Then
            Return Nothing
        End If

        Dim valueList As IEnumerable(Of String) = Nothing
        ' Names are tried in order, and the first header present wins. Multiple values of that
        ' header are joined with "; ".
        For Each name In names
            If headers.TryGetValues(name, valueList) Then
                Return valueList.ToJoin("; ")
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The body is read synchronously by blocking on the task. A read failure is logged. On a
    ''' non-success status the reason phrase is kept and becomes the HttpException message. On
    ''' success the read failure is rethrown; otherwise the body is returned.
    ''' </summary>
    Public Function HandleResponse(response As System.Net.Http.HttpResponseMessage) As String
        Dim strRespError As String = response.ReasonPhrase 'default...
        Try
            strRespError = response.Content.ReadAsStringAsync().Result
        Catch ex As Exception
            Logger.LogException("Error reading content of HttpResponseMessage", ex, "xWeb2.HandleResponse")
            If response.IsSuccessStatusCode Then
                Throw
            End If
        End Try

        If Not response.IsSuccessStatusCode Then
            Throw New HttpException(response.StatusCode, Nz(strRespError, response.ReasonPhrase))
        End If

        Return strRespError
    End Function

    ''' <summary>
    ''' Async version of handle response
    '''
    ''' Accomodates responses containing multipart file.
    ''' </summary>
    ''' <param name="response"></param>
    ''' <returns></returns>
    Public Async Function HandleBinaryResponseAsync(response As System.Net.Http.HttpResponseMessage) As Task(Of Byte())
        ' The status is checked before reading, so an error body is never read and the message is
        ' only the reason phrase. Read failures are rethrown after logging, as the text variants
        ' do on success.
        If Not response.IsSuccessStatusCode Then
            Throw New HttpException(response.StatusCode, response.ReasonPhrase)
        End If

        Try
            Dim result = Await response.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
            Return result
        Catch ex As Exception
            Logger.LogException("Error reading content of HttpResponseMessage", ex, "xWeb2.HandleResponseAsync")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The enum member name is used as the HTTP verb. An empty payload sends no body, so
    ''' contentType then has no effect.
    ''' </summary>
    Public Async Function HttpSendAsync(url As String, Optional method As EnumHttpMethod = EnumHttpMethod.POST, Optional payload As String = "", Optional contentType As String = "application/json", Optional acceptHeader As String = "application/json", Optional headers As Dictionary(Of String, String) = Nothing, Optional requestTimeout As TimeSpan? = Nothing) As Task(Of HttpResponseMessage)

        Dim request = New HttpRequestMessage(New System.Net.Http.HttpMethod(method.ToString()), url)

        If requestTimeout.HasValue Then
            SetTimeout(request, requestTimeout.Value)
        End If

        If Not String.IsNullOrWhiteSpace(acceptHeader) Then
            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(acceptHeader))
        End If

        'important: headers ... i.e. Authorization
        If headers IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, String) In headers
                ' Headers.Add checks names against request headers, so a content header such as
                ' Content-Type throws here instead of being applied.
                request.Headers.Add(pair.Key, pair.Value)
            Next
        End If

        If payload.IsNotNullOrEmpty Then
            request.Content = New StringContent(payload, Encoding.UTF8, contentType)
        End If

        Return Await HttpClient().SendAsync(request).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Generalized function to send an HTTP request to a specified URL.
    ''' The caller should wrap the response in a `using` block or
    ''' call `Dispose()` when done to ensure proper cleanup of resources.
    ''' </summary>
    ''' <param name="url">URL for the request</param>
    ''' <param name="method">desired HTTP method</param>
    ''' <param name="payload">payload</param>
    ''' <param name="contentType">content-type, likely application/octet-stream or application/json</param>
    ''' <param name="acceptHeader">value of accept header, or application/json etc</param>
    ''' <param name="headers">other HTTP headers, if desired, i.e. Authorization</param>
    ''' <param name="requestTimeout">if provided, will set a timeout on the request</param>
    ''' <returns></returns>
    Public Async Function HttpSendAsync(url As String, method As HttpMethod, payload As Byte(), Optional contentType As String = "application/octet-stream", Optional acceptHeader As String = "", Optional headers As Dictionary(Of String, String) = Nothing, Optional requestTimeout As TimeSpan? = Nothing) As Task(Of HttpResponseMessage)
        ' New Uri(url) throws on a relative or malformed URL before anything is sent.
        Dim request = New HttpRequestMessage() With {.Method = method, .RequestUri = New Uri(url), .Content = New ByteArrayContent(payload)}

        ' The request, and with it the byte content, is disposed once the response arrives. The
        ' response stays with the caller.
        Using request
            ' MediaTypeHeaderValue throws on an empty or malformed contentType.
            request.Content.Headers.ContentType = New MediaTypeHeaderValue(contentType)

            If requestTimeout.HasValue Then
                SetTimeout(request, requestTimeout.Value)
            End If

            If acceptHeader.IsNotNullOrWhiteSpace Then
                request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(acceptHeader))
            End If

            'important: headers ... i.e. Authorization
            If headers IsNot Nothing Then
                For Each pair As KeyValuePair(Of String, String) In headers
                    request.Headers.Add(pair.Key, pair.Value)
                Next
            End If

            Return Await HttpClient().SendAsync(request).ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' The caller keeps ownership of the request. A timeout passed here overwrites one already
    ''' stored on it.
    ''' </summary>
    Public Async Function HttpSendAsync(request As HttpRequestMessage, Optional requestTimeout As TimeSpan? = Nothing) As Task(Of HttpResponseMessage)

        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        If requestTimeout.HasValue Then
            xWeb2.SetTimeout(request, requestTimeout.Value)
        End If

        Return Await HttpClient().SendAsync(request).ConfigureAwait(False)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Async Function HandleResponseAsync(response As HttpResponseMessage) As Task(Of String)
        ' If reading the body fails, the reason phrase stays as the result and is used as the
        ' error message on a non-success status; on success the read failure is rethrown.
        Dim result As String = response.ReasonPhrase 'default.

        Try
            result = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
        Catch ex As Exception
            Logger.LogException("Error reading content of HttpResponseMessage", ex, "xWeb2.HandleResponseAsync")
            If response.IsSuccessStatusCode Then Throw
        End Try

        If Not response.IsSuccessStatusCode Then
            Throw New HttpException(response.StatusCode, If(result, response.ReasonPhrase))
        End If

        Return result
    End Function
End Module
