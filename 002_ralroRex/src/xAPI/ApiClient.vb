' Base classes for JSON API clients. ApiHttpClient serializes a request, posts it to a gateway URL
' and deserializes the reply, while ApiClient supplies the timeout and builds error responses.
Imports ralroRex.xGateway

Namespace xAPI
Public MustInherit Class ApiClient

    Protected Timeout As Integer = 20000

    ''' <summary>
    ''' Builds an error ApiResponse and round-trips it through JSON into T, so a derived response
    ''' type gets the error fields without calling a constructor on T.
    ''' </summary>
    Protected Shared Function InternalErrorResponse(Of V, T As ApiResponse(Of V))(errorMessage As String) As T
        Return New ApiResponse(Of V) With {
          .xResult = "E",
          .xStatus = "Error",
          .xError = errorMessage
        }.
        ToJSON().
        DeserializeJSON(Of T)()
    End Function

End Class

Public MustInherit Class ApiHttpClient
    Inherits ApiClient

    Protected Host As eHost = eHost.API

    Protected Property AlternateIP As String = ""
    Protected Property UseAlternateIP As Boolean = False

    Protected Function ProcessRequest(Of T)(request As IApiRequest, urlPath As String) As T
        Try
            Dim requestJson = request.ToJSON()
            Dim responseJson = xWeb.UploadString(Url(Host, urlPath), requestJson, "application/json", Timeout, False, AlternateIP, UseAlternateIP)
            Return responseJson.DeserializeJSON(Of T)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

End Class
End Namespace
