' Stand-in for the payment gateway server, which can't be had here. It is not the real gateway.
' It listens on 127.0.0.1 only (port from the first argument, default 8890) and answers what the
' program sends once GATEWAY_BASE_URL points at it (e.g. http://127.0.0.1:8890):
'   POST /gateway  transactions (cc:*, check:*, gift:*, ebtw:*, trn:signature, oos:validate)
'   POST /report   look-ups (report:transactions, xgetaplurls / report:ebtwapl, eplclient, report:merchantload4)
'   POST /pesettings/load  the settings service's load (no settings are kept: an empty set)
'   GET  /status   "Online"
'   GET  /files/…  the list files named in its own report replies
' Anything else gets 404. Requests are URL-encoded form posts and replies are URL-encoded
' name=value pairs, the way xWeb.Post sends and reads them; report rows come as JSON in xReportData.
'
' Rule: a new card or check transaction whose amount ends in 13 cents (10.13, 0.13 …) is declined
' "Insufficient Funds"; one that passes the field and card checks is otherwise approved. A gift card
' holds what gift:issue put on it, and gift:redeem beyond that is declined the same way. An eWIC
' (ebtw) card carries its own benefits here (offline eWIC): the balance posted with it is answered.
' xErrorCode is 00000 approved, 00001 declined, 00002 error.
'
' Everything it answered is kept in memory only, and is gone when it stops. The merchant's key
' (report:merchantload4) is kept in a file beside it, so that card data a payment taken offline
' was encrypted under opens after a restart, as at the gateway.

