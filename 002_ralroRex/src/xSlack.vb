' Posts messages to Slack incoming webhooks. The Try entry points check for a missing hook and
' turn any failure into a logged False or a silent return, while SendMessage and SendAttachment
' build a SlackPayload and throw after logging. Both payload shapes pass their text through
' ResolveMarkup, which expands the refnum tags made by SlackRefnum, and then through
' CombineUsersText, which puts mention tags from SlackEntity subclasses in front. SendHook is the
' one place that masks sensitive data in the payload and attachment texts, serializes to JSON and
' uploads it; SendHookAsync follows the same path with awaits.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Public Module xSlack

#Region "Classes"
    '----------------------------------
    ' Send an incoming webhook to slack
    '----------------------------------

#Region "Methods"

    '---------------------------------------------
    'Sends message to slack subject then sends
    'the exception message specified by 'text'
    '---------------------------------------------
    Public Function TrySendMessage(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, ByVal borderColor As Color, Optional ByVal alertUsers As SlackEntity() = Nothing) As Boolean
        Try
            ' A missing hook is logged and reported as False instead of raising.
            If hook Is Nothing Then
                logger.Log("SlackHook not set.")
                Return False
            End If

            ' A default Color, which equals Nothing, selects a plain text message; any other color
            ' sends the text inside a single colored attachment instead.
            If borderColor = Nothing Then
                SendMessage(hook, subjectUsername, text, alertUsers)
            Else
                SendAttachment(hook, subjectUsername, text, alertUsers, borderColor)
            End If

            Return True

        Catch ex As Exception
            ' The failed message is logged with sensitive data masked, then the exception is
            ' logged and swallowed, so the caller only sees False.
            logger.Log($"Slack Subject: {subjectUsername}  Message: {MaskSensitiveData(text, False)}")
            logger.LogException_LogOnly(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same contract as the colored overload, but this one always sends plain text.
    ''' </summary>
    Public Function TrySendMessage(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, Optional ByVal alertUsers As SlackEntity() = Nothing) As Boolean
        Try
            If hook Is Nothing Then
                logger.Log("SlackHook not set.")
                Return False
            End If

            SendMessage(hook, subjectUsername, text, alertUsers)

            Return True
        Catch ex As Exception
            logger.Log($"Slack Subject: {subjectUsername}  Message: {MaskSensitiveData(text, False)}")
            logger.LogException_LogOnly(ex, "")
            Return False
        End Try
    End Function

    '----------------------
    'Just sends the message
    '----------------------
    Public Sub SendMessage(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, Optional ByVal alertUsers As SlackEntity() = Nothing)
        Try
            ' The refnum markup is expanded first, then the mention tags are put in front, and the
            ' combined text goes into the payload's top-level text field.
            SendHook(hook, New SlackPayload() With {.username = subjectUsername, .text = CombineUsersText(alertUsers, ResolveMarkup(text))})
        Catch ex As Exception
            ' Logs, then throws whatever the logger returns, so unlike the Try variants this
            ' passes failures on to the caller.
            Throw logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    '----------------------------------
    'Attachments are expected to send 
    'color, page, and image attachments
    '----------------------------------
    Public Sub TrySendAttachment(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, ByVal alertUsers As SlackEntity(), ByVal borderColor As Color)
        Try
            ' Unlike TrySendMessage there is no result to check: a missing hook or any failure is
            ' only logged, and Exit is logged in Finally on every path.
            logger.Log("Enter")

            If hook Is Nothing Then
                logger.Log("SlackHook not set.")
                Return
            End If

            SendAttachment(hook, subjectUsername, text, alertUsers, borderColor)
        Catch ex As Exception
            logger.LogException_LogOnly(ex, "")
        Finally
            logger.Log("Exit")
        End Try
    End Sub

    Public Sub SendAttachment(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, ByVal alertUsers As SlackEntity(), ByVal borderColor As Color)
        ' adds color attachment (red/green border for success/fail)
        Try
            ' The username stays on the payload while the text moves into the attachment, so
            ' payload.text stays Nothing on this path.
            SendHook(hook, New SlackPayload() With {
                                .username = subjectUsername,
                                .attachments = New SlackAttachment() {New SlackAttachment() With {
                                        .text = CombineUsersText(alertUsers, ResolveMarkup(text)),
                                        .color = borderColor.ToHexHTML()
                                        }
                                    }
                             })
        Catch ex As Exception
            Throw logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    '---------------------
    'Posts payload to hook
    '---------------------
    Private Sub SendHook(ByVal hook As SlackHook, ByVal payload As SlackPayload)
        Try
            logger.Log("Enter")

            ' Masking runs after mentions and refnum references are built, so it sees the expanded
            ' text; attachments may be Nothing, hence the empty-array fallback.
            payload.text = MaskSensitiveData(payload.text, False)
            For Each attachment In If(payload.attachments, Array.Empty(Of SlackAttachment))
                attachment.text = MaskSensitiveData(attachment.text, False)
            Next

            Dim jsonString = payload.ToJSON
            ' VB literals have no escapes, so this turns a serialized backslash-backslash-n into
            ' backslash-n; text that holds a literal backslash followed by n thereby reaches Slack
            ' as a real newline, given that JSON escapes a backslash as two.
            Dim jsonPayload = jsonString.Replace("\\n", "\n")
            xWeb.UploadString(hook.URL, jsonPayload, "application/json", 60000, False, "", False)
        Catch ex As Exception
            Throw logger.LogException_LogOnly(ex, "")
        Finally
            logger.Log("Exit")
        End Try
    End Sub

    Private Function CombineUsersText(ByVal alertUsers As SlackEntity(), ByVal text As String) As String
        ' A Nothing array gives Nothing, and Nothing entries map to Nothing instead of failing on
        ' Tag. Example: a SlackUser U1 and a SlackGroup here give the tags <@U1> <!here>, joined
        ' with a space ahead of the text.
        Dim usersText As String = If(alertUsers Is Nothing, Nothing, alertUsers.ToList.ConvertAll(Function(x) If(x Is Nothing, Nothing, x.Tag)).ToJoin(" "))

        Return {usersText, text}.ToJoin(" ")
    End Function

    ''' <summary>
    ''' Example: 42 becomes &lt;refnum&gt;42&lt;/refnum&gt;, which ResolveMarkup replaces with the
    ''' formatted reference when the text is sent.
    ''' </summary>
    Public Function SlackRefnum(refnum As Long) As String
        Return $"<refnum>{refnum}</refnum>"
    End Function


    '------------------------------------
    'Resolves markups specified in the 
    'text parameter as specified by <>...
    '------------------------------------
    Private Function ResolveMarkup(ByVal text As String) As String
        ' The format uses the refnum twice, once before and once after the pipe, which matches
        ' Slack's <target|label> link form.
        Return ResolveMarkup(text, "refnum", "<https://x1.belvilix.com/report/rptpwd/{0}|{0}>")
    End Function

    Private Function ResolveMarkup(ByVal text As String, ByVal tag As String, ByVal format As String) As String
        Try
            Dim openTag As String = $"<{tag}>"
            Dim closeTag As String = $"</{tag}>"

            Do
                ' The loop ends as soon as this yields an empty string, whether there is no tag
                ' left or the tag pair is empty.
                Dim ref As String = text.BetweenString(openTag, closeTag)

                If ref = "" Then Exit Do

                ' Replace swaps every occurrence of that exact tagged value at once, so repeats of
                ' the same refnum are handled in one pass, and the tag pair that was found is gone
                ' before the next search.
                text = text.Replace(openTag & ref & closeTag, F(format, ref))
            Loop

            Return text
        Catch ex As Exception
            Throw logger.LogException_LogOnly(ex, "")
        End Try
    End Function
#End Region

    Public Class Slack
#Region "Constants"
        ''' <summary>
        ''' Mention strings in Slack's special-mention syntax, meant for message text; they are
        ''' shared settable properties, so a change affects every later caller.
        ''' </summary>
        Public Shared Property Here As String = "<!here|here>"
        Public Shared Property Channel As String = "<!channel|channel>" '    <- same as @channel
#End Region
    End Class

    Public Class SlackHook
        ''' <summary>
        ''' Only the URL is kept; SendHook posts the JSON body to it.
        ''' </summary>
        Public ReadOnly URL As String
        Public Sub New(ByVal url As String)
            Me.URL = url
        End Sub
    End Class

    Public MustInherit Class SlackEntity
        Public ReadOnly EntityID As String
        ''' <summary>
        ''' Each subclass renders its ID in Slack mention syntax, and CombineUsersText puts these
        ''' tags in front of the message.
        ''' </summary>
        Public MustOverride ReadOnly Property Tag As String

        Public Sub New(ByVal entityID As String)
            Me.EntityID = entityID
        End Sub
    End Class

    Public Class SlackUser
        Inherits SlackEntity
        Public Sub New(ByVal id As String)
            MyBase.New(id)
        End Sub

        Public Overrides ReadOnly Property Tag As String
            Get
                ' User mention form: ID U1 gives <@U1>.
                Return $"<@{EntityID}>"
            End Get
        End Property
    End Class

    Public Class SlackGroup
        Inherits SlackEntity
        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Overrides ReadOnly Property Tag As String
            Get
                ' Special-mention form: name here gives <!here>, which is Slack.Here without the
                ' label.
                Return $"<!{EntityID}>"
            End Get
        End Property
    End Class

    Public Class SlackPayload
        ''' <summary>
        ''' The lowercase names mirror Slack's webhook JSON keys; this module never sets channel.
        ''' </summary>
        Public Property channel As String

        Public Property username As String

        Public Property text As String

        Public Property attachments As SlackAttachment()
    End Class

    ''' <summary>
    ''' SendAttachment fills only text and color; the other fields keep their defaults.
    ''' </summary>
    Public Class SlackAttachment
        Public Property fallback As String

        Public Property color As String

        Public Property pretext As String

        Public Property author_name As String

        Public Property author_link As String

        Public Property author_icon As String

        Public Property title As String

        Public Property title_link As String

        Public Property text As String

        Public Property mrkdwn_in As String

        Public Property image_url As String

        Public Property thumb_url As String

        Public Property footer As String

        Public Property footer_icon As String

        Public Property ts As Integer
    End Class

#End Region

#Region "Unused"
    ''' <summary>
    ''' Async counterpart of SendMessage, with the same text building and the same throw after
    ''' logging.
    ''' </summary>
    Public Async Function SendMessageAsync(ByVal hook As SlackHook, ByVal subjectUsername As String, ByVal text As String, Optional ByVal alertUsers As SlackEntity() = Nothing) As Task
        Try
            Await SendHookAsync(hook, New SlackPayload() With {.username = subjectUsername, .text = CombineUsersText(alertUsers, ResolveMarkup(text))}).ConfigureAwait(False)
        Catch ex As Exception
            Throw logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    Private Async Function SendHookAsync(ByVal hook As SlackHook, ByVal payload As SlackPayload) As Task
        Try
            logger.Log("Enter")
            payload.text = MaskSensitiveData(payload.text, False)
            For Each attachment In If(payload.attachments, Array.Empty(Of SlackAttachment))
                attachment.text = MaskSensitiveData(attachment.text, False)
            Next

            ' The same masking, newline rewrite and upload as SendHook, awaited without resuming
            ' on the captured context.
            Await xWeb.UploadStringAsync(hook.URL, payload.ToJSON.Replace("\\n", "\n"), "application/json", 60000, False, "", False).ConfigureAwait(False)
        Catch ex As Exception
            Throw logger.LogException_LogOnly(ex, "")
        Finally
            logger.Log("Exit")
        End Try
    End Function
#End Region

End Module
