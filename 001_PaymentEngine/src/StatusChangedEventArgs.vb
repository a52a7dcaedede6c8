' Bundles what a status update needs for the payment screen: the message, the main and sub status,
' the submit button text and several display flags, plus a color derived from the status.
Namespace PaymentEngine
Friend Class StatusChangedEventArgs
    Public Message As String
    Public Status As PeMainStatus
    Public SubStatus As PeSubStatus
    Public SubmitButtonText As String
    Public ShowOnlyDeviceMenu As Boolean
    Public Initialize As Boolean
    Public EnableDeviceAndIsOOSDevice As Boolean
    Public Debug_EnableCancelButton As Boolean
    ''' <summary>
    ''' The argument order differs from the field order, and submitButtonText comes last after the
    ''' cancel-button flag, so positional callers must follow this signature.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal status As PeMainStatus, ByVal subStatus As PeSubStatus, ByVal showOnlyDeviceMenu As Boolean, ByVal initialize As Boolean, ByVal enableDeviceAndIsOOS As Boolean, ByVal enableCancelButton As Boolean, ByVal submitButtonText As String)
        Me.Message = message
        Me.Status = status
        Me.SubStatus = subStatus
        Me.ShowOnlyDeviceMenu = showOnlyDeviceMenu
        Me.Initialize = initialize
        Me.EnableDeviceAndIsOOSDevice = enableDeviceAndIsOOS
        Me.Debug_EnableCancelButton = enableCancelButton
        Me.SubmitButtonText = submitButtonText
    End Sub
    Public ReadOnly Property Color() As System.Drawing.Color
        Get
            ' Uses the same mapping as the device status arguments: Failed is red, Complete is
            ' green and anything else is black.
            Dim result As System.Drawing.Color = System.Drawing.Color.Black
            If Status = PeMainStatus.Failed Then
                result = System.Drawing.Color.Red
            ElseIf Status = PeMainStatus.Complete Then
                result = System.Drawing.Color.Green
            End If
            Return result
        End Get
    End Property
End Class
End Namespace
