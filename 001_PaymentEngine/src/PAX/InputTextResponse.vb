' Parses a terminal reply by splitting it on 0x1C into status, command, response code, message and
' text. Any failure is logged and marks the reply as FormatError.
Imports ralroRex

Namespace PaymentEngine.PAX
Public Class InputTextResponse
    Public Status As String
    Public Command As String
    Public ResponseCode As ResponseCode
    Public ResponseMessage As String
    Public Text As String

    Public Sub New(ByVal responseBytes() As Byte)
        Try
            Dim responseObjs = responseBytes.GetString(Nothing).Split(Chr(28))
            Status = responseObjs.ElementAtOrDefault(0)
            Command = responseObjs.ElementAtOrDefault(1)
            ' Only index 3 is read directly, so a reply with fewer than four fields, or a code
            ' that is not a number, throws and ends as FormatError.
            ResponseCode = CType(CInt(responseObjs(3)), ResponseCode)
            ResponseMessage = responseObjs.ElementAtOrDefault(4)
            Text = responseObjs.ElementAtOrDefault(5)
        Catch ex As Exception
            ralroRex.modLogger.Logger.LogException(ex, ".ctor")
            ResponseCode = ResponseCode.FormatError
        End Try
    End Sub
End Class
End Namespace
