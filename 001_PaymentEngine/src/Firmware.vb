' Optional capability interfaces a device class may implement: a short configuration description,
' closing its connection, downloading named data within a timeout, and OS or firmware updates.
Namespace PaymentEngine
Friend Interface IDevice_Description
    Function ConfigurationShortDescription() As String
End Interface

Friend Interface IDevice_CloseConnection
    Sub CloseConnection()
End Interface

Friend Interface IDevice_Download
    Sub Download(SourceData() As Byte, Name_CaseSensitive As String, Timeout As Integer)
End Interface

Friend Interface IDevice_UpdateOS
    ''' <summary>
    ''' Each update interface pairs an availability check with the call that applies the update.
    ''' </summary>
    Function OsUpdateAvailable() As Boolean
    Sub UpdateOS()
End Interface

Friend Interface IDevice_UpdateFirmware
    Function FirmwareUpdateAvailable() As Boolean
    Sub UpdateFirmware()
End Interface
End Namespace
