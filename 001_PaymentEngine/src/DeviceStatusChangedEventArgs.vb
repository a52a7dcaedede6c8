' Carries a device status message with its main and sub status, and turns the main status into a
' display color.
Namespace PaymentEngine
Class DeviceStatusChangedEventArgs
    Public Message As String
    Public Status As PeMainStatus
    Public SubStatus As PeSubStatus
    Public Sub New(ByVal message As String, ByVal status As PeMainStatus, ByVal subStatus As PeSubStatus)
        Me.Message = message
        Me.Status = status
        Me.SubStatus = subStatus
    End Sub
    Public ReadOnly Property Color() As Color
        Get
            ' Black is the fallback for every status other than Failed (red) or Complete (green).
            Dim result As Color = System.Drawing.Color.Black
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
