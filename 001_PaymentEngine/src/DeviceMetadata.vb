' Holds a payment device's manufacturer, name and OOS identifier, plus a description and default
' and deprecated flags. Reading LongName joins the parts as "Manufacturer_Name.OOSIdentifier".
' Setting it splits the string back into parts and looks the device up through
' BaseRequest.DeviceFromName, then sets the flags from which interfaces that device implements.
Namespace PaymentEngine
Friend Class DeviceMetadata

    Public Manufacturer As String
    Public Name As String
    Public OOSIdentifier As String
    Public ConfigurationShortDescription As String
    Public IsDeprecated As Boolean
    Public IsDefault As Boolean
    Public Sub New()

    End Sub
    Public Sub New(longName As String)
        Me.LongName = longName
    End Sub

    Public Property LongName As String
        Get
            ' Without a Name the long name is empty, even when a manufacturer or OOS identifier is
            ' set.
            If Me.Name.IsNullOrWhiteSpace() Then
                Return ""
            End If
            Dim man = If(Me.Manufacturer.IsNullOrWhiteSpace(), "", Me.Manufacturer & "_")
            Dim oos = If(Me.OOSIdentifier.IsNullOrWhiteSpace(), "", "." & Me.OOSIdentifier)
            Return $"{man}{Me.Name}{oos}"
        End Get
        Set(value As String)
            ' Example: "Verifone_Mx850.4" splits into "Verifone", "Mx850" and "4".
            Dim split = value.Split("_"c, "."c)
            Me.Manufacturer = If(split.Length > 1, split(0), "")
            Me.Name = If(split.Length > 1, split(1), split(0))
            Me.OOSIdentifier = If(split.Length > 2, split(2), "")

            Try
                Dim device = BaseRequest.DeviceFromName(value)
                Me.ConfigurationShortDescription = If(GetType(IDevice_Description).IsAssignableFrom(device.GetType), DirectCast(device, IDevice_Description).ConfigurationShortDescription, "")

                Me.IsDefault = GetType(IDeviceConfig_IsDefault).IsAssignableFrom(device.GetType)
                Me.IsDeprecated = GetType(IDeviceConfig_IsDeprecated).IsAssignableFrom(device.GetType)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "LongName")
                Me.IsDeprecated = True
                Me.ConfigurationShortDescription = ""
                Me.IsDefault = False
            End Try

        End Set
    End Property

End Class
End Namespace
