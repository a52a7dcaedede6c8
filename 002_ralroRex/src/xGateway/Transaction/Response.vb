Option Compare Text

Namespace xGateway.Transaction
''' <summary>
''' The gateway's reply to a Transaction.Request: the reply's name-value pairs read onto the Receipt
''' fields, with the rest in AdditionalParameters.
''' </summary>
Public Class Response
    Inherits Receipt

    ''' <summary>
    ''' True when the request never reached the gateway.
    ''' </summary>
    Public Property xFailedToConnect As Boolean

    Public Sub New()
    End Sub

    Public Sub New(response As solvodexDictionary)
        response.ToClass(Of Response)(Me, AdditionalParameters, solvodexDictionary.EnumListTypes.Properties)
    End Sub

    ''' <summary>
    ''' A reply built from the exception, as modGateway.ExceptionResponse words it.
    ''' </summary>
    Public Sub New(ex As Exception)
        Me.New(ExceptionResponse(ex))
    End Sub

    Public Function FormattedResponse() As String
        Return F("{0}{1} ({2})", xStatus, IIfNotNull(": ", xError, ""), xRefNum)
    End Function

    Public Function Approved() As Boolean
        Return xStatus = xStatus_Approved Or xStatus = xStatus_Success
    End Function

End Class
End Namespace
