' Declares the state of a Windows Forms window for entering card payments: designer-built controls
' for the amount, card number, CVV, expiration date, keypad, connection and device menus and
' status bar, plus fields for a payment engine object, input and timeout flags, mouse coordinates,
' a card-data buffer and a cancellation source. No behaviour is defined here; the declared
' controls and fields are the shared state that event handlers on this class work against.
Option Explicit On
Imports System.ComponentModel
Imports System.Threading

Namespace PaymentEngine
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class frmPaymentEngine
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' WithEvents lets methods attach to these controls with Handles clauses, and assigning a new
    ''' instance to the field moves those handlers onto it.
    ''' </summary>
    Friend WithEvents mnuInstallments_11 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuInstallments_12 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOtherInstallments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtCVV As System.Windows.Forms.TextBox
    Friend WithEvents txtCardNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtExpiration As System.Windows.Forms.MaskedTextBox
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblGatewayStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdRetry As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents cmdStoredAccount As System.Windows.Forms.Button
    Friend WithEvents tpnlMain As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlMiddle As System.Windows.Forms.Panel
    Friend WithEvents pnlKeyPad As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdAmountEdit As System.Windows.Forms.Button
    Friend WithEvents mnuConnection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConnectionPrimary As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConnectionSecondary As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConnectionOther As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EmailSupportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblCustomStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuDeviceUpdateOS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeviceUpdateXPI As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDevicePingDevice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdKeyedEntry As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents MenuBorder As System.Windows.Forms.Panel
    Friend WithEvents MainMenuPanel As System.Windows.Forms.Panel
    Friend WithEvents pnlTopBar As System.Windows.Forms.Panel
    Friend WithEvents pnlTopButton As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents AmountLbl As Label
    Friend WithEvents txtAmount As TextBox
    Friend WithEvents pnlAmountBorder As Panel
    Friend WithEvents pnlAmount As Panel
    Friend WithEvents pnlAmountPadding As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents pnlCvvBorder As Panel
    Friend WithEvents pnlNameBorder As Panel
    Friend WithEvents pnlStreetBorder As Panel
    Friend WithEvents pnlZipBorder As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents lblAmountNote As Label
    Friend WithEvents pnlLoader As Panel
    Friend WithEvents pbLoader As PictureBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents ToolTip2 As ToolTip
    Friend WithEvents mnuInitializeDevice As ToolStripMenuItem
    ''' <summary>
    ''' A BackgroundWorker runs its DoWork handler on a thread-pool thread and raises
    ''' ProgressChanged and RunWorkerCompleted on the thread that started it, so the UI can update
    ''' without blocking during initialization.
    ''' </summary>
    Friend WithEvents PaymentEngineInitializeBackgroundWorker As BackgroundWorker
#End Region
    ''' <summary>
    ''' Friend scope lets any code in the same assembly read or replace this engine reference.
    ''' </summary>
    Friend PE As clsPaymentEngine
    Private MySuppressEnterKey As Boolean
    Private IsFormBeingDragged As Boolean
    Private MouseDownX As Integer
    Private MouseDownY As Integer
    ''' <summary>
    ''' Public and mutable, so any caller can switch this flag at any time.
    ''' </summary>
    Public EnableTimeout As Boolean

    Public IgnoreKeyboardInput As Boolean
    ''' <summary>
    ''' SecureString holds its characters encrypted in memory and implements IDisposable, so its
    ''' owner should dispose it when done.
    ''' </summary>
    Private _FormCardData As Security.SecureString

    ''' <summary>
    ''' ReadOnly allows assignment only here or in a constructor, so the same token source stays in
    ''' place for the life of the form.
    ''' </summary>
    Private ReadOnly TaskCancellationTokenSource As CancellationTokenSource
    Private DefaultWidth As Integer
    ''' <summary>
    ''' Const fixes the height at compile time, while the width stays a variable that can change at
    ''' run time.
    ''' </summary>
    Private Const DefaultHeight As Integer = 625

    ''' <summary>
    ''' Dim at class level is Private.
    ''' </summary>
    Dim MyDefaultMessage As String
End Class
End Namespace
