Namespace PaymentEngine
''' <summary>
''' The ePad signature pad, through the pad control on frmePad (the form itself stays hidden).
''' The customer signs while the device window shows its Done button: Done takes what the pad
''' holds as SignatureBitmap, and Signature hands it back.
''' </summary>
Friend Class Device_ePad
    Implements IDevice
    Implements IDevice_OtherComm
    Implements IDevice_Signature
    Implements IDevice_Signature_ePad

    Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings
    Private PadForm As frmePad
    Private MyDone As Boolean

    Public Property SignatureBitmap As Bitmap Implements IDevice_Signature_ePad.SignatureBitmap

    ''' <summary>
    ''' Set by the device window's Done button, on the thread that made the pad's form.
    ''' </summary>
    Public Property Done As Boolean Implements IDevice_Signature_ePad.Done
        Get
            Return MyDone
        End Get
        Set(value As Boolean)
            If value Then SignatureBitmap = PadForm.Pad.GetBitmap()
            MyDone = value
        End Set
    End Property

    ''' <summary>
    ''' Makes the pad's form on the caller's thread, keeping the caller's context: under Mono the
    ''' WinForms context a first control installs hands work back to the thread of the process's
    ''' first control, which may have ended, and the request's completion would never arrive.
    ''' </summary>
    Friend Sub InstantiateOtherComm() Implements IDevice_OtherComm.InstantiateOtherComm
        Dim context = Threading.SynchronizationContext.Current
        PadForm = New frmePad
        Threading.SynchronizationContext.SetSynchronizationContext(context)
    End Sub

    ''' <summary>
    ''' Waits for Done or the worker's cancel and returns the signature as a PNG in Base64; ""
    ''' when nothing was signed. The pad gives an image, so PNG is the only format. The
    ''' message is the device window's.
    ''' </summary>
    Public Function Signature(WorkerBee As BackgroundWorker, Message As String, SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
        If SignatureFormat <> SignatureRequest.SignatureFormat.PNG Then Throw New Exception($"Signature format '{SignatureFormat}' not supported")
        Do Until Done OrElse WorkerBee.CancellationPending
            Threading.Thread.Sleep(100)
        Loop
        If SignatureBitmap Is Nothing Then Return ""
        ' ImageToBase64 disposes the image it is given, so it gets a copy.
        Return ralroRex.Forms.solvodexCoreF.ImageToBase64(New Bitmap(SignatureBitmap), Imaging.ImageFormat.Png)
    End Function

End Class
End Namespace
