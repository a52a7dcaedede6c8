Option Compare Text
Option Strict On
Option Explicit On


Imports System.Collections.Specialized
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports ralroRex.solvodexExtensions
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.IO

''' <summary>
''' Wraps WebClient for downloads, file saves, string and form uploads and POSTs, and logs entry,
''' exit and failure. Each public call builds a lambda that takes a flag saying whether to use the
''' alternate IP. It runs that lambda once, and on a name-resolution failure runs it again with the
''' URL's host swapped for alternateIP, while DetermineHost sends the original name as the Host
''' header. Synchronous calls get clients from MyWebClient, which caches one xWebClient per thread
''' and per timeout/header combination in a process-wide dictionary; the async upload gets a fresh
''' client each time. xWebClient applies timeout, keep-alive and protocol version to every request,
''' and its constructor changes process-wide TLS and proxy settings.
''' </summary>
Public Module xWeb


    ''' <summary>
    ''' Returns the response body as text. The lambda is built once, so the first attempt and the
    ''' fallback share timeout and header values and differ only in the flag that DetermineUrl and
    ''' DetermineHost read.
    ''' </summary>
    Public Function DownloadString(ByVal address As String, Optional ByVal userAgent As String = "",
                                   Optional ByVal timeout As Integer = 60000, Optional ByVal cacheControl As String = "",
                                   Optional ByVal library As String = "", Optional ByVal alternateIP As String = "",
                                   Optional ByVal useAlternateIP As Boolean = False) As String
        Try
            Logger.Log( "Enter")

            Dim MyDelegate As Func(Of Boolean, String) = Function(useAlternate As Boolean) _
                                                             MyWebClient(timeout, "", userAgent, cacheControl,
                                                                         DetermineHost(address, alternateIP, useAlternate)) _
                                                         .DownloadString(DetermineUrl(address, alternateIP, useAlternate))

            ' Only a WebException is examined for fallback in this method; any other exception
            ' goes straight to the outer handler, logged and rethrown.
            Try
                Return MyDelegate(useAlternateIP)
            Catch ex As WebException
                ' There is no fallback when no alternate IP is given (VB treats Nothing and "" as
                ' equal here) or when the failing call already used it, so the retry runs at most
                ' once.
                If alternateIP = "" OrElse useAlternateIP Then Throw
                ' Only a name-resolution failure triggers the retry: the message is lowercased and
                ' compared with the lowercase prefix, so timeouts, refused connections and HTTP
                ' error statuses rethrow unchanged.
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                ' On this second attempt DetermineUrl puts alternateIP in place of the host.
                ' MyWebClient is keyed with the original host name, so a separate cached client
                ' carries that Host header.
                Return (MyDelegate(True))
            End Try
        Catch ex As Exception
            ' Every failure, including one from the fallback attempt, is logged with the original
            ' address and rethrown; Finally logs the exit on both the success and failure paths.
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Same attempt-then-fallback flow as DownloadString, returning raw bytes; here an exception of
    ''' any type is checked for the DNS message.
    ''' </summary>
    Public Function DownloadData(ByVal address As String, Optional ByVal userAgent As String = "",
                                 Optional ByVal timeout As Integer = 60000,
                                 Optional ByVal cacheControl As String = "", Optional ByVal library As String = "",
                                 Optional ByVal alternateIP As String = "",
                                 Optional ByVal useAlternateIP As Boolean = False) As Byte()
        Try
            Logger.Log( "Enter")

            Dim MyDelegate As Func(Of Boolean, Byte()) = Function(useAlternate As Boolean) _
                                                             MyWebClient(timeout, "", userAgent, cacheControl,
                                                                         DetermineHost(address, alternateIP, useAlternate)) _
                                                         .DownloadData(DetermineUrl(address, alternateIP, useAlternate))

            Try
                Return MyDelegate(useAlternateIP)

            Catch ex As Exception
                If alternateIP = "" OrElse useAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                Return (MyDelegate(True))
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Saves the response to fileName through WebClient.DownloadFile, with a longer default timeout
    ''' (120000 ms) and no content-type, user-agent or cache header; the fallback attempt writes to
    ''' the same fileName.
    ''' </summary>
    Public Sub DownloadFile(ByVal address As String,
                            ByVal fileName As String,
                            Optional ByVal timeout As Integer = 120000,
                            Optional ByVal alternateIP As String = "",
                            Optional ByVal useAlternateIP As Boolean = False)
        Try
            Logger.Log( "Enter")

            Dim MyDelegate As Action(Of Boolean) =
                Sub(useAlternate As Boolean)
                    MyWebClient(timeout, "", "", "",
                                DetermineHost(address, alternateIP, useAlternate)) _
                                    .DownloadFile(DetermineUrl(address, alternateIP, useAlternate), fileName)
                End Sub

            Try
                MyDelegate(useAlternateIP)

            Catch ex As Exception
                If alternateIP = "" OrElse useAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                MyDelegate(True)
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Sub

    ''' <summary>
    ''' POSTs data with the given content type and returns the reply text. When webEx is True and
    ''' the server answered with an error status, the body of that error reply is returned in place
    ''' of an exception.
    ''' </summary>
    Public Function UploadString(ByVal address As String, ByVal data As String, ByVal contentType As String,
                                 Optional ByVal timeout As Integer = 60000, Optional ByVal webEx As Boolean = False,
                                 Optional ByVal alternateIP As String = "",
                                 Optional ByVal useAlternateIP As Boolean = False) As String
        Try
            Logger.Log( "Enter")

            Dim MyDelegate As Func(Of Boolean, String) = Function(useAlternate As Boolean) _
                                                             MyWebClient(timeout, contentType, "", "",
                                                                         DetermineHost(address, alternateIP, useAlternate)) _
                                                         .UploadString(DetermineUrl(address, alternateIP, useAlternate),
                                                                       "POST", data)

            Try
                Return MyDelegate(useAlternateIP)

            Catch ex As Exception
                If alternateIP = "" OrElse useAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                Return (MyDelegate(True))
            End Try
        Catch ex As WebException When webEx AndAlso ex.Response IsNot Nothing
            ' The filter is checked before the general handler below, so this path is neither
            ' logged as an exception nor rethrown. A WebException without a Response, such as a
            ' timeout, still reaches the logging handler, and a WebException from the fallback
            ' attempt can also land here.
            Return GetResponseString(ex)
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole error response stream as text, and the Using blocks dispose the reader and
    ''' the stream even when reading fails. A read error is logged, and the value returned by the
    ''' logging helper is what gets thrown.
    ''' </summary>
    Private Function GetResponseString(ByVal webEx As WebException) As String
        Try
            Logger.Log( "Enter")
            Using st As System.IO.Stream = webEx.Response.GetResponseStream
                Using sr = New Global.System.IO.StreamReader(st)
                    Return sr.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly( ex, "")
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Sends the name/value pairs through WebClient.UploadValues without naming a method and
    ''' returns the raw response bytes; the fallback works as in DownloadData.
    ''' </summary>
    Public Function UploadValues(ByVal address As String, ByVal data As NameValueCollection,
                                 Optional ByVal timeout As Integer = 60000,
                                 Optional ByVal alternateIP As String = "",
                                 Optional ByVal useAlternateIP As Boolean = False) As Byte()
        Try
            Logger.Log( "Enter")
            Dim MyDelegate As Func(Of Boolean, Byte()) = Function(useAlternate As Boolean) _
                                                             MyWebClient(timeout, "", "", "",
                                                                         DetermineHost(address, alternateIP, useAlternate)) _
                                                         .UploadValues(DetermineUrl(address, alternateIP, useAlternate),
                                                                       data)

            Try
                Return MyDelegate(useAlternateIP)
            Catch ex As Exception
                If alternateIP = "" OrElse useAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                Return (MyDelegate(True))
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' This overload passes an explicit HTTP method string to UploadValues and otherwise matches
    ''' the overload above.
    ''' </summary>
    Public Function UploadValues(ByVal address As String, ByVal method As String, ByVal data As NameValueCollection,
                                 Optional ByVal timeout As Integer = 60000,
                                 Optional ByVal alternateIP As String = "",
                                 Optional ByVal useAlternateIP As Boolean = False) As Byte()
        Try
            Logger.Log( "Enter")
            Dim MyDelegate As Func(Of Boolean, Byte()) = Function(useAlternate As Boolean) _
                                                             MyWebClient(timeout, "", "", "",
                                                                         DetermineHost(address, alternateIP, useAlternate)) _
                                                         .UploadValues(DetermineUrl(address, alternateIP, useAlternate),
                                                                       method, data)

            Try
                Return MyDelegate(useAlternateIP)
            Catch ex As Exception
                If alternateIP = "" OrElse useAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIP)

                Return (MyDelegate(True))
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Posts a solvodexDictionary as form values and parses the reply bytes back into a
    ''' solvodexDictionary. A client supplied by the caller is used as is; otherwise a cached one
    ''' comes from MyWebClient.
    ''' </summary>
    Public Function Post(ByVal data As solvodexDictionary, ByVal address As String, Optional ByVal timeout As Integer = 45000,
                         Optional ByVal client As xWebClient = Nothing, Optional ByVal removeEmptyZeroFalseValues As Boolean = True, Optional ByVal alternateIp As String = "", Optional ByVal useAlternateIp As Boolean = False) As solvodexDictionary

        Try
            Logger.Log( "Enter")

            ' The lambda uses a supplied client unchanged, so DetermineHost's Host header could
            ' never reach it; that combination is rejected before anything is sent.
            If useAlternateIp AndAlso client IsNot Nothing Then _
                Throw New ArgumentException("cannot use Alternate IP with provided web client")

            ' ToCopy receives the removeEmptyZeroFalseValues flag, and the object it returns, not
            ' data, is what gets converted and posted; Using disposes it when the block ends.
            Using d = data.ToCopy(removeEmptyZeroFalseValues)
                Dim nv As NameValueCollection = d.ToNameValueCollection

                Dim MyDelegate As New ExecutePostDelegate(
                    Function(ByRef localClient As xWebClient, ByVal useAlternate As Boolean) _
                        If(localClient, MyWebClient(timeout, "", "", "",
                                                    DetermineHost(address, alternateIp, useAlternate))) _
                            .UploadValues(DetermineUrl(address, alternateIp, useAlternate), "POST", nv))

                ' The shared private Post runs the lambda with fallback. Its Object result is cast
                ' to Byte() because this lambda returns what UploadValues returns.
                Dim byt() As Byte = CType(Post(address, client, MyDelegate, alternateIp, useAlternateIp), Byte())
                ' Wipe is called on the collection only after the reply has arrived, when the
                ' posted values have been sent.
                nv.Wipe
                Try
                    Return New solvodexDictionary(byt)
                Catch ex As Exception
                    ' If the reply bytes cannot be parsed, they are logged as text before
                    ' rethrowing, so the server's actual answer appears in the log.
                    Logger.LogException_LogOnly( ex, "")
                    Logger.Log( "Bytes: " & byt.GetString(Nothing))
                    Throw
                End Try
            End Using
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' String-body variant: posts data with UploadString and returns the reply text. client is
    ''' ByRef here but is passed ByVal to the private Post, so the caller's variable is never
    ''' replaced.
    ''' </summary>
    Public Function Post(ByVal data As String, ByVal address As String, Optional ByVal timeout As Integer = 45000,
                         Optional ByRef client As xWebClient = Nothing, Optional ByVal alternateIp As String = "",
                         Optional ByVal useAlternateIp As Boolean = False) As String
        Try
            Logger.Log( "Enter")
            If useAlternateIp AndAlso client IsNot Nothing Then _
                Throw New ArgumentException("Cannot use Alternate IP with provided web client")

            Dim MyDelegate As New ExecutePostDelegate(
                Function(ByRef localClient As xWebClient, ByVal useAlternate As Boolean) _
                    If(localClient, MyWebClient(timeout, "", "", "",
                                                DetermineHost(address, alternateIp, useAlternate))) _
                        .UploadString(DetermineUrl(address, alternateIp, useAlternate), "POST", data))

            ' Assigning to Post sets this function's return value; CStr converts the Object from
            ' the shared runner, which here holds UploadString's result.
            Post = CStr(Post(address, client, MyDelegate, alternateIp, useAlternateIp))
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Shared signature for both public Post lambdas. It takes the client (Nothing means use a
    ''' cached one) and the alternate-IP flag, and returns Object so one runner serves both string
    ''' and byte results.
    ''' </summary>
    Public Delegate Function ExecutePostDelegate(ByRef client As xWebClient, ByVal useAlternateIp As Boolean) As Object

    ''' <summary>
    ''' Calls funcExecute once with the caller's flag. On a name-resolution failure with an
    ''' alternate IP available, it calls it once more with True, passing the same client both times.
    ''' The argument check repeats the one in the public overloads.
    ''' </summary>
    Private Function Post(ByVal address As String, ByVal client As xWebClient,
                          ByVal funcExecute As ExecutePostDelegate, Optional ByVal alternateIp As String = "",
                          Optional ByVal useAlternateIp As Boolean = False) As Object
        Try
            Logger.Log( "Enter")
            If useAlternateIp AndAlso client IsNot Nothing Then _
                Throw New ArgumentException("Cannot use Alternate IP with provided web client")

            Try
                Return funcExecute.Invoke(client, useAlternateIp)
            Catch ex As Exception
                If alternateIp = "" OrElse useAlternateIp Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & alternateIp)

                Return (funcExecute.Invoke(client, True))
            End Try
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Returns url unchanged unless an alternate IP is both given and selected. Otherwise it parses
    ''' the host with Uri and hands url, host and IP to xReplaceFirst; a URL Uri cannot parse throws
    ''' only on this path and is logged and rethrown.
    ''' </summary>
    Private Function DetermineUrl(ByVal url As String, ByVal alternateIP As String, ByVal useAlternateIP As Boolean) As String
        Try
            If alternateIP = "" Then Return url
            If useAlternateIP = False Then Return url

            Return url.xReplaceFirst(New Uri(url).Host, alternateIP)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly( ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Companion to DetermineUrl: it returns the original host name only when the URL is being
    ''' rewritten, so MyWebClient sends a Host header naming the real server. An empty result means
    ''' MyWebClient sets no Host header.
    ''' </summary>
    Private Function DetermineHost(ByVal url As String, ByVal alternateIP As String, ByVal useAlternateIP As Boolean) As String
        Try
            If alternateIP = "" Then Return ""
            If useAlternateIP = False Then Return ""

            Return New Uri(url).Host
        Catch ex As Exception
            Throw Logger.LogException_LogOnly( ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached xWebClient for the current thread and this exact combination of timeout
    ''' and header values, creating and storing it on first use.
    ''' </summary>
    Private ReadOnly Property MyWebClient(ByVal timeout As Integer, ByVal contentType As String,
                                          ByVal userAgent As String, ByVal cacheControl As String,
                                          ByVal host As String) As xWebClient
        Get
            ' A Static local is created once and shared by every call in the process; no entry is
            ' ever removed from it, so each new thread/parameter combination adds one.
            Static MyClients As ConcurrentDictionary(Of String, xWebClient) = New ConcurrentDictionary(Of String, xWebClient)

            ' Each part is bracketed before joining, so an empty value still leaves a visible
            ' slot. For example, thread 7 with timeout 60000 and no header values gives [7],
            ' [60000], [], [], [], []. Because the thread id is part of the key, a client is not
            ' shared between threads.
            Dim currentKey = New String() {Thread.CurrentThread.ManagedThreadId.ToString, timeout.ToString, contentType, userAgent, cacheControl, host}.ToList.ConvertAll(Function(x) String.Format("[{0}]", x)).ToJoin_
            Dim newClient As xWebClient = Nothing

            ' Two threads cannot race on one key because the key holds the thread id; AddOrUpdate
            ' stores newClient either way.
            If MyClients.TryGetValue(currentKey, newClient) = False Then
                Logger.Log( "MyClients.Count: " & MyClients.Count)
                Logger.Log( "Adding New Client: " & currentKey)

                newClient = New xWebClient(timeout)

                MyClients.AddOrUpdate(currentKey, newClient, Function(key, oldValue) newClient)
            End If

            ' Headers are only set, never removed, and only when non-empty. Since the values are
            ' part of the key, a cached client receives the same values it already had.
            If contentType <> "" Then newClient.Headers(HttpRequestHeader.ContentType) = contentType
            If userAgent <> "" Then newClient.Headers(HttpRequestHeader.UserAgent) = userAgent
            If cacheControl <> "" Then newClient.Headers(HttpRequestHeader.CacheControl) = cacheControl
            If host <> "" Then newClient.Headers(HttpRequestHeader.Host) = host

            ' Read back from the dictionary: for a new key this is the client just stored, for an
            ' existing key the cached client whose headers were just applied.
            Return MyClients.Item(currentKey)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new client on every call with the same header rules as MyWebClient but no caching,
    ''' so each async upload owns its own WebClient, which does not allow overlapping operations.
    ''' </summary>
    Private ReadOnly Property MyWebClientAsync(ByVal timeout As Integer, ByVal contentType As String,
                                          ByVal userAgent As String, ByVal cacheControl As String,
                                          ByVal host As String) As xWebClient
        Get
            Dim newClient = New xWebClient(timeout)
            If contentType <> "" Then newClient.Headers(HttpRequestHeader.ContentType) = contentType
            If userAgent <> "" Then newClient.Headers(HttpRequestHeader.UserAgent) = userAgent
            If cacheControl <> "" Then newClient.Headers(HttpRequestHeader.CacheControl) = cacheControl
            If host <> "" Then newClient.Headers(HttpRequestHeader.Host) = host

            Return newClient
        End Get
    End Property

    ''' <summary>
    '''   Resolve a hostname into its IPv4 address
    ''' </summary>
    ''' <param name="hostName">
    '''   The host to resolve
    ''' </param>
    ''' <returns>
    '''   The hostName's IP.Address, or Nothing if not found
    ''' </returns>
    Public Function ResolveDns(ByVal hostName As String) As IPAddress
        Try
            Logger.Log( "Enter")

            ' Returns the first address Dns.GetHostAddresses lists, with no filtering by address
            ' family, or Nothing for an empty list. A SocketException, raised when the name cannot
            ' be resolved, also yields Nothing; other errors, such as a null name, are logged and
            ' rethrown.
            Return Dns.GetHostAddresses(hostName).FirstOrDefault
        Catch ex As SocketException
            Logger.Log( "Return Nothing")
            Return Nothing
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

    ''' <summary>
    ''' Requests TLS 1.2 alone from the process-wide ServicePointManager and reports whether TLS 1.2
    ''' is still enabled afterwards. Protoc is Static, so after one downgrade to plain TLS every
    ''' later call sets TLS directly and returns False.
    ''' </summary>
    Public Function TryConfigureTls12() As Boolean
        Try
            Static Protoc As SecurityProtocolType = SecurityProtocolType.Tls12

            Try
                ' This is an assignment, not a bitwise Or, so it replaces the whole flag set and
                ' turns off any protocol enabled elsewhere in the process.
                ServicePointManager.SecurityProtocol = Protoc

                'the following code only runs if we set TLS1.2 above but if the system doesn't allow it, it will revert to default
                If (ServicePointManager.SecurityProtocol And SecurityProtocolType.Tls12) = SecurityProtocolType.Tls12 _
                    AndAlso Environment.OSVersion.Platform.NotIn(PlatformID.Unix, PlatformID.MacOSX) _
                    AndAlso (Environment.OSVersion.Version.Major + (Environment.OSVersion.Version.Minor / 10) <= 6.0) _
                    Then

                    'pre windows 8 systems, setting TLS1.2 may work, but then will 
                    'disable sending TLS1.2 in packets?? so will not complete correctly
                    Protoc = SecurityProtocolType.Tls
                    ' The OS version is folded into one number as Major + Minor / 10, and / yields
                    ' a Double. Version 6.0 gives 6.0 and is downgraded here; 6.1 gives 6.1 and
                    ' keeps TLS 1.2. Unix and macOS never reach this line.
                    ServicePointManager.SecurityProtocol = Protoc
                End If
            Catch Ex As Exception
                Throw
            End Try

            ' Reads the setting back instead of trusting Protoc, so the result shows what the
            ' runtime actually kept.
            Return ((ServicePointManager.SecurityProtocol And SecurityProtocolType.Tls12) = SecurityProtocolType.Tls12)
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' WebClient subclass that applies a fixed timeout, a keep-alive choice and an optional content
    ''' length to each request, and records the status code of the last successful response.
    ''' KeepAlive and ContentLength are public fields read when a request is built, so a change
    ''' affects the next request.
    ''' </summary>
    Public Class xWebClient
        Inherits WebClient
        Public KeepAlive As Boolean = False
        Public ContentLength As Long
        Private MyTimeout As Integer
        Public StatusCode As HttpStatusCode


        ''' <summary>
        ''' Both calls change process-wide state: TLS selection through TryConfigureTls12, and
        ''' clearing the default proxy so requests without their own proxy connect directly.
        ''' </summary>
        Public Sub New(ByVal timeout As Integer)
            MyTimeout = timeout
            TryConfigureTls12()
            WebRequest.DefaultWebProxy = Nothing
        End Sub

        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            ' The cast assumes an HTTP or HTTPS address; any other scheme makes CType throw.
            Dim r As HttpWebRequest = CType(MyBase.GetWebRequest(address), HttpWebRequest)

            Logger.Log( String.Format("Host: {0}:{1}", address.Host, address.Port))
            ' Logs the headers already on the request as returned by the base class, which copies
            ' in values such as those MyWebClient set.
            For i = 0 To r.Headers.Count - 1
                Logger.Log( F("[Header {0}] {1}: {2}", i, r.Headers.Keys(i), r.Headers.Item(i)))
            Next
            ' Zero means unset, and the request keeps whatever length the base class or the upload
            ' itself determines.
            If ContentLength <> 0 Then r.ContentLength = ContentLength

            r.Timeout = MyTimeout
            r.KeepAlive = KeepAlive
            ' HTTP/1.1 is used only with keep-alive; the default False sends HTTP/1.0 requests
            ' without a persistent connection.
            If KeepAlive Then r.ProtocolVersion = HttpVersion.Version11 Else r.ProtocolVersion = HttpVersion.Version10

            r.AllowAutoRedirect = True
            Logger.Log( F("Timeout: {0}, KA: {1}, PV: {2}", r.Timeout, r.KeepAlive, r.ProtocolVersion))

            Return r
        End Function

        Protected Overrides Function GetWebResponse(ByVal request As WebRequest) As WebResponse
            Try
                ' StatusCode changes only when a response is returned. When the base call throws,
                ' for example on an error status, the field keeps the value from the previous
                ' response.
                Dim r As HttpWebResponse = CType(MyBase.GetWebResponse(request), HttpWebResponse)
                StatusCode = r.StatusCode
                Return r
            Catch ex As Exception
                Throw
            End Try

        End Function
    End Class

#Region "Async Functionality - not fully baked yet"

    ''' <summary>
    '''   Uploads a String In an async manner
    ''' </summary>
    ''' <param name="Address">
    '''   Server address
    ''' </param>
    ''' <param name="Data">
    '''   Data to be uploaded
    ''' </param>
    ''' <param name="ContentType">
    '''   Content type of the data being uploaded
    ''' </param>
    ''' <param name="Timeout">
    '''   Timeout in milliseconds
    ''' </param>
    ''' <param name="webEx">
    '''   Returns web error if true
    ''' </param>
    ''' <returns>
    '''   A String of reply from server Or web error response
    ''' </returns>
    ''' <remarks>
    '''   UploadStringTaskAsync(), WebException
    ''' </remarks>
    Public Async Function UploadStringAsync(ByVal Address As String, ByVal Data As String, ByVal ContentType As String,
                                       Optional ByVal Timeout As Integer = 60000, Optional ByVal WebEx As Boolean = False,
                                       Optional ByVal AlternateIP As String = "",
                                            Optional ByVal UseAlternateIP As Boolean = False) As Task(Of String)

        Try
            Logger.Log( "Enter")

            ' Each attempt gets a new client from MyWebClientAsync, and ConfigureAwait(False) lets
            ' the continuation resume on any thread instead of a captured context.
            Dim MyDelegate As Func(Of Boolean, Task(Of String)) = Async Function(useAlternate As Boolean) _
                                                                            Await MyWebClientAsync(Timeout, ContentType,
                                                                                                   "", "",
                                                                                                   DetermineHost(Address,
                                                                                                                 AlternateIP,
                                                                                                                 useAlternate)) _
                                                                                .UploadStringTaskAsync(
                                                                                    DetermineUrl(Address, AlternateIP,
                                                                                                 useAlternate), "POST", Data) _
                                                                            .ConfigureAwait(False)

            Try
                Return Await MyDelegate(UseAlternateIP).ConfigureAwait(False)

            Catch ex As Exception
                If AlternateIP = "" OrElse UseAlternateIP Then Throw
                If ex.Message.ToLower.StartsWith("the remote name could not be resolved:") = False Then Throw

                ' Visual Basic does not allow Await inside a Catch block, so the catch only
                ' decides whether to rethrow, and the retry runs after the Try.
                Logger.Log( "DNS Error: " & ex.Message)
                Logger.Log( "DNS Fallback to IP: " & AlternateIP)
            End Try
            ' Reached only when the first attempt failed with the name-resolution message and the
            ' catch did not rethrow, because a success has already returned.
            Return Await MyDelegate(True).ConfigureAwait(False)
        Catch ex As WebException When WebEx AndAlso ex.Response IsNot Nothing
            ' As in UploadString, when WebEx is set an HTTP error reply is returned as text; the
            ' error stream is read synchronously.
            Return GetResponseString(ex)
        Catch ex As Exception
            Logger.LogException_LogOnly( ex, "")
            Logger.Log( "URL: " & Address)
            Throw
        Finally
            Logger.Log( "Exit")
        End Try
    End Function

#End Region

End Module
