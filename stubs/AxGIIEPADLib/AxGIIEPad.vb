' Stand-in for the ePad signature pad's ActiveX wrapper (AxGIIEPADLib.dll), which can't be had
' here: a plain Windows Forms control with the members this project uses. No pad is attached, so
' it shows nothing and captures nothing: it gives no signature.

Namespace AxGIIEPADLib

    Public Class AxGIIEPad
        Inherits Control
        Implements ISupportInitialize

        Private _ocxState As AxHost.State

        ''' <summary>
        ''' The saved state of the ActiveX control, as the designer sets it from the form's
        ''' resources. It is kept as given and read by nothing, as there is no control to restore.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property OcxState As AxHost.State
            Get
                Return _ocxState
            End Get
            Set(value As AxHost.State)
                _ocxState = value
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' The signature drawn on the pad, or Nothing when nothing was signed. No pad is attached,
        ''' so no stroke reaches this control.
        ''' </summary>
        Public Function GetBitmap() As System.Drawing.Bitmap
            Return Nothing
        End Function

    End Class

End Namespace
