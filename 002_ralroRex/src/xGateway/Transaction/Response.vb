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

    ''' <summary>
    ''' A reply as the gateway sends it: URL-encoded name-value pairs.
    ''' </summary>
    Public Sub New(response As Byte())
        Me.New(New solvodexDictionary(response))
    End Sub

    ''' <summary>
    ''' A copy of another reply, AdditionalParameters included.
    ''' </summary>
    Public Sub New(response As Response)
        Me.New(response.ToDictionary)
    End Sub

    Public Property xDeviceData As String = ""
    Public Property xEncryptedPayload As String = ""
    Public Property xIsGift As Boolean
    Public Property xSignatureRequired As Boolean
    Public Property xRefNumCurrent As String = ""
    Public Property xResponseCode As String = ""
    Public Property xIssuerResponseCode As String = ""

    ''' <summary>
    ''' Sets the status and the result letter that goes with it: "Success" gives "S".
    ''' </summary>
    Public Sub xStatus_Set(status As String)
        xStatus = status
        xResult = status.xLeft(1)
    End Sub

    ''' <summary>
    ''' Turns this reply into the error or decline that ex stands for (see ExceptionResponse); the
    ''' reference number stays.
    ''' </summary>
    Public Sub SetExceptionResponse(ex As Exception)
        Dim failure = ExceptionResponse(ex)
        xResult = failure.TryGetValue("xResult")
        xStatus = failure.TryGetValue("xStatus")
        xError = failure.TryGetValue("xError")
        xFailedToConnect = NzBool(failure.TryGetValue("xFailedToConnect"))
    End Sub

    ''' <summary>
    ''' How the card was read (Keyed, Swipe, Chip Read …), from the request, unless the reply says.
    ''' </summary>
    Public Sub SetTransactionMode(data As Request, response As Response)
        If response.xTransactionMode.IsNullOrWhiteSpace Then response.xTransactionMode = data.GetTransactionMode
    End Sub

    ''' <summary>
    ''' How the cardholder was verified, unless the reply says: nothing for a refund, the card's
    ''' answer (tag 9F34) for a chip card, the PIN for PIN debit, else a signature.
    ''' </summary>
    Public Sub SetCVM(data As Request, isEmv As Boolean, isNegativeAmount As Boolean)
        If xCVM <> "" OrElse xCVMResult <> "" Then Exit Sub
        If isNegativeAmount Then
            CVM = xEMV.EnumCVM.NoSignatureRequired
        ElseIf isEmv Then
            CVM = xEMV.xTag9F34ToCVM(data.xTag9F34)
        ElseIf data.xDUKPT <> "" Then
            CVM = xEMV.EnumCVM.VerifiedByPin
        Else
            CVM = xEMV.EnumCVM.Signature
        End If
    End Sub

    ''' <summary>
    ''' The request's card number, masked, unless the reply carries one.
    ''' </summary>
    Public Sub SetMaskedCardNumber(data As Request)
        If Not xMaskedCardNumber.IsNullOrWhiteSpace Then Exit Sub
        Dim cardNumber = data.xCardNum
        If cardNumber = "" AndAlso data.xMagstripe <> "" Then cardNumber = solvodexParse.solvodexParse.ParseCardNumber(data.xMagstripe)
        If cardNumber <> "" Then xMaskedCardNumber = MaskedCCorAccountNumber(cardNumber, True)
    End Sub

    Public Sub SetCommand(command As String)
        If xCommand = "" Then xCommand = command
    End Sub

    ''' <summary>
    ''' The amount asked for, unless the reply gives the amount authorized.
    ''' </summary>
    Public Sub SetAuthAmount(amount As String)
        If xAuthAmount.IsNullOrWhiteSpace Then xAuthAmount = amount
    End Sub

    Public Sub SetConvenienceFee(fee As Decimal)
        xConvenienceFee = fee
    End Sub

    Public Sub SetTip(tip As Decimal)
        xTip = tip
    End Sub

    ''' <summary>
    ''' Sends the signature (xSignature) to the gateway for the transaction xRefNum.
    ''' </summary>
    Public Function xSignature_Upload(xKey As String, xVersion As String, xSoftwareName As String, xSoftwareVersion As String, host As String) As Response
        Dim upload As New Request(New RequestSettings(xKey, xVersion, xSoftwareName, xSoftwareVersion)) With {
            .xCommandType = EnumCommandType.Trn_Signature,
            .xRefNum = NzLng(xRefNum),
            .xSignature = xSignature
        }
        Dim result = upload.Process(host)
        If Not result.Approved Then Throw New Exception_Info($"Signature upload: {result.FormattedResponse}")
        Return result
    End Function

    Public Function FormattedResponse() As String
        Return F("{0}{1} ({2})", xStatus, IIfNotNull(": ", xError, ""), xRefNum)
    End Function

    Public Function Approved() As Boolean
        Return xStatus = xStatus_Approved Or xStatus = xStatus_Success
    End Function

    ''' <summary>
    ''' Writes the signature image (xSignature, base64) to fileName, as a PNG when its extension is
    ''' .png and as a JPEG otherwise. Its folder is made when missing.
    ''' </summary>
    Public Sub xSignature_Save(fileName As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName)))
        Dim format = If(IO.Path.GetExtension(fileName).Equals(".png", StringComparison.OrdinalIgnoreCase), Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg)
        Using stream As New IO.MemoryStream(xSignature.Base64ToBytes)
            Using image As Image = Image.FromStream(stream)
                image.Save(fileName, format)
            End Using
        End Using
    End Sub

End Class
End Namespace
