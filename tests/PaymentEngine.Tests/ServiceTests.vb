Imports System.Net
Imports System.Net.Sockets
Imports PaymentEngine.Bbpos

''' <summary>
''' The local payment service: requests sent over a loopback socket to the program's own HTTP
''' listener and RequestProcessor, answered through the gateway stand-in.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of GatewayStandInFixture), IClassFixture(Of ServiceTests.Service)

    Private Const Card As String = "xKey=key&xVersion=5.0.0&xSoftwareName=Tests&xSoftwareVersion=1.0&xCardNum=4111111111111111&xExp=1230"
    Private Shared Port As Integer

    ''' <summary>
    ''' The program's HTTP listener on a free port, started before any test touches the status
    ''' socket (a status client's connection otherwise starts it on the program's own port).
    ''' </summary>
    Public Class Service
        Implements IDisposable

        Public Sub New()
            Port = LoopbackDevice.FreePort()
            Dim listener = PaymentEngine.Bbpos.HttpListener.Instance(Port, True, True, Nothing)
            Dim thread As New Threading.Thread(AddressOf listener.StartMonitoring) With {.IsBackground = True}
            thread.Start()
            Threading.Thread.Sleep(300)
        End Sub

        ''' <summary>
        ''' A status waits up to half a second for the previous one's acknowledgement; the listener
        ''' is left idle before the test run ends.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Threading.Thread.Sleep(1000)
        End Sub
    End Class

    ''' <summary>Sends a GET with this query and reads the whole answer.</summary>
    Private Shared Function Send(query As String, Optional method As String = "GET") As String
        Using client As New TcpClient("127.0.0.1", Port)
            Dim stream = client.GetStream()
            Dim request = Text.Encoding.ASCII.GetBytes($"{method} /?{query} HTTP/1.1{vbCrLf}Host: 127.0.0.1{vbCrLf}{vbCrLf}")
            stream.Write(request, 0, request.Length)
            stream.ReadTimeout = 30000
            Using reader As New IO.StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub SecondStartSaysAnInstanceIsRunning()
        Using held As New PaymentEngine.FileLock(PaymentEngine.PaymentEngineExt.GetLockFileName())
            held.GetLock()
            Dim exe = GetType(PaymentEngine.FileLock).Assembly.Location
            Using program = Process.Start(New ProcessStartInfo("mono", $"""{exe}""") With {.UseShellExecute = False, .RedirectStandardError = True})
                Dim said = program.StandardError.ReadToEndAsync()
                If Not program.WaitForExit(30000) Then program.Kill()
                Assert.True(program.HasExited AndAlso program.ExitCode = 1, "the second start exits with code 1")
                Assert.Contains("Instance already running", said.Result)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MissingKeyComesBackAsThatErrorInTheRequestedFormat()
        Dim answer = Send("xCommand=cc:sale&xAmount=1.00&xEnableSilentMode=True&xResponseFormat=JSON")
        Assert.StartsWith("HTTP/1.0 200 OK", answer)
        Assert.Contains("{""xResult"":""E"",""xError"":""Required Variable: xKey""", answer)
    End Sub

    <Fact>
    Public Sub DeviceDownloadWritesTheFileToTheTerminal()
        Dim form = IO.Path.GetTempFileName()
        IO.File.WriteAllText(form, "FORM" & vbLf)
        Dim sent As New List(Of String)
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("62."), "62.0", Nothing), sent)
            LoopbackDevice.ForgetDeviceLinks()
            Dim answer = Send($"xCommand=device:download&xKey=key&xFormPath={Uri.EscapeDataString(form)}&xFormName=FORM.K3Z&xDeviceName=Ingenico_iSC250.6&xDeviceIPAddress=127.0.0.1&xDeviceIPPort={peer.Port}&xResponseFormat=JSON")
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Contains("""xStatus"":""Success""", answer)
            ' The line feed goes 8-bit encoded, as FF 2A (FF reads as "?" here).
            Assert.Contains($"62.OFORM.K3Z{ChrW(28)}FORM?*", sent)
        End Using
        IO.File.Delete(form)
    End Sub

    <Fact>
    Public Sub DeviceSignatureIsSavedWhereTheCallerNamesIt()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim file = IO.Path.Combine(folder, "signature.png")
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("20."), "20.0" & "`   `9,$", Nothing))
            LoopbackDevice.ForgetDeviceLinks()
            Dim answer = Send($"xCommand=device:getsignature&xKey=key&xSignaturePath={Uri.EscapeDataString(file)}&xDeviceName=Ingenico_iSC250.6&xDeviceIPAddress=127.0.0.1&xDeviceIPPort={peer.Port}&xResponseFormat=JSON")
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Contains("""xStatus"":""Success""", answer)
        End Using
        Using image As New Drawing.Bitmap(file)
            Assert.True(image.Width > 0)
        End Using
        IO.Directory.Delete(folder, True)

        ' A terminal answer with no point is no signature, whatever the format asked for.
        Using peer = LoopbackDevice.Framed(Function(message) If(message.StartsWith("20."), "20.0", Nothing))
            LoopbackDevice.ForgetDeviceLinks()
            Dim answer = Send($"xCommand=device:getsignature&xKey=key&xDeviceName=Ingenico_iSC250.6&xDeviceIPAddress=127.0.0.1&xDeviceIPPort={peer.Port}&xResponseFormat=JSON")
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Contains("Empty or Invalid Signature", answer)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceInitializeConnectsToTheTerminal()
        Const ping = "transactiontype^ping^responsecode^00^terminalserialnumber^SN777^merchantid^M42^"
        Using peer As New LoopbackDevice(Function(block) Text.Encoding.ASCII.GetBytes(ping.Length.ToString("00000") & ping))
            LoopbackDevice.ForgetDeviceLinks()
            Dim answer = Send($"xCommand=device:initialize&xKey=key&xDeviceName=Ingenico_iCT250.10&xDeviceIPAddress=127.0.0.1&xDeviceIPPort={peer.Port}&xResponseFormat=JSON")
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Contains("""xStatus"":""Success""", answer)
            Assert.StartsWith("00021transactiontype^ping^", peer.ReceivedText())
        End Using
    End Sub

    <Fact>
    Public Sub DeviceReplyToASentMessageIsReadByALaterRequest()
        Using peer = LoopbackDevice.Framed(Function(message) If(message = "A26", $"A27{ChrW(28)}OK", Nothing))
            LoopbackDevice.ForgetDeviceLinks()
            Dim device = $"xKey=key&xDeviceName=Pax_A920.3&xDeviceIPAddress=127.0.0.1&xDeviceIPPort={peer.Port}&xDeviceDataType=string&xResponseFormat=JSON"
            Assert.Contains("""xStatus"":""Success""", Send($"xCommand=device:senddata&xDeviceData=A26&{device}"))
            Assert.Equal(Text.Encoding.ASCII.GetString(LoopbackDevice.Frame("A26")), peer.ReceivedText())
            Dim answer = Send($"xCommand=device:getnowait&{device}")
            Assert.Contains("A27", answer)
            ' The reply's field separator can't go in XML: that error comes back in KVP.
            Send($"xCommand=device:senddata&xDeviceData=A26&{device}")
            answer = Send($"xCommand=device:getnowait&{device.Replace("JSON", "XML")}")
            LoopbackDevice.ForgetDeviceLinks()
            Assert.Contains("xStatus=Error", answer)
        End Using
    End Sub

    ''' <summary>
    ''' An approval goes to xRedirectURL; a reply that is not approved goes to xRedirectErrorURL
    ''' when the caller gave one, and to xRedirectURL when not.
    ''' </summary>
    <Fact>
    Public Sub CardSaleWithRedirectIsAnsweredByTheRedirect()
        Const errorUrl As String = "&xRedirectErrorURL=http://127.0.0.1:9/failed"
        Dim location = RedirectedTo($"xCommand=cc:sale&xAmount=3.00&{Card}&xRedirectURL=http://127.0.0.1:9/done%3Forder%3D5{errorUrl}")
        Assert.StartsWith("Location: http://127.0.0.1:9/done?order=5&", location)
        Assert.Contains("xStatus=Approved", location)
        Assert.DoesNotContain("xRedirectURL", location)
        Assert.StartsWith("Location: http://127.0.0.1:9/failed?", RedirectedTo($"xCommand=cc:sale&xAmount=3.13&{Card}&xRedirectURL=http://127.0.0.1:9/done{errorUrl}"))
        location = RedirectedTo($"xCommand=cc:sale&{Card}&xRedirectURL=http://127.0.0.1:9/done{errorUrl}")
        Assert.StartsWith("Location: http://127.0.0.1:9/failed?", location)
        Assert.Contains("xResult=E", location)
        Assert.StartsWith("Location: http://127.0.0.1:9/done?", RedirectedTo($"xCommand=cc:sale&xAmount=3.13&{Card}&xRedirectURL=http://127.0.0.1:9/done"))
    End Sub

    Private Shared Function RedirectedTo(query As String) As String
        Dim answer = Send(query)
        Assert.True(answer.StartsWith("HTTP/1.0 307 Temporary Redirect"), answer)
        Return answer.Split({vbCrLf, vbLf}, StringSplitOptions.None).Single(Function(line) line.StartsWith("Location: "))
    End Function

    ''' <summary>
    ''' A browser asks first whether its request's headers are allowed (a preflight, OPTIONS, to the
    ''' same address); that is answered with the access headers and charges nothing.
    ''' </summary>
    <Fact>
    Public Sub BrowserPreflightIsAnsweredWithTheAccessHeadersAndRunsNothing()
        Dim answer = Send($"xCommand=cc:sale&xAmount=3.00&{Card}", "OPTIONS")
        Assert.Contains("Access-Control-Allow-Methods: POST, GET", answer)
        Assert.DoesNotContain("Approved", answer)
    End Sub

    <Fact>
    Public Sub StatusClientReceivesTheTransactionResult()
        Assert.True(TransactionStatusSocketServer.Instance().StartSocketListener())
        Try
            StatusClientReceives()
        Finally
            TransactionStatusSocketServer.Instance().StopSocketListener()
        End Try
    End Sub

    ''' <summary>
    ''' A status dropped while updates are off, and a status that no client takes sent while the
    ''' next one already waits for it, each let the next status go: a held status would hold the
    ''' listener, which sends one before each request. The ids start past any that earlier tests
    ''' left released.
    ''' </summary>
    <Fact>
    Public Sub StatusesNoClientTakesDoNotHoldBackTheNext()
        Dim server = TransactionStatusSocketServer.Instance()
        BbposStatus.LastKnownStatusId = 1000000
        server.EnableStatusUpdate = False
        Try
            server.SendStatus(New BbposStatus With {.StatusType = "Transaction", .Status = "Successful"})
        Finally
            server.EnableStatusUpdate = True
        End Try
        Dim first As New BbposStatus With {.StatusType = "Transaction", .Status = "Successful"}
        Dim waiting As New Threading.Thread(Sub() server.SendStatus(StatusType.BBPOS, Status.Successful)) With {.IsBackground = True}
        waiting.Start()
        Threading.Thread.Sleep(300)
        Dim sending As New Threading.Thread(Sub() server.SendStatus(first)) With {.IsBackground = True}
        sending.Start()
        Assert.True(sending.Join(3000), "the next status waits for one dropped while updates were off")
        Assert.True(waiting.Join(3000), "the next status still waits for one no client took")
    End Sub

    Private Shared Sub StatusClientReceives()
        Using client As New TcpClient("127.0.0.1", 8899)
            Dim received As New Text.StringBuilder
            ' The service greets a new status client first; the request goes once that is in.
            ReadUntil(client, received, Function(text) text.Contains("""StatusType"":""BBPOS"""))
            Dim answer = Send($"xCommand=cc:sale&xAmount=10.13&{Card}&xResponseViaSocket=True")
            Assert.Contains("xStatus=InProgress", answer)

            ' The listener greets again when it takes the request; both greetings and the result
            ' are in before the client leaves, so no status is left waiting on it.
            ReadUntil(client, received, Function(text) text.Contains("""StatusType"":""Transaction""") AndAlso
                                                       System.Text.RegularExpressions.Regex.Matches(text, """StatusType"":""BBPOS""").Count >= 2)
            Assert.Contains("""StatusType"":""Transaction"",""Status"":""Failure"",""Message"":""Insufficient Funds""", received.ToString)
        End Using
    End Sub

    Private Shared Sub ReadUntil(client As TcpClient, received As Text.StringBuilder, done As Func(Of String, Boolean))
        Dim buffer(4095) As Byte
        client.GetStream().ReadTimeout = 20000
        While Not done(received.ToString)
            Dim count = client.GetStream().Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit While
            received.Append(Text.Encoding.ASCII.GetString(buffer, 0, count))
        End While
    End Sub

    <Fact>
    Public Sub DeepLinkIsAnsweredWithItsRedirect()
        Dim answer = RequestProcessor.ProcessDeepLinkRequest($"pos://pay/transaction?xCommand=cc:sale&xAmount=2.00&{Card}&xRedirectURL=http://127.0.0.1:9/back")
        Assert.StartsWith("http://127.0.0.1:9/back?", answer)
        Assert.Contains("xStatus=Approved", answer)
        answer = RequestProcessor.ProcessDeepLinkRequest($"pos://pay/transaction?xCommand=cc:sale&xAmount=2.13&{Card}&xRedirectURL=http://127.0.0.1:9/back&xRedirectErrorURL=http://127.0.0.1:9/failed")
        Assert.StartsWith("http://127.0.0.1:9/failed?", answer)
        Assert.Contains("xStatus=Declined", answer)
    End Sub
End Class
