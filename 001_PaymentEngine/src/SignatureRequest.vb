' Captures a signature on the background worker from a device implementing IDevice_Signature,
' passing the given message and the chosen SignatureFormat. Both values are fixed read-only at
' construction. A Nothing answer becomes "", and a failure leaves the result Nothing.
Imports System.ComponentModel
Imports ralroRex

Namespace PaymentEngine
Friend Class SignatureRequest
    Inherits BaseRequest
    Private ReadOnly message As String
    Private ReadOnly sigFormat As SignatureFormat

    Public Sub New(ByVal setSettings As PaymentEngine.modPaymentEngine.PaymentEngineSettings, ByVal message As String, ByVal validateIdentifier As Boolean, ByVal signatureFormat As SignatureFormat)
        MyBase.New(setSettings, validateIdentifier)
        Me.sigFormat = signatureFormat
        Me.message = message
    End Sub

    Private Sub WorkerBee_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles WorkerBee.DoWork
        Try

            Logger.Log("Enter", "WorkerBee_DoWork")

            Dim mDevice As IDevice_Signature = TryCast(Me.MyDevice, IDevice_Signature)

            If mDevice Is Nothing Then
                Throw New Exception_Info("Device not supported")
            End If

            e.Result = Nz(mDevice.Signature(DirectCast(sender, System.ComponentModel.BackgroundWorker), message, sigFormat), "")
            If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then
                e.Cancel = True
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "WorkerBee_DoWork")
        Finally
            Logger.Log("Exit", "WorkerBee_DoWork")
        End Try
    End Sub

    ''' <summary>
    ''' The TypeConverter attribute routes string conversion of this enum through
    ''' EnumStringTypeConverter instead of the default enum converter.
    ''' </summary>
    <ComponentModel.TypeConverter(GetType(xEnum.EnumStringTypeConverter(Of SignatureFormat)))>
    Public Enum SignatureFormat
        PNG
        ''' <summary>
        ''' The Description supplies the text "3ba", which cannot be an identifier because it begins
        ''' with a digit. PNG carries no Description.
        ''' </summary>
        <Description("3ba")>
        THREEBA
    End Enum
End Class
End Namespace
