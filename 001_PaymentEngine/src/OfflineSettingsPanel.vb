' Lets the user view and edit the offline-transaction options stored in an xTransaction.Request's
' Settings. Setup copies the stored values into the controls. SaveSettings validates the controls
' and writes them back, joining the checked keys with semicolons in the same form Setup splits.
Imports ralroRex

Namespace PaymentEngine
Public Class OfflineSettingsPanel
    Inherits SettingsPanel

    Private ReadOnly settings As xTransaction.Request
    ''' <summary>
    ''' Keys are the stored command names and values are the display text; stored commands outside
    ''' this map are never checked, so the next save drops them.
    ''' </summary>
    Private ReadOnly supportedOfflineTxnTypes As New solvodexDictionary From {
        {"cc:sale", "Credit Card:Sale"},
        {"cc:credit", "Credit Card:Refund"},
        {"ebtfs:sale", "EBT:Sale"}
    }

    Public Sub New(settings As xTransaction.Request)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.settings = settings
        Me.SupportedTxnsCheckedListBox.Items.Clear()

        ' Each bound item is a KeyValuePair, which lets Setup locate it with IndexOf and lets
        ' GetSupportedTransactions cast it back to read its Key.
        Me.SupportedTxnsCheckedListBox.DataSource = Me.supportedOfflineTxnTypes.ToList
        Me.SupportedTxnsCheckedListBox.ValueMember = "Key"
        Me.SupportedTxnsCheckedListBox.DisplayMember = "Value"

    End Sub

    ''' <summary>
    ''' The dependent controls are usable only while offline transactions are enabled; this handler
    ''' also runs when Setup sets the checkbox to a different value.
    ''' </summary>
    Private Sub EnableOfflineTxnChkBox_CheckedChanged(sender As Object, e As EventArgs) Handles EnableOfflineTxnCheckBox.CheckedChanged
        Dim isEnableOfflineTxnChecked = EnableOfflineTxnCheckBox.Checked

        Me.PromptBeforeContinueCheckBox.Enabled = isEnableOfflineTxnChecked
        Me.MaxAmountAllowedLabel.Enabled = isEnableOfflineTxnChecked
        Me.SupportedTxnsLabel.Enabled = isEnableOfflineTxnChecked
        Me.OfflineTxnMaxAmountNumericUpDown.Enabled = isEnableOfflineTxnChecked
        Me.SupportedTxnsCheckedListBox.Enabled = isEnableOfflineTxnChecked
        Me.RequireCustomerSelectionCheckBox.Enabled = isEnableOfflineTxnChecked
    End Sub

    Public Overrides Function Setup() As Boolean

        Try
            Logger.Log("Enter", "Setup")

            Me.EnableOfflineTxnCheckBox.Checked = Me.settings.Settings.EnableOfflineTransactions
            Me.PromptBeforeContinueCheckBox.Checked = Me.settings.Settings.OfflineTransactionRequireConfirmation
            Me.RequireCustomerSelectionCheckBox.Checked = Me.settings.Settings.OfflineTransactionRequireCustomer

            ' A stored maximum of zero or less is replaced by 50 in the settings object itself,
            ' not just in the control.
            If Me.settings.Settings.OfflineTransactionMaxAmount <= 0 Then Me.settings.Settings.OfflineTransactionMaxAmount = 50
            Me.OfflineTxnMaxAmountNumericUpDown.Value = Me.settings.Settings.OfflineTransactionMaxAmount

            ' A null command string gives Nothing here and leaves every item unchecked;
            ' "cc:sale;ebtfs:sale" checks the first and third items.
            Dim supportedTxnArr = Me.settings.Settings.OfflineTransactionAllowedCommands?.Split(";"c)
            If supportedTxnArr IsNot Nothing Then
                For Each op In supportedTxnArr
                    ' An unknown or differently cased token returns the default pair, whose Key is
                    ' Nothing, so it is skipped.
                    Dim i = Me.supportedOfflineTxnTypes.FirstOrDefault(Function(kvp) kvp.Key.Equals(op))
                    If i.Key IsNot Nothing Then
                        Me.SupportedTxnsCheckedListBox.SetItemChecked(Me.SupportedTxnsCheckedListBox.Items.IndexOf(i), True)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            ' The exception is logged and rethrown to the caller, and the Finally block still logs
            ' the exit.
            Logger.LogException_LogOnly(ex, "Setup")
            Throw
        Finally
            Logger.Log("Exit", "Setup")
        End Try
    End Function

    Public Overrides Function SaveSettings() As Boolean
        Try
            Logger.Log("Enter", "SaveSettings")

            ' This check runs before any stored setting is touched, so a rejected save leaves the
            ' settings unchanged.
            If Me.OfflineTxnMaxAmountNumericUpDown.Value <= 0 Then
                Throw New InvalidValueException("Maximum amount allowed must be greater than zero.")
            End If

            Dim settings As New PaymentEngineSettings
            ' The public key is asked of the merchant's gateway with the merchant's key.
            settings.Merchant_Key = solvodexCore.Nz(Me.settings.xKey, Me.settings.Settings.Merchant_Key)
            settings.GatewayURL = Me.settings.Settings.GatewayURL

            ' Enabling requires Merchant_Load4: GetMerchantLoad4 is tried when it is blank, and if
            ' it is still blank the save throws before any stored setting changes.
            If Me.EnableOfflineTxnCheckBox.Checked Then
                If settings.Internal.Merchant_Load4.IsNullOrWhiteSpace Then
                    settings.Internal.GetMerchantLoad4()
                End If

                If settings.Internal.Merchant_Load4.IsNullOrWhiteSpace Then
                    Throw New MissingRequiredValueException("Public key not found, cannot enable offline transaction posting.")
                End If
            End If


            With Me.settings
                .Settings.Internal.Merchant_Load4 = settings.Internal.Merchant_Load4
                .Settings.EnableOfflineTransactions = Me.EnableOfflineTxnCheckBox.Checked
                .Settings.OfflineTransactionRequireConfirmation = Me.PromptBeforeContinueCheckBox.Checked
                .Settings.OfflineTransactionRequireCustomer = Me.RequireCustomerSelectionCheckBox.Checked
                .Settings.OfflineTransactionMaxAmount = Me.OfflineTxnMaxAmountNumericUpDown.Value
                ' If Refund and EBT are checked, this stores "cc:credit;ebtfs:sale".
                .Settings.OfflineTransactionAllowedCommands = Me.GetSupportedTransactions().ToJoin(";")
            End With

            Return True

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "SaveSettings")
            Throw
        Finally
            Logger.Log("Exit", "SaveSettings")
        End Try
    End Function

    Private Function GetSupportedTransactions() As List(Of String)
        Dim l As New List(Of String)

        For Each txnType In Me.SupportedTxnsCheckedListBox.CheckedItems
            Dim i = CType(txnType, KeyValuePair(Of String, String))
            l.Add(i.Key)
        Next

        Return l
    End Function

End Class
End Namespace
