Imports System.Net.Http
Imports System.Threading

''' <summary>
''' A delegating handler that enforces a default timeout on the request.
''' </summary>
Public Class TimeoutHandler
    Inherits DelegatingHandler

    Public Sub New()
        Me.DefaultTimeout = TimeSpan.FromSeconds(30)
    End Sub

    ''' <summary>
    ''' The default timeout to set on the request if no timeout is specified.
    ''' </summary>
    Public Property DefaultTimeout As TimeSpan

    ''' <summary>
    ''' Returns Nothing when the effective timeout is infinite, so no linked source is created.
    ''' Otherwise the returned source also cancels when the caller's token does.
    ''' </summary>
    Private Function GetCancellationTokenSource(request As HttpRequestMessage, cancellationToken As CancellationToken) As CancellationTokenSource
        Dim requestTimeout = xWeb2.GetTimeout(request)

        ' A value stored on the request through xWeb2.SetTimeout wins over DefaultTimeout. For
        ' example, 5 seconds on the request overrides the 30-second default.
        Dim effectiveTimeout = If(requestTimeout, Me.DefaultTimeout)

        If effectiveTimeout = Timeout.InfiniteTimeSpan Then
            Return Nothing
        End If

        Dim ts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
        ts.CancelAfter(effectiveTimeout)

        Return ts
    End Function

    Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        Try

            Logger.Log("Enter")

            Using cts = GetCancellationTokenSource(request, cancellationToken)
                Try
                    ' With no linked source, the caller's token is passed through unchanged.
                    Dim token = If(cts?.Token, cancellationToken)

                    Return Await MyBase.SendAsync(request, token)
                Catch e As OperationCanceledException
                    ' When the token we passed in cancelled, it means the caller wanted to cancel the pipeline so let the exception be thrown.
                    If Not cancellationToken.IsCancellationRequested Then
                        Throw New TimeoutException()
                    End If

                    Throw
                End Try
            End Using

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function
End Class
