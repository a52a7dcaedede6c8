' Binds a settings panel to an xTransaction.Request so general payment options can be edited. The
' constructor stores the request, a lowercased program name and whether a key is mandatory. Setup
' copies the request's values into the controls, and SaveSettings copies them back. Both log entry
' and exit, and log then rethrow any exception. Handlers on the key panel collapse it when it is
' emptied and restack the group boxes below it when a control is added.
Option Compare Text

Imports ralroRex
Imports ralroRex.modLogger

Namespace PaymentEngine
Public Class pnlGeneralSettings
    Inherits modPaymentEngine.SettingsPanel

    Private ProgramName As String
    Private Settings As xTransaction.Request
    Private RequireKey As Boolean

    Public Sub New(Settings As xTransaction.Request, ByVal Program As String, Optional RequireKey As Boolean = False)
        InitializeComponent()
        Me.Settings = Settings
        ' Lowercased here so that it matches the lowercase program names checked in Setup, however
        ' the caller capitalized it.
        ProgramName = Program.ToLower
        Me.RequireKey = RequireKey
        If RequireKey Then
            KeyLabel.Text &= "*"
        End If
    End Sub

    Public Overrides Function Setup() As Boolean
        Try
            Logger.Log("Enter", NameOf(Setup))

            KeyTextBox.Text = Settings.xKey
            EnableSilentModeCheckBox.Checked = Settings.EnableSilentMode
            EnableKeyedEntryCheckBox.Checked = Settings.EnableKeyedEntry
            EnableShowDebitMenuCheckBox.Checked = Settings.ShowMenu_Debit
            ExitOnApprovedCheckBox.Checked = Settings.ExitFormIfApproved
            ExitOnNotApprovedCheckBox.Checked = Settings.ExitFormIfNotApproved
            ExitOnDeviceErrorCheckBox.Checked = Settings.ExitFormOnDeviceError
            RequireAVSCheckBox.Checked = Settings.RequireAVS
            RequireCVVCheckBox.Checked = Settings.RequireCVV
            EnableStoredAccountsCheckBox.Checked = Settings.EnableStoredAccount
            ' The message box is editable only while stored accounts are enabled, and the
            ' CheckedChanged handler keeps it in step afterwards.
            StoredAccountMessageTextBox.Enabled = Settings.EnableStoredAccount
            StoredAccountMessageTextBox.Text = Settings.StoredAccount_Message


            ' Only these programs get the CVV and AVS check boxes repositioned, and the match
            ' depends on ProgramName already being lowercase.
            If {"paymentform", "bbpos", "fidelipaypos"}.Contains(ProgramName) Then
                SetPrinter()
            End If

            Return True

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Setup))
            Throw
        Finally
            Logger.Log("Exit", NameOf(Setup))
        End Try

    End Function

    Private Sub EnableStoredAccountsChkBox_CheckedChanged(sender As Object, e As EventArgs) Handles EnableStoredAccountsCheckBox.CheckedChanged
        StoredAccountMessageTextBox.Enabled = EnableStoredAccountsCheckBox.Checked
    End Sub
    Public Overrides Function SaveSettings() As Boolean
        Try
            Logger.Log("Enter", NameOf(SaveSettings))
            ' This check runs before any field is written, so a missing required key leaves
            ' Settings untouched and returns False to the caller.
            If RequireKey AndAlso KeyTextBox.Text.IsNullOrWhiteSpace Then
                MessageBox.Show("Key required")
                Return False
            End If
            With Settings
                ' The key is written back only while its text box is still hosted in the key
                ' panel; otherwise the existing xKey is kept.
                If KeyMidFlowLayoutPanel.Controls.Contains(KeyTextBox) Then
                    .xKey = KeyTextBox.Text
                End If
                .EnableSilentMode = EnableSilentModeCheckBox.Checked
                .EnableKeyedEntry = EnableKeyedEntryCheckBox.Checked
                .ShowMenu_Debit = EnableShowDebitMenuCheckBox.Checked
                .ExitFormIfApproved = ExitOnApprovedCheckBox.Checked
                .ExitFormIfNotApproved = ExitOnNotApprovedCheckBox.Checked
                .ExitFormOnDeviceError = ExitOnDeviceErrorCheckBox.Checked
                .RequireAVS = RequireAVSCheckBox.Checked
                .RequireCVV = RequireCVVCheckBox.Checked
                ' The combo's "None" entry is stored as an empty printer name, and any other text
                ' is stored as shown.
                .Settings.Printer_Name = If(PrinterComboBox.Text = "None", "", PrinterComboBox.Text)
                .EnableStoredAccount = EnableStoredAccountsCheckBox.Checked
                .StoredAccount_Message = StoredAccountMessageTextBox.Text
            End With

            Return True

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(SaveSettings))
            Throw
        Finally
            Logger.Log("Exit", NameOf(SaveSettings))
        End Try

    End Function

    Private Sub SetPrinter()
        RequireCVVCheckBox.Location = New Point(328, 23)
        RequireAVSCheckBox.Location = New Point(216, 23)
    End Sub


    Private Sub keyMidpnl_ControlRemoved(sender As Object, e As ControlEventArgs) Handles KeyMidFlowLayoutPanel.ControlRemoved
        ' Acts only once the last control has left the panel, collapsing it to zero height.
        If KeyMidFlowLayoutPanel.Controls.Count = 0 Then
            KeyMidFlowLayoutPanel.Height = 0
            TranscationGroupBox.Top -= KeyMidFlowLayoutPanel.Height
            StoredAccountGroupBox.Top -= KeyMidFlowLayoutPanel.Height
            FormGroupBox.Top -= KeyMidFlowLayoutPanel.Height

        End If
    End Sub

    Private Sub keyMidpnl_ControlAdded(sender As Object, e As ControlEventArgs) Handles KeyMidFlowLayoutPanel.ControlAdded
        ' The panel is resized only when it is collapsed, to the added control's height plus 10,
        ' and the three group boxes are then stacked 20 pixels apart below it. For example, a
        ' panel Top of 10 and a control 25 high give a Height of 35 and a FormGroupBox.Top of 65.
        If KeyMidFlowLayoutPanel.Height = 0 Then KeyMidFlowLayoutPanel.Height = e.Control.Height + 10
        FormGroupBox.Top = KeyMidFlowLayoutPanel.Top + KeyMidFlowLayoutPanel.Height + 20
        TranscationGroupBox.Top = FormGroupBox.Top + FormGroupBox.Height + 20
        StoredAccountGroupBox.Top = TranscationGroupBox.Top + TranscationGroupBox.Height + 20
    End Sub

End Class
End Namespace