Option Compare Text

Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Each request is served on a thread-pool worker. Gateway and report calls run one at a time under
''' the Store lock, over dictionaries held only in memory. Gateway sorts a request into a
''' device-reported, follow-up or new transaction and fills a Txn through Approve, Decline or Fail.
''' It then numbers and stores the Txn and builds the reply from it.
''' </summary>
Module GatewayStandIn

    ''' <summary>A card, check account or gift card as a request gave it.</summary>
    Class Account
        Public Kind As String = ""
        Public Number As String = ""
        Public Exp As String = ""
        Public Name As String = ""
        Public EntryMethod As String = ""
    End Class

    ''' <summary>One transaction the stand-in answered.</summary>
    Class Txn
        Public RefNum As Long
        Public Command As String = "", Family As String = "", Action As String = ""
        Public Amount As Decimal, Refunded As Decimal
        Public Result As String = "", Status As String = "", ErrorText As String = "", ErrorCode As String = ""
        Public AuthCode As String = "", Token As String = "", Invoice As String = ""
        Public Account As Account
        Public Parent As Txn
        Public Entered As Date
        Public Batch As Integer
        Public Voided As Boolean, Captured As Boolean
        Public EmvResponse As String = "", OOSIdentifier As String = "", OOSRefNum As String = ""
    End Class

    Private ReadOnly Store As New Object
    Private ReadOnly Transactions As New Dictionary(Of Long, Txn)
    Private ReadOnly Tokens As New Dictionary(Of String, Account)
    Private ReadOnly GiftBalances As New Dictionary(Of String, Decimal)
    Private ReadOnly Rnd As New Random
    Private ReadOnly MerchantKey As RSACryptoServiceProvider = LoadMerchantKey()
    Private NextRefNum As Long = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds) * 10
    ''' <summary>
    ''' Every transaction here goes into batch 1, and this batch never closes: nothing in this stub
    ''' settles or opens a batch. A real gateway closes batches at settlement, so batch numbers
    ''' there change over time.
    ''' </summary>
    Private ReadOnly CurrentBatch As Integer = 1
    Private BaseUrl As String = ""

    ''' <summary>The merchant's key pair from the file beside the stand-in, made there the first time.</summary>
    Private Function LoadMerchantKey() As RSACryptoServiceProvider
        Dim key As New RSACryptoServiceProvider(2048)
        Dim keyFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "merchant-key.xml")
        If File.Exists(keyFile) Then key.FromXmlString(File.ReadAllText(keyFile)) Else File.WriteAllText(keyFile, key.ToXmlString(True))
        Return key
    End Function

    ''' <summary>The commands each family answers; the rest are "Invalid Command".</summary>
    Private ReadOnly Commands As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"cc", {"sale", "authonly", "postauth", "credit", "save", "capture", "void", "voidrefund", "voidrelease", "creditvoid", "refund", "adjust"}},
        {"check", {"sale", "credit", "save", "void", "voidrefund", "refund", "adjust"}},
        {"gift", {"issue", "redeem", "activate", "balance"}},
        {"ebtw", {"sale", "balance", "void"}}}
    Private ReadOnly FollowUps As String() = {"capture", "void", "voidrefund", "voidrelease", "creditvoid", "refund", "adjust"}

    ''' <summary>eWIC approved product list: UPC/PLU, description, category, subcategory, unit, size, benefit quantity (hundredths), price.</summary>
    Private ReadOnly AplProducts As (Upc As String, Description As String, Category As String, SubCategory As String, Unit As String, Size As String, Benefit As String, Price As String)() = {
        ("000000004011", "Bananas", "19", "000", "LB", "1", "100", "0.59"),
        ("041000000017", "Whole Milk 1 Gal", "01", "001", "GAL", "1", "100", "3.49"),
        ("041000000024", "Cheddar Cheese 16 oz", "02", "000", "LB", "1", "100", "4.99"),
        ("041000000031", "Toasted Oat Cereal 12 oz", "05", "000", "OZ", "12", "1200", "3.29"),
        ("041000000048", "Whole Wheat Bread 16 oz", "16", "001", "OZ", "16", "1600", "2.79")}
    ''' <summary>eWIC categories: category, description, subcategory, description, benefit unit.</summary>
    Private ReadOnly AplCategories As (Category As String, Description As String, SubCategory As String, SubDescription As String, Unit As String)() = {
        ("01", "Milk", "001", "Whole Milk", "GAL"),
        ("02", "Cheese", "000", "Cheese", "LB"),
        ("05", "Breakfast Cereal", "000", "Cereal", "OZ"),
        ("16", "Whole Grains", "001", "Whole Wheat Bread", "OZ"),
        ("19", "Fruits and Vegetables", "000", "Fruits and Vegetables", "$$$")}
    ''' <summary>FSA/HSA eligible products: UPC, description, category, subcategory.</summary>
    Private ReadOnly EplProducts As (Upc As String, Description As String, Category As String, SubCategory As String)() = {
        ("030000000019", "Adhesive Bandages 30 ct", "First Aid", "Bandages"),
        ("030000000026", "Pain Reliever Tablets 100 ct", "Medicines", "Pain Relief"),
        ("030000000033", "Digital Thermometer", "Medical Devices", "Thermometers")}

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8890)
        BaseUrl = $"http://127.0.0.1:{port}/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        Console.WriteLine($"Gateway stand-in (not the real gateway) listening on {BaseUrl}")
        Do
            Dim context = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim request = context.Request
        Dim code = 200, contentType = "application/x-www-form-urlencoded", body As String = Nothing
        Try
            Dim path = request.Url.AbsolutePath.Trim("/"c)
            If request.HttpMethod = "POST" AndAlso (path = "gateway" OrElse path = "report") Then
                Dim form As NameValueCollection
                Using reader As New StreamReader(request.InputStream, request.ContentEncoding)
                    form = HttpUtility.ParseQueryString(reader.ReadToEnd())
                End Using
                SyncLock Store
                    body = Encode(If(path = "gateway", Gateway(form), Report(form)))
                End SyncLock
            ElseIf request.HttpMethod = "POST" AndAlso path = "pesettings/load" Then
                Using reader As New StreamReader(request.InputStream, request.ContentEncoding)
                    contentType = "application/json" : body = SettingsLoad(reader.ReadToEnd())
                End Using
            ElseIf request.HttpMethod = "GET" AndAlso path = "status" Then
                contentType = "text/plain" : body = "Online"
            ElseIf request.HttpMethod = "GET" AndAlso path.StartsWith("files/") Then
                body = ListFile(path.Substring(6), contentType)
            End If
            If body Is Nothing Then code = 404 : contentType = "text/plain" : body = "Not Found"
        Catch ex As Exception
            code = 500 : contentType = "text/plain" : body = ex.Message
        End Try
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = code
        context.Response.ContentType = contentType & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
        Console.WriteLine($"{request.HttpMethod} {request.Url.AbsolutePath} {code}")
    End Sub

    ''' <summary>
    ''' The settings service's load: no settings are kept here, so a request with a key gets an
    ''' empty set (the program keeps its own), and one without gets the error.
    ''' </summary>
    Private Function SettingsLoad(json As String) As String
        Dim key = Regex.Match(json, """xKey""\s*:\s*""([^""]*)""").Groups(1).Value
        If key = "" Then Return "{""xResult"":""E"",""xStatus"":""Error"",""xError"":""Required: xKey""}"
        Return "{""xResult"":""S"",""xStatus"":""Success"",""xError"":"""",""xResultData"":{}}"
    End Function

#Region "Gateway"

    Private Function Gateway(f As NameValueCollection) As Dictionary(Of String, String)
        ' Only the presence of these fields is checked here, so any non-empty xKey is accepted. A
        ' real gateway authenticates the key against a merchant account and refuses requests with
        ' an unknown key.
        Dim missing = {"xKey", "xVersion", "xSoftwareName", "xSoftwareVersion", "xCommand"}.FirstOrDefault(Function(n) V(f, n) = "")
        If missing IsNot Nothing Then Return Failure($"Required: {missing}")

        Dim command = V(f, "xCommand").ToLower
        Dim family = command.Split(":"c)(0), action = command.Substring(family.Length).TrimStart(":"c)
        If command = "trn:signature" Then Return Signature(f)
        If command = "oos:validate" Then
            ' A terminal may be used when the request names it.
            If V(f, "xOOSIdentifier") = "" Then Return Failure("Required: xOOSIdentifier")
            Return New Dictionary(Of String, String) From {{"xResult", "A"}, {"xStatus", "Approved"}, {"xError", ""}, {"xErrorCode", "00000"}}
        End If
        Dim reported = V(f, "xResponseResult") <> ""
        If Not reported AndAlso (Not Commands.ContainsKey(family) OrElse Not Commands(family).Contains(action)) Then Return Failure("Invalid Command")

        Dim t As New Txn With {.Command = command, .Family = family, .Action = action, .Invoice = V(f, "xInvoice"), .Entered = Date.Now, .Batch = CurrentBatch}
        If reported Then
            ' A transaction the device authorized itself, reported afterwards: kept as the request
            ' states it, with the terminal's identity, reference number and batch.
            t.Amount = Amount(f) : t.AuthCode = V(f, "xAuthCode") : t.ErrorText = V(f, "xResponseError")
            t.OOSIdentifier = V(f, "xOOSIdentifier") : t.OOSRefNum = V(f, "xResponseRefnum")
            If V(f, "xResponseBatch") <> "" Then t.Batch = CInt(V(f, "xResponseBatch"))
            t.Status = V(f, "xResponseResult") : t.Result = t.Status.Substring(0, 1).ToUpper
            t.ErrorCode = If(t.Result = "A", "00000", If(t.Result = "D", "00001", "00002"))
            t.Account = New Account With {.Kind = family, .Number = V(f, "xCardNum"), .Exp = V(f, "xExp"), .Name = V(f, "xName")}
        ElseIf FollowUps.Contains(action) Then
            FollowUp(f, t)
        Else
            NewTransaction(f, t)
            ' A chip card's request gets the host's answer for the card: 8A, "00" approved or "05" declined.
            If V(f, "xTag9F26") <> "" AndAlso t.Result <> "E" Then t.EmvResponse = "8A02" & If(t.Result = "A", "3030", "3035")
        End If

        t.RefNum = NextRefNum : NextRefNum += 1
        Transactions(t.RefNum) = t
        Console.WriteLine($"  {t.Command} {Money(t.Amount)} invoice '{t.Invoice}' -> {t.Status} {t.ErrorText} ({t.RefNum})")
        Dim answer = Reply(t)
        If t.Family = "ebtw" AndAlso V(f, "xRemainingBalanceEBTW") <> "" Then answer("xRemainingBalanceEBTW") = V(f, "xRemainingBalanceEBTW")
        Return answer
    End Function

    ''' <summary>A sale, authorization, credit, save, gift issue/redeem/balance: the account from the request.</summary>
    Private Sub NewTransaction(f As NameValueCollection, t As Txn)
        Dim problem = ""
        t.Account = ReadAccount(f, t.Family, problem)
        t.Amount = Amount(f)
        If t.Account Is Nothing Then Fail(t, problem) : Exit Sub

        Dim balance As Decimal = 0
        If t.Family = "gift" Then GiftBalances.TryGetValue(t.Account.Number, balance)
        Select Case t.Action
            Case "save"
                t.Amount = 0
            Case "balance"
                t.Amount = balance
            Case Else
                If t.Amount <= 0 AndAlso t.Action <> "activate" Then Fail(t, "Invalid Amount") : Exit Sub
                If t.Family = "gift" Then
                    If t.Action = "redeem" AndAlso t.Amount > balance Then Decline(t, "Insufficient Funds") : Exit Sub
                    GiftBalances(t.Account.Number) = balance + If(t.Action = "redeem", -t.Amount, t.Amount)
                ElseIf Decimal.Remainder(Decimal.Truncate(t.Amount * 100), 100) = 13 Then
                    Decline(t, "Insufficient Funds") : Exit Sub
                End If
        End Select
        Approve(t)
        If t.Family <> "gift" Then
            t.Token = Guid.NewGuid.ToString("N")
            Tokens(t.Token) = t.Account
        End If
    End Sub

    ''' <summary>capture, void, voidrefund, voidrelease, creditvoid, refund, adjust of an earlier transaction found by xRefNum.</summary>
    Private Sub FollowUp(f As NameValueCollection, t As Txn)
        Dim original As Txn = Nothing
        Dim refNum As Long
        Long.TryParse(V(f, "xRefNum"), refNum)
        If Not Transactions.TryGetValue(refNum, original) OrElse original.Family <> t.Family Then Fail(t, "Original Transaction Not Found") : Exit Sub
        t.Parent = original : t.Account = original.Account : t.Token = original.Token
        If original.Result <> "A" Then Fail(t, "Original Transaction Not Approved") : Exit Sub
        If original.Voided Then Fail(t, "Original Transaction Voided") : Exit Sub
        Dim isReturn = original.Action = "refund" OrElse original.Action = "credit"
        Dim requested = Amount(f)

        Select Case t.Action
            Case "void", "voidrelease"
                If isReturn Then Fail(t, "Original Is A Refund (use voidrefund)") : Exit Sub
                If t.Action = "voidrelease" AndAlso original.Action <> "authonly" Then Fail(t, "Original Is Not An Authorization") : Exit Sub
                original.Voided = True : t.Amount = original.Amount
            Case "voidrefund", "creditvoid"
                If Not isReturn Then Fail(t, "Original Is Not A Refund") : Exit Sub
                original.Voided = True : t.Amount = original.Amount
                If original.Parent IsNot Nothing Then original.Parent.Refunded -= original.Amount
            Case "capture"
                If original.Action <> "authonly" OrElse original.Captured Then Fail(t, "Original Is Not An Open Authorization") : Exit Sub
                If requested = 0 Then requested = original.Amount
                If requested > original.Amount Then Fail(t, "Amount Exceeds Authorized Amount") : Exit Sub
                original.Captured = True : original.Amount = requested : t.Amount = requested
            Case "refund"
                If isReturn OrElse (original.Action = "authonly" AndAlso Not original.Captured) Then Fail(t, "Original Is Not A Charge") : Exit Sub
                Dim remaining = original.Amount - original.Refunded
                If requested = 0 Then requested = remaining
                If requested > remaining Then Fail(t, "Amount Exceeds Original Amount") : Exit Sub
                original.Refunded += requested : t.Amount = requested
            Case "adjust"
                If isReturn OrElse requested <= 0 Then Fail(t, "Invalid Amount") : Exit Sub
                original.Amount = requested : t.Amount = requested
        End Select
        Approve(t)
    End Sub

    ''' <summary>trn:signature keeps the signature with the transaction xRefNum.</summary>
    Private Function Signature(f As NameValueCollection) As Dictionary(Of String, String)
        Dim refNum As Long
        Long.TryParse(V(f, "xRefNum"), refNum)
        If Not Transactions.ContainsKey(refNum) Then Return Failure("Original Transaction Not Found")
        ' The signature is only checked for presence here. It is not stored with the transaction,
        ' so no later report returns it, unlike a gateway that keeps uploaded signatures.
        If V(f, "xSignature") = "" Then Return Failure("Signature Required")
        Return New Dictionary(Of String, String) From {{"xResult", "A"}, {"xStatus", "Approved"}, {"xError", ""}, {"xErrorCode", "00000"}, {"xRefNum", refNum.ToString}}
    End Function

    ''' <summary>
    ''' The account from a token this stand-in issued, check routing and account, or a card: track data
    ''' (track 1, track 2 or a chip's tag 57) or a number and MMYY expiry. Card data the program encrypted
    ''' with the merchant key ("RSAv2:") is opened first.
    ''' </summary>
    Private Function ReadAccount(f As NameValueCollection, family As String, ByRef problem As String) As Account
        Dim saved As Account = Nothing
        If V(f, "xToken") <> "" Then
            If Tokens.TryGetValue(V(f, "xToken"), saved) AndAlso saved.Kind = family Then Return saved
            problem = "Invalid Token" : Return Nothing
        End If

        If family = "check" Then
            Dim routing = V(f, "xRouting"), accountNumber = V(f, "xAccount")
            If Not Regex.IsMatch(routing, "^\d{9}$") OrElse (3 * (D(routing, 0) + D(routing, 3) + D(routing, 6)) + 7 * (D(routing, 1) + D(routing, 4) + D(routing, 7)) + D(routing, 2) + D(routing, 5) + D(routing, 8)) Mod 10 <> 0 Then
                problem = "Invalid Routing Number" : Return Nothing
            End If
            If Not Regex.IsMatch(accountNumber, "^\d{4,17}$") Then problem = "Invalid Account Number" : Return Nothing
            Return New Account With {.Kind = family, .Number = accountNumber, .Name = V(f, "xName"), .EntryMethod = "Keyed"}
        End If

        Dim card As New Account With {.Kind = family, .Number = V(f, "xCardNum"), .Exp = V(f, "xExp").Replace("/", ""), .Name = V(f, "xName"), .EntryMethod = "Keyed"}
        Dim track = V(f, "xMagstripe")
        For Each encrypted In {card.Number, track}.Where(Function(x) x.Contains("RSAv2:"))
            Dim opened As String
            Try
                opened = OpenRSAv2(encrypted)
            Catch ex As Exception
                ' Not opened by this stand-in's key (or not in its form): refused, as card data.
                problem = "Invalid Encrypted Card Data" : Return Nothing
            End Try
            Dim inner = HttpUtility.ParseQueryString(opened)
            If inner("xCardNum") <> "" OrElse inner("xMagstripe") <> "" Then
                card.Number = If(inner("xCardNum"), "") : card.Exp = If(inner("xExp"), "") : track = If(inner("xMagstripe"), "")
            Else
                card.Number = "" : track = opened
            End If
        Next

        If track <> "" Then
            Dim m = Regex.Match(track, "%?B(\d{12,19})\^([^^]*)\^(\d{2})(\d{2})")
            If m.Success Then
                card.Name = m.Groups(2).Value.Trim
            Else
                m = Regex.Match(track, ";?(\d{12,19})=(\d{2})(\d{2})")
                If Not m.Success Then m = Regex.Match(track, "57[0-9A-F]{2}(\d{12,19})D(\d{2})(\d{2})", RegexOptions.IgnoreCase)
                If Not m.Success Then problem = "Invalid Track Data" : Return Nothing
            End If
            card.Number = m.Groups(1).Value : card.Exp = m.Groups(m.Groups.Count - 1).Value & m.Groups(m.Groups.Count - 2).Value
            card.EntryMethod = "Swipe"
        End If

        card.Number = Regex.Replace(card.Number, "[\s-]", "")
        If card.Number = "" Then problem = "Card Number Required" : Return Nothing
        If Not Regex.IsMatch(card.Number, "^\d{12,19}$") Then problem = "Invalid Card Number" : Return Nothing
        If family = "gift" OrElse family = "ebtw" Then Return card
        If Not Luhn(card.Number) Then problem = "Invalid Card Number" : Return Nothing
        If card.Exp = "" Then problem = "Expiration Date Required" : Return Nothing
        Dim month = If(Regex.IsMatch(card.Exp, "^\d{4}$"), CInt(card.Exp.Substring(0, 2)), 0)
        If month < 1 OrElse month > 12 Then problem = "Invalid Expiration Date" : Return Nothing
        If Date.Today >= New Date(2000 + CInt(card.Exp.Substring(2)), month, 1).AddMonths(1) Then problem = "Expired Card" : Return Nothing
        Return card
    End Function

    ''' <summary>Opens "RSAv2:" card data (AES key under the merchant's RSA key, IV, AES cipher text; base64, ":"-joined).</summary>
    Private Function OpenRSAv2(value As String) As String
        Dim parts = value.Substring(value.IndexOf("RSAv2:") + 6).Split(":"c)
        Using aes = System.Security.Cryptography.Aes.Create()
            aes.Key = MerchantKey.Decrypt(Convert.FromBase64String(parts(0)), True)
            aes.IV = Convert.FromBase64String(parts(1))
            Dim cipher = Convert.FromBase64String(parts(2))
            Using decryptor = aes.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length))
            End Using
        End Using
    End Function

    Private Sub Approve(t As Txn)
        Const letters = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        t.Result = "A" : t.Status = "Approved" : t.ErrorCode = "00000"
        t.AuthCode = New String(Enumerable.Range(0, 6).Select(Function(i) letters(Rnd.Next(letters.Length))).ToArray)
    End Sub

    Private Sub Decline(t As Txn, message As String)
        t.Result = "D" : t.Status = "Declined" : t.ErrorText = message : t.ErrorCode = "00001"
    End Sub

    Private Sub Fail(t As Txn, message As String)
        t.Result = "E" : t.Status = "Error" : t.ErrorText = message : t.ErrorCode = "00002"
    End Sub

    ''' <summary>A request that never became a transaction (missing field, unknown command).</summary>
    Private Function Failure(message As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"xResult", "E"}, {"xStatus", "Error"}, {"xError", message}, {"xErrorCode", "00002"}}
    End Function

    Private Function Reply(t As Txn) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String) From {{"xResult", t.Result}, {"xStatus", t.Status}, {"xError", t.ErrorText}, {"xErrorCode", t.ErrorCode}, {"xRefNum", t.RefNum.ToString}}
        If t.EmvResponse <> "" Then r("xEMVResponseData") = t.EmvResponse
        If t.Result = "A" Then
            r("xAuthCode") = t.AuthCode : r("xAuthAmount") = Money(t.Amount) : r("xBatch") = t.Batch.ToString
            If t.Token <> "" Then r("xToken") = t.Token
        End If
        If t.Account IsNot Nothing Then
            If t.Account.Kind = "check" Then
                r("xMaskedAccountNumber") = Mask(t.Account.Number, 0)
            Else
                r("xMaskedCardNumber") = Mask(t.Account.Number, 1)
                r("xCardType") = If(t.Family = "gift", "GiftCard", CardType(t.Account.Number))
                If t.Account.Exp <> "" Then r("xExp") = t.Account.Exp
            End If
            If t.Account.Name <> "" Then r("xName") = t.Account.Name
        End If
        If t.Invoice <> "" Then r("xInvoice") = t.Invoice
        If t.Family = "gift" AndAlso t.Account IsNot Nothing Then r("xRemainingBalance") = Money(If(GiftBalances.ContainsKey(t.Account.Number), GiftBalances(t.Account.Number), 0D))
        Return r
    End Function

#End Region

#Region "Report"

    Private Function Report(f As NameValueCollection) As Dictionary(Of String, String)
        ' As with Gateway, any non-empty xKey passes here. Report data and the merchant key
        ' therefore come back for any key, where a real gateway would answer only the key's own
        ' merchant.
        Dim missing = {"xKey", "xVersion", "xSoftwareName", "xSoftwareVersion", "xCommand"}.FirstOrDefault(Function(n) V(f, n) = "")
        If missing IsNot Nothing Then Return Failure($"Required: {missing}")

        Dim rows As New List(Of Dictionary(Of String, Object))
        Select Case V(f, "xCommand")
            Case "report:transactions", "report:transaction"
                ' Filtered by xInvoice, xRefNum and the xBeginDate..xEndDate range (yyyy-MM-dd HH:mm:ss,
                ' local time), oldest first. xFields picks the columns; xVoid and xEnteredDate always come.
                Dim fields = V(f, "xFields").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim).ToList
                Dim begin = ReportDate(V(f, "xBeginDate"), Date.MinValue), [end] = ReportDate(V(f, "xEndDate"), Date.MaxValue)
                For Each t In Transactions.Values.OrderBy(Function(x) x.RefNum)
                    If V(f, "xInvoice") <> "" AndAlso t.Invoice <> V(f, "xInvoice") Then Continue For
                    If V(f, "xRefNum") <> "" AndAlso t.RefNum.ToString <> V(f, "xRefNum") Then Continue For
                    If t.Entered < begin OrElse t.Entered > [end] Then Continue For
                    Dim cells = Row(t)
                    If fields.Count > 0 Then cells = cells.Where(Function(c) fields.Contains(c.Key, StringComparer.OrdinalIgnoreCase) OrElse c.Key = "xVoid" OrElse c.Key = "xEnteredDate").ToDictionary(Function(c) c.Key, Function(c) c.Value)
                    rows.Add(cells)
                Next
            Case "xgetaplurls", "report:ebtwapl"
                Dim state = Regex.Replace(V(f, "xEbtwState").ToLower, "[^a-z]", "")
                For Each type In {"Products", "Categories"}
                    rows.Add(New Dictionary(Of String, Object) From {{"Type", type}, {"URL", $"{BaseUrl}files/{type.ToLower}.{state}.json"}})
                Next
            Case "eplclient"
                rows.Add(New Dictionary(Of String, Object) From {{"URL", $"{BaseUrl}files/epl.csv"}})
            Case "report:merchantload4"
                ' The public half of the key this stand-in made at start, as base64 of the RSA key XML.
                Return New Dictionary(Of String, String) From {{"xResult", "S"}, {"xStatus", "Success"}, {"xError", ""},
                    {"xMerchantLoad4", Convert.ToBase64String(Encoding.UTF8.GetBytes(MerchantKey.ToXmlString(False)))}}
            Case Else
                Return Failure("Invalid Command")
        End Select
        Return New Dictionary(Of String, String) From {{"xResult", "S"}, {"xStatus", "Success"}, {"xError", ""},
            {"xReportData", Json(rows)}, {"xRecordsReturned", rows.Count.ToString}, {"xReportingMaxTransactions", "1000"}}
    End Function

    ''' <summary>A transaction as a report row, with the field names RequestFailedToConnectRecovery reads.</summary>
    Private Function Row(t As Txn) As Dictionary(Of String, Object)
        Dim a = If(t.Account, New Account)
        Return New Dictionary(Of String, Object) From {
            {"xRefNum", t.RefNum.ToString}, {"xInvoice", t.Invoice}, {"xCommand", t.Command}, {"xAmount", Money(t.Amount)},
            {"xEnteredDate", t.Entered.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)},
            {"xResponseResult", t.Status}, {"xResponseAuthCode", t.AuthCode}, {"xResponseError", t.ErrorText}, {"xErrorCode", t.ErrorCode},
            {"xResponseBatch", t.Batch.ToString}, {"xResponseAVSCode", ""}, {"xResponseCVVCode", ""}, {"xResponseEMVData", t.EmvResponse},
            {"xCardType", If(a.Kind = "cc", CardType(a.Number), If(a.Kind = "gift", "GiftCard", a.Kind))}, {"xEntryMethod", a.EntryMethod},
            {"xExp", a.Exp}, {"xName", a.Name}, {"xMaskedCardNumber", Mask(a.Number, If(a.Kind = "check", 0, 1))}, {"xToken", t.Token},
            {"xOOSIdentifier", t.OOSIdentifier}, {"xOOSRefnum", t.OOSRefNum}, {"xVoid", If(t.Voided, 1, 0)}}
    End Function

    ''' <summary>The list files named by xgetaplurls and eplclient, made from the tables above.</summary>
    Private Function ListFile(name As String, ByRef contentType As String) As String
        Dim today = Date.Today.ToString("yyyyMMdd")
        If name = "epl.csv" Then
            contentType = "text/csv"
            Dim lines = EplProducts.Select(Function(p) String.Join(",", {p.Upc, p.Upc.PadLeft(14, "0"c), p.Description, "", p.Category, p.SubCategory, p.SubCategory, "Store Brand", today, "A"}.Select(Function(x) """" & x & """")))
            Return "UPC,GTIN,Description,FLC,CategoryDescription,SubCategoryDescription,FinestCategoryDescription,ManufacturerName,ChangeDate,ChangeIndicator" & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf
        End If
        ' Any state name made of letters matches here, and the same product and category tables
        ' are served for every state, including an empty one. A real list differs from state to
        ' state.
        If Not Regex.IsMatch(name, "^(products|categories)\.[a-z]*\.json$") Then Return Nothing
        contentType = "application/json"
        If name.StartsWith("categories") Then
            Return Json(AplCategories.Select(Function(c, i) New Dictionary(Of String, Object) From {
                {"RecordIdentificationCode", "C"}, {"RecordSequenceNumber", (i + 1).ToString}, {"MessageType", "A"}, {"CategoryCode", c.Category},
                {"CategoryDescription", c.Description}, {"SubCategoryCode", c.SubCategory}, {"SubCategoryDescription", c.SubDescription}, {"BenefitUnitDescription", c.Unit}}))
        End If
        Return Json(AplProducts.Select(Function(p, i)
                                           Dim c = AplCategories.First(Function(x) x.Category = p.Category AndAlso x.SubCategory = p.SubCategory)
                                           Return New Dictionary(Of String, Object) From {
                                               {"RecordIdentificationCode", "P"}, {"RecordSequenceNumber", (i + 1).ToString}, {"MessageType", "A"},
                                               {"UPC_PLUIndicator", If(p.Upc.TrimStart("0"c).Length <= 5, "1", "0")}, {"UPC_PLU", p.Upc}, {"ItemDescription", p.Description},
                                               {"CategoryCode", p.Category}, {"CategoryDescription", c.Description}, {"SubCategoryCode", p.SubCategory},
                                               {"SubCategoryDescription", c.SubDescription}, {"UnitOfMeasure", p.Unit}, {"PackageSize", p.Size},
                                               {"BenefitQuantity", p.Benefit}, {"BenefitUnitDescription", c.Unit}, {"ItemPrice", p.Price}, {"PriceType", "1"},
                                               {"CardAcceptorIdentificationCode", ""}, {"DateEffective", today}, {"DateEnd", "99991231"},
                                               {"UPC_UPLDataLength", p.Upc.Length.ToString}, {"PurchaseIndicator", "1"}, {"ManualVoucherIndicator", "0"}}
                                       End Function))
    End Function

#End Region

#Region "Helpers"

    Private Function V(f As NameValueCollection, name As String) As String
        Return If(f(name), "").Trim
    End Function

    Private Function D(digits As String, index As Integer) As Integer
        Return AscW(digits(index)) - AscW("0"c)
    End Function

    Private Function Amount(f As NameValueCollection) As Decimal
        Dim value As Decimal
        Decimal.TryParse(V(f, "xAmount"), NumberStyles.Number, CultureInfo.InvariantCulture, value)
        Return value
    End Function

    Private Function Money(value As Decimal) As String
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    Private Function ReportDate(value As String, otherwise As Date) As Date
        Dim result As Date
        Return If(Date.TryParseExact(value, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, result), result, otherwise)
    End Function

    Private Function Luhn(number As String) As Boolean
        Dim sum = 0
        For i = 0 To number.Length - 1
            Dim digit = D(number, number.Length - 1 - i)
            If i Mod 2 = 1 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    ''' <summary>The first <paramref name="show"/> characters and the last four, the rest as x.</summary>
    Private Function Mask(number As String, show As Integer) As String
        If number.Length <= show + 4 Then Return number
        Return number.Substring(0, show) & New String("x"c, number.Length - show - 4) & number.Substring(number.Length - 4)
    End Function

    Private Function CardType(number As String) As String
        Dim six = If(number.Length >= 6 AndAlso Regex.IsMatch(number.Substring(0, 6), "^\d{6}$"), CInt(number.Substring(0, 6)), 0)
        Select Case True
            Case number.StartsWith("4") : Return "Visa"
            Case six >= 510000 AndAlso six < 560000, six >= 222100 AndAlso six < 272100 : Return "MasterCard"
            Case number.StartsWith("34"), number.StartsWith("37") : Return "Amex"
            Case number.StartsWith("6011"), number.StartsWith("65"), six >= 644000 AndAlso six < 650000 : Return "Discover"
            Case number.StartsWith("36"), number.StartsWith("38"), six >= 300000 AndAlso six < 306000 : Return "Diners"
            Case six >= 352800 AndAlso six < 359000 : Return "JCB"
            Case Else : Return "Unknown"
        End Select
    End Function

    Private Function Encode(reply As Dictionary(Of String, String)) As String
        Return String.Join("&", reply.Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value)))
    End Function

    ''' <summary>Rows as a JSON array of objects; values are text or whole numbers.</summary>
    Private Function Json(rows As IEnumerable(Of Dictionary(Of String, Object))) As String
        Return "[" & String.Join(",", rows.Select(Function(r) "{" & String.Join(",", r.Select(Function(kv) Quote(kv.Key) & ":" & If(TypeOf kv.Value Is String, Quote(CStr(kv.Value)), CStr(kv.Value)))) & "}")) & "]"
    End Function

    Private Function Quote(text As String) As String
        Dim sb As New StringBuilder("""")
        For Each c In text
            If c = """"c OrElse c = "\"c Then
                sb.Append("\"c).Append(c)
            ElseIf AscW(c) < 32 Then
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.Append(""""c).ToString
    End Function

#End Region

End Module
