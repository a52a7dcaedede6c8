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

    ''' <summary>
    ''' Set once a receipt for this reply has gone to a printer.
    ''' </summary>
    Public Property xReceiptPrinted As Boolean

    ''' <summary>
    ''' The receipt's sections as the receipt printer fills them; not part of the reply.
    ''' </summary>
    <xNonSerialized()> Public Property _ReceiptHeader As New solvodexDictionaryLines
    <xNonSerialized()> Public Property _ReceiptBody1 As New solvodexDictionaryLines
    <xNonSerialized()> Public Property _ReceiptBody2_CVM As New solvodexDictionaryLines
    <xNonSerialized()> Public Property _ReceiptBody3 As New solvodexDictionaryLines
    <xNonSerialized()> Public Property _ReceiptFooter As New solvodexDictionaryLines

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

    ''' <summary>
    ''' Writes the signature image (xSignature, base64) to fileName as a JPEG.
    ''' </summary>
    Public Sub xSignature_Save(fileName As String)
        Using stream As New IO.MemoryStream(xSignature.Base64ToBytes)
            Using image As Image = Image.FromStream(stream)
                image.Save(fileName, Imaging.ImageFormat.Jpeg)
            End Using
        End Using
    End Sub

End Class
End Namespace
