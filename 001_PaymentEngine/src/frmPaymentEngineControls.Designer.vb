Namespace PaymentEngine
    Partial Class frmPaymentEngine
        Inherits System.Windows.Forms.Form

        Friend WithEvents txtName As System.Windows.Forms.TextBox
        Friend WithEvents cmdSubmit As System.Windows.Forms.Button
        Friend WithEvents lblCCNum As System.Windows.Forms.Label
        Friend WithEvents lblExp As System.Windows.Forms.Label
        Friend WithEvents lblCVV As System.Windows.Forms.Label
        Friend WithEvents lblName As System.Windows.Forms.Label
        Friend WithEvents lblStatus As System.Windows.Forms.Label
        Friend WithEvents pnlStatus As System.Windows.Forms.Panel
        Friend WithEvents lblAmount As System.Windows.Forms.Label
        Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
        Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuAllowDuplicate As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents txtStreet As System.Windows.Forms.TextBox
        Friend WithEvents txtZip As System.Windows.Forms.TextBox
        Friend WithEvents lblZip As System.Windows.Forms.Label
        Friend WithEvents lblStreet As System.Windows.Forms.Label
        Friend WithEvents mnuDebit As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuDeviceKeyedEntry As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuEBT As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuEBTCash As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuEBTFood As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents lbl1 As System.Windows.Forms.Label
        Friend WithEvents lbl2 As System.Windows.Forms.Label
        Friend WithEvents lblTab As System.Windows.Forms.Label
        Friend WithEvents lblBksp As System.Windows.Forms.Label
        Friend WithEvents lbl0 As System.Windows.Forms.Label
        Friend WithEvents lbl9 As System.Windows.Forms.Label
        Friend WithEvents lbl8 As System.Windows.Forms.Label
        Friend WithEvents lbl7 As System.Windows.Forms.Label
        Friend WithEvents lbl6 As System.Windows.Forms.Label
        Friend WithEvents lbl5 As System.Windows.Forms.Label
        Friend WithEvents lbl4 As System.Windows.Forms.Label
        Friend WithEvents lbl3 As System.Windows.Forms.Label
        Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
        Friend WithEvents lblDeviceStatus As System.Windows.Forms.ToolStripStatusLabel
        Friend WithEvents mnuDevice As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuDeviceInitializeHost As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuDeviceInitializePinPad As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuDeviceResetPinPad As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_02 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_03 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_04 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_05 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_06 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_07 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_08 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_09 As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents mnuInstallments_10 As System.Windows.Forms.ToolStripMenuItem
    End Class
End Namespace
