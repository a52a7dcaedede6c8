' Holds SMTP settings in module-level state and sends mail through System.Net.Mail, with retries
' and a failover server. solvodexEmailSettings must run first. It fills the primary and failover
' providers in xEmail, plus the default sender, error and BCC addresses that SendEmail reads on
' every call. SendEmail builds one MailMessage with recipients, attachments, inline images,
' headers and a body view carrying the footers. It then tries the primary host, retries some
' failures, and may resend through the failover host and send a notice to Email_Errors_To. Option
' Compare Text makes the = and <> string tests here case-insensitive, and in those tests Nothing
' equals an empty string.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports ralroRex.modLogger

Public Module solvodexEmail

    ''' <summary>
    ''' Connection details for one SMTP server. Port stays text and is converted with NzInt only
    ''' when SendEmail builds the SmtpClient.
    ''' </summary>
    Public Structure Email_Provider
        Public Host As String
        Public Port As String
        Public UserName As String
        Public Password As String

        Public Sub New(ByVal setHost As String, ByVal setPort As String, ByVal setUserName As String, ByVal setPassword As String)
            Host = setHost
            Port = Nz(setPort, "25")
            UserName = setUserName
            Password = setPassword
        End Sub
    End Structure

    ''' <summary>
    ''' Shared settings written by solvodexEmailSettings. Email_Global_BCC_To is a comma-separated
    ''' list added as BCC to every message SendEmail sends, and Email_Errors_To receives the
    ''' failover notice.
    ''' </summary>
    Public Email_Errors_To As String
    Public Email_Errors_SubjectPrefix As String
    Public Email_LongSQLQueries_To As String
    Public Email_Global_BCC_To As String
    Public Email_DefaultFromAddress As String
    Public Email_DefaultFromName As String
    Public Email_SettingsSet As Boolean

    ''' <summary>
    ''' Must be called before SendEmail. If failoverProvider is omitted, the failover structure has
    ''' no Host, so SendEmail throws instead of failing over once the primary host has failed.
    ''' </summary>
    Public Sub solvodexEmailSettings(ByVal host As String, ByVal port As String, ByVal username As String, ByVal password As String, ByVal defaultFromAddress As String, ByVal defaultFromName As String, ByVal errorsTo As String, ByVal longSqlQueriesTo As String, ByVal globalBccTo As String, Optional ByVal failoverProvider As Email_Provider = Nothing)
        Logger.Log("Setting SMTP Host: " & Nz(host, ""))
        xEmail.Email_Provider_Primary.Host = host
        xEmail.Email_Provider_Primary.Port = Nz(port, "25")
        xEmail.Email_Provider_Primary.UserName = username
        xEmail.Email_Provider_Primary.Password = password

        xEmail.Email_Provider_Failover = failoverProvider

        Email_DefaultFromAddress = defaultFromAddress
        Email_DefaultFromName = defaultFromName

        Email_Errors_To = errorsTo
        Email_LongSQLQueries_To = longSqlQueriesTo
        Email_Global_BCC_To = globalBccTo
        ' Settings count as set only when a primary host was given; a Nothing host compares equal
        ' to "" here, so it also gives False.
        Email_SettingsSet = (xEmail.Email_Provider_Primary.Host <> "")
    End Sub

    ''' <summary>
    ''' Builds a footer line naming the file and line of the stack frame that solvodexCore returns
    ''' for ex. The result is empty when ex is Nothing or no frame is found.
    ''' </summary>
    Public Function GetExceptionFooter(ByVal ex As Exception, ByVal html As Boolean) As String
        Dim footer As String = ""
        If Not ex Is Nothing Then
            Try
                ' Any failure while reading the frame is swallowed, so a footer problem never
                ' stops the mail from being sent.
                Dim frame = solvodexCore.GetCurrentStackFrame(ex)
                If Not frame Is Nothing Then
                    footer &= F("{CR}Generated At: {0} line {1}", frame.GetFileName, Nz(frame.GetFileLineNumber, ""))
                End If
            Catch : End Try
        End If

        If html Then
            ' HTML rendering ignores CR LF line breaks, so in an HTML body they become <br> tags.
            footer = footer.Replace(vbCrLf, "<br>")
        End If
        Return footer
    End Function

End Module

Namespace xEmail
Public Module xEmail

    Friend Email_Provider_Primary As Email_Provider
    Friend Email_Provider_Failover As Email_Provider

    ''' <summary>
    ''' Every failure is logged and rethrown by the outer Catch, except a "mailbox unavailable or
    ''' not local" reply, which is logged and then dropped without failover.
    ''' </summary>
    Public Sub SendEmail(ByVal toCsv As String, ByVal subject As String, ByVal body As String, Optional ByVal fromAddress As String = "", Optional ByVal fromName As String = "", Optional ByVal ccCsv As String = "", Optional ByVal bccCsv As String = "", Optional ByVal attachmentsPipeSeparated As String = "", Optional ByVal isBodyHtml As Boolean = True, Optional ByVal debugMessage As String = "", Optional ByVal debugEmailTo As String = "", Optional ByVal debugEmailFrom As String = "", Optional ByVal debugEmailFromName As String = "", Optional ByVal footer As String = "", Optional ByVal millisecondsTimeoutBeforeSending As Integer = 0, Optional ByVal exception As Exception = Nothing, Optional ByVal emailHeader As String = "", Optional emailPriority As MailPriority = MailPriority.Normal)
        Try
            ' Address and name come from the defaults together, so a caller-given fromName is
            ' discarded whenever fromAddress is empty.
            If fromAddress = "" Then
                fromAddress = Email_DefaultFromAddress
                fromName = Email_DefaultFromName
            End If
            If fromAddress = "" Then Throw New Exception("Missing: 'From' Address")

            'Mask sensitive data
            body = MaskSensitiveData(body, False)

            Dim message As New MailMessage()
            message.From = New MailAddress(fromAddress, fromName)

            toCsv = Replace(toCsv, ";", ",")
            ccCsv = Replace(ccCsv, ";", ",")
            bccCsv = Replace(bccCsv, ";", ",")

            For Each n In Split(toCsv, ",")
                If n.Trim <> "" Then message.To.Add(New MailAddress(n.Trim))
            Next
            ' Empty pieces are skipped, so an input such as "," also ends here with the missing-To
            ' error.
            If message.To.Count = 0 Then Throw New Exception("Missing: 'To' Address")

            For Each n In Split(ccCsv, ",")
                If n.Trim <> "" Then message.CC.Add(New MailAddress(n.Trim))
            Next
            For Each n In Split(bccCsv, ",")
                If n.Trim <> "" Then message.Bcc.Add(New MailAddress(n.Trim))
            Next
            For Each n In Split(Email_Global_BCC_To, ",")
                If n.Trim <> "" Then message.Bcc.Add(New MailAddress(n.Trim))
            Next

            Dim embeddedImages As New System.Collections.Generic.List(Of LinkedResource)
            ' Each pipe-separated entry is a file path; entries starting with "cid:" in any case
            ' become inline images instead of attachments.
            For Each n In Split(attachmentsPipeSeparated, "|")
                If n.ToLower.Trim.StartsWith("cid:") Then
                    'embedded attachment
                    n = xMid(n.Trim, 5)
                    ' Every inline resource is declared image/jpeg, whatever its file type.
                    Dim myImage As New LinkedResource(n, "image/jpeg")

                    ' The content ID is the file name without extension, after its first hyphen:
                    ' "C:\img\42-logo.jpg" gives "logo". With no hyphen, IndexOf returns -1, i
                    ' becomes 0 and the whole name is kept. The HTML body refers to the image as
                    ' cid:logo.
                    Dim contentID As String = System.IO.Path.GetFileNameWithoutExtension(n)
                    Dim i = contentID.IndexOf("-") + 1
                    contentID = contentID.Substring(i)

                    myImage.ContentId = contentID

                    ' Embedded images are linked to the HTML view built after the footer is added.
                    embeddedImages.Add(myImage)

                    ' Any inline image forces an HTML body, because only the HTML view carries
                    ' linked resources.
                    isBodyHtml = True
                ElseIf n.Trim <> "" Then
                    'normal attachment
                    message.Attachments.Add(New Attachment(n.Trim))
                End If
            Next
            ' Line breaks are replaced with spaces because MailMessage rejects them in a subject.
            message.Subject = subject.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")

            message.Priority = emailPriority
            If emailHeader.Trim <> "" Then
                ' emailHeader holds "Name: value" lines separated by CR or CR LF; stray LFs are
                ' stripped from each part. Only the text between the first and second colon
                ' becomes the value, and a line without a colon is ignored. "X-Priority: 1" also
                ' raises Priority to High, overriding emailPriority.
                Dim collection = emailHeader.Split(vbCr)
                For X = 0 To collection.Length - 1
                    Dim components = collection(X).Split(":")
                    Dim name = Trim(components(0)).Replace(vbLf, "")
                    If components.Count > 1 Then
                        Dim value = Trim(components(1)).Replace(vbLf, "")
                        If name <> "" OrElse value <> "" Then
                            message.Headers.Add(name, value)
                            If name.ToLower = "x-priority" AndAlso value = "1" Then
                                message.Priority = MailPriority.High
                            End If
                        End If
                    End If
                Next
            End If

            ' Masking ran earlier, so the footer and the exception footer appended here are sent
            ' unmasked.
            body = body & footer & GetExceptionFooter(exception, isBodyHtml)

            ' The view matching isBodyHtml is built from the footer-appended body.
            If isBodyHtml Then
                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(body, System.Text.Encoding.UTF8, "text/html")
                For Each img In embeddedImages
                    htmlView.LinkedResources.Add(img)
                Next
                message.AlternateViews.Add(htmlView)
            Else
                message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(body, System.Text.Encoding.UTF8, "text/plain"))
            End If

            ' An unclassified error retries the primary host while the counter is 0, 1 or 2, so
            ' the primary is tried at most four times before failover. A "too many connection"
            ' error skips these retries and goes straight to failover.
            Dim numberOfNetworkErrors As Integer = 0
            Dim client As New SmtpClient
            Dim isPrimaryClient As Boolean = True
            Do

                Try
                    Logger.Log("Email Provider Host: " & Email_Provider_Primary.Host)
                    ' A fresh SmtpClient is built on each attempt, and the previous one, including
                    ' the initial unused client, is disposed first.
                    client.Dispose()
                    client = New SmtpClient(Email_Provider_Primary.Host, NzInt(Email_Provider_Primary.Port, 0))
                    client.Credentials = New System.Net.NetworkCredential(Email_Provider_Primary.UserName, Email_Provider_Primary.Password)
                    client.Send(message)
                    Exit Do

                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    ' An address error would fail on any server, so it is rethrown at once, with
                    ' no retry or failover.
                    If ex.Message.ToLower.Contains("invalid address") OrElse ex.Message.ToLower.Contains("invalid email address") Then
                        DisposeEmail(client, message)
                        Throw
                    End If

                    If ex.Message.ToLower.Contains("mailbox unavailable or not local") Then
                        Logger.LogException(ex, "")
                        ' Clearing this flag skips the failover block, so the loop exits and the
                        ' message is dropped after logging; no exception reaches the caller.
                        isPrimaryClient = False
                    ElseIf ex.Message.ToLower.Contains("too many connection") Then
                        'do nothing, this is just volume related, it should go through shortly
                    ElseIf numberOfNetworkErrors <= 2 Then
                        numberOfNetworkErrors += 1
                        Continue Do
                    End If

                    ' Reached once the retries are used up or after a connection-limit error.
                    If isPrimaryClient Then
                        If Email_Provider_Failover.Host = "" Then
                            DisposeEmail(client, message)
                            Throw New Exception("Error: " & ex.Message & "; Failover Host not provided.")
                        Else
                            Try
                                client.Dispose()
                                client = New SmtpClient(Email_Provider_Failover.Host, NzInt(Email_Provider_Failover.Port, 0))
                                client.Credentials = New System.Net.NetworkCredential(Email_Provider_Failover.UserName, Email_Provider_Failover.Password)
                                ' After the failover send succeeds, a separate notice goes to
                                ' Email_Errors_To. A failure of the notice is only logged, so the
                                ' message already sent is not reported as failed.
                                client.Send(message)
                                Try

                                    Dim failoverMessage As New MailMessage()
                                    failoverMessage.From = New MailAddress(Email_DefaultFromAddress, Email_DefaultFromName)
                                    failoverMessage.To.Add(New MailAddress(Email_Errors_To))
                                    failoverMessage.Subject = "Primary Email Server - Connection Failed"

                                    Dim failoverBody As String = F("Primary email server is down." &
                                        "<br /><br />Host: {0}" &
                                        "<br />Port: {1}" &
                                        "<br /><br />--------------------<br /><br />Email generated by failover server." &
                                        "<br /><br />Host: {3}" &
                                        "<br />Port: {4}",
                                        Email_Provider_Primary.Host, Email_Provider_Primary.Port, ex.Message, Email_Provider_Failover.Host, Email_Provider_Failover.Port)
                                    failoverMessage.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(failoverBody, System.Text.Encoding.UTF8, "text/html"))
                                    failoverMessage.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(failoverBody, System.Text.Encoding.UTF8, "text/html"))
                                    client.Send(failoverMessage)
                                Catch noticeException As Exception
                                    Logger.LogException_LogOnly(noticeException, "")
                                End Try
                            Catch failoverException As Exception
                                DisposeEmail(client, message)
                                ' Both server errors are combined into one exception for the
                                ' caller.
                                Throw New Exception("Primary Host Error: " & ex.Message & "; Failover Host Error : " & failoverException.Message)
                            End Try
                        End If
                    End If
                End Try
                ' Every path that neither retries nor throws leaves the loop here.
                Exit Do
            Loop

            DisposeEmail(client, message)

        Catch ex As Exception
            ' Exceptions thrown above, including the combined failover errors, are logged here and
            ' then thrown on to the caller.
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the client, each attachment and each alternate view with its linked resources,
    ''' releasing the file handles they hold.
    ''' </summary>
    Public Sub DisposeEmail(ByVal client As SmtpClient, ByVal message As MailMessage)
        client.Dispose()
        For Each graph In message.Attachments
            graph.Dispose()
        Next
        For Each view In message.AlternateViews
            view.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Matches one or more addresses joined by commas. Each address has dot-separated local-part
    ''' atoms, an @, hyphenated domain labels and a final label of 2 to 63 letters, optionally
    ''' followed by a comma.
    ''' </summary>
    Private EmailRegex_VB As String = "^([a-zA-Z0-9!#$%&'*+/=?^_`{|}~-]+(\.[a-zA-Z0-9!#$%&'*+/=?^_`{|}~-]+)*@[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*(\.[a-zA-Z]{2,63})[,]?)+$"

    Public Function IsValidEmailAddress(ByVal email As String, Optional ByVal allowNa As Boolean = False, Optional ByVal allowPeriod As Boolean = False) As Boolean
        If email.ToLower = "n/a" Then
            If allowNa Then
                Return True
            Else
                Return False
            End If
        ElseIf email = "." Then
            If allowPeriod Then
                Return True
            Else
                Return False
            End If
        End If

        email = email.Replace(";", ",")
        For Each n In email.Split(",")
            Try
                Dim mailAddress As New MailAddress(n)
                'Some strings incorrectly pass MailAddress's test as being a valid email address,
                'with leading and trailing dots; so need another test to see if it's really valid.
                If Not Regex.IsMatch(Trim(n), EmailRegex_VB) Then Return False
            Catch ex As Exception
                Return False
            End Try
        Next
        Return True
    End Function

End Module
End Namespace
