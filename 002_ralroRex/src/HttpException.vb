''' <summary>
''' Carries an HTTP status code alongside an error message, optionally wrapping an inner exception;
''' the response handlers throw it whenever a response reports a non-success status.
''' </summary>
Public Class HttpException
    Inherits System.Exception

    Public Sub New(statusCode As System.Net.HttpStatusCode, message As String)
        MyBase.New(message)

        Me.StatusCode = statusCode
    End Sub

    Public Sub New(statusCode As System.Net.HttpStatusCode, message As String, innerException As System.Exception)
        MyBase.New(message, innerException)

        Me.StatusCode = statusCode
    End Sub

    Public Property StatusCode As System.Net.HttpStatusCode
End Class 'HttpException
