Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDevice
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
		Me.btnCancel = New System.Windows.Forms.Button
		Me.lblLabel = New System.Windows.Forms.Label
		Me.cmdDone = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'btnCancel
		'
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(105, 47)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(75, 23)
		Me.btnCancel.TabIndex = 1
		Me.btnCancel.Text = "&Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'lblLabel
		'
		Me.lblLabel.Dock = System.Windows.Forms.DockStyle.Top
		Me.lblLabel.Location = New System.Drawing.Point(0, 0)
		Me.lblLabel.Name = "lblLabel"
		Me.lblLabel.Size = New System.Drawing.Size(283, 44)
		Me.lblLabel.TabIndex = 2
		Me.lblLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'cmdDone
		'
		Me.cmdDone.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdDone.Location = New System.Drawing.Point(196, 47)
		Me.cmdDone.Name = "cmdDone"
		Me.cmdDone.Size = New System.Drawing.Size(75, 23)
		Me.cmdDone.TabIndex = 0
		Me.cmdDone.Text = "&Done"
		Me.cmdDone.UseVisualStyleBackColor = True
		Me.cmdDone.Visible = False
		'
		'frmDevice
		'
		Me.AcceptButton = Me.cmdDone
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(283, 82)
		Me.ControlBox = False
		Me.Controls.Add(Me.cmdDone)
		Me.Controls.Add(Me.lblLabel)
		Me.Controls.Add(Me.btnCancel)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.KeyPreview = True
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmDevice"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.ResumeLayout(False)

	End Sub 'InitializeComponent
	Friend WithEvents btnCancel As System.Windows.Forms.Button

	Friend WithEvents lblLabel As System.Windows.Forms.Label
	Friend WithEvents cmdDone As System.Windows.Forms.Button

End Class 'frmDevice
End Namespace
