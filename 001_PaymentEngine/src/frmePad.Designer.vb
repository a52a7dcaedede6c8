Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmePad
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmePad))
        Me.Pad = New AxGIIEPADLib.AxGIIEPad
        CType(Me.Pad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Pad
        '
        Me.Pad.Enabled = True
        Me.Pad.Location = New System.Drawing.Point(164, 113)
        Me.Pad.Name = "Pad"
        Me.Pad.OcxState = CType(resources.GetObject("AxGIIEPad3.OcxState"), System.Windows.Forms.AxHost.State)
        Me.Pad.Size = New System.Drawing.Size(16, 15)
        Me.Pad.TabIndex = 0
        '
        'frmePad
        '
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Controls.Add(Me.Pad)
        Me.Name = "frmePad"
        CType(Me.Pad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Pad As AxGIIEPADLib.AxGIIEPad
End Class
End Namespace
