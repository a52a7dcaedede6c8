Option Compare Text
Imports ralroRex
Imports Newtonsoft.Json
Imports ralroRex.solvodexCore
Imports ralroRex.modLogger
Namespace PaymentEngine.Bbpos
Module InputRequestParser
    ''' <summary>
    ''' Callers get either the dictionary built from the query text or a one-entry "Invalid Request"
    ''' dictionary; only unexpected failures throw.
    ''' </summary>
    Friend Function ParseDeepLinkRequest(deepLinkRequest As String) As solvodexDictionary
        Try
            Logger.Log("Enter", "ParseDeepLinkRequest")
            ' The key is masked before the other sensitive data, so the raw link never reaches the
            ' log.
            Logger.Log(Message:=MaskSensitiveData(PaymentEngineExt.MaskBelvilixKey(deepLinkRequest)), "ParseDeepLinkRequest")
            ' Only the text after the last "/transaction?" is used. If the marker is missing or
            ' nothing follows it, a one-entry dictionary keyed "Invalid Request" is returned
            ' instead of throwing.
            Dim regularRequest = Split(deepLinkRequest, "/transaction?")
            If Not regularRequest.Any OrElse regularRequest.Length < 2 Then
                Return New solvodexDictionary("Invalid Request", "Invalid  Request" & MaskSensitiveData(deepLinkRequest))
            End If
            Dim requestDetails As String = ""
            If regularRequest.GetValue(regularRequest.Length - 1).ToString() <> "" Then
                ' For "a/transaction?b/transaction?amt=5" this keeps "amt=5".
                requestDetails = regularRequest.GetValue(regularRequest.Length - 1).ToString()
            Else
                Return New solvodexDictionary("Invalid Request", "Invalid  Request" & MaskSensitiveData(deepLinkRequest))
            End If

            Dim request As New solvodexDictionary(requestDetails)
            Return request

        Catch ex As Exception
            ' Exceptions are logged and propagate rather than becoming an "Invalid Request"
            ' result.
            Throw Logger.LogException_LogOnly(ex, "ParseDeepLinkRequest")
        Finally
            ' Runs on every path, including the early returns and the rethrow.
            Logger.Log("Exit", "ParseDeepLinkRequest")
        End Try
    End Function
End Module
End Namespace
