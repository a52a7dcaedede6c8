' Maps device long names to screen sizes and to bundled fallback logo images, then fetches welcome
' and header images for the configured device from a CDN. Option Compare Text makes every Select
' Case name match ignore case. Each fetch looks up the bundled image and the size string first,
' then downloads a path built from the image name and the size. Any download failure returns the
' bundled image. GetWelcomeImage can first serve a local file from the user data folder, once,
' before falling back to the CDN.
Option Compare Text
Namespace PaymentEngine
Friend Module DeviceScreenProperties

    ''' <summary>
    ''' Returns width x height, and that string becomes the file name in the CDN path. Unknown names
    ''' throw. The name groups match GetDeviceBackupWelcomeImage one for one, so a device added here
    ''' must be added there too.
    ''' </summary>
    Friend Function GetDeviceScreenSize(DeviceName As String) As String
        Select Case DeviceName
            Case "Ingenico_iSC250", "Ingenico_iSC250.6",
                 "Verifone_Mx830.7",
                 "Verifone_Mx850", "Verifone_Mx850.4", "Verifone_Mx850.7",
                 "Verifone_Mx880", "Verifone_Mx880.4", "Verifone_Mx880.7"
                Return "320x240"

            Case "Verifone_Mx870", "Verifone_Mx870.4", "Verifone_Mx870.7"
                Return "320x234"

            Case "Verifone_P200.4",
                 "Verifone_E285.4"
                Return "240x320"

            Case "Verifone_P400.4"
                Return "320x480"

            Case "Verifone_M400.4"
                Return "854x480"

            Case "Verifone_Mx860", "Verifone_Mx860.4", "Verifone_Mx860.7",
                 "Verifone_Mx915", "Verifone_Mx915.4", "Verifone_Mx915.7"
                Return "480x272"

            Case "Ingenico_iSC350", "Ingenico_iSC350.6"
                Return "640x480"

            Case "Ingenico_iSC480", "Ingenico_iSC480.6",
                 "Verifone_Mx925", "Verifone_Mx925.4", "Verifone_Mx925.7"
                Return "800x480"

            Case Else
                Throw New Exception("Screen size not found for " & DeviceName)
        End Select

    End Function
    ''' <summary>
    ''' Each group returns the resource whose size suffix equals the size GetDeviceScreenSize gives
    ''' for the same names.
    ''' </summary>
    Private Function GetDeviceBackupWelcomeImage(DeviceName As String) As Byte()
        Select Case DeviceName
            Case "Ingenico_iSC250", "Ingenico_iSC250.6",
                 "Verifone_Mx830.7",
                 "Verifone_Mx850", "Verifone_Mx850.4", "Verifone_Mx850.7",
                 "Verifone_Mx880", "Verifone_Mx880.4", "Verifone_Mx880.7"
                Return My.Resources.belvilix_logo_320x240

            Case "Verifone_Mx870", "Verifone_Mx870.4", "Verifone_Mx870.7"
                Return My.Resources.belvilix_logo_320x234

            Case "Verifone_P200.4",
                 "Verifone_E285.4"
                Return My.Resources.belvilix_logo_240x320

            Case "Verifone_P400.4"
                Return My.Resources.belvilix_logo_320x480

            Case "Verifone_M400.4"
                Return My.Resources.belvilix_logo_854x480

            Case "Verifone_Mx860", "Verifone_Mx860.4", "Verifone_Mx860.7",
                 "Verifone_Mx915", "Verifone_Mx915.4", "Verifone_Mx915.7"
                Return My.Resources.belvilix_logo_480x272

            Case "Ingenico_iSC350", "Ingenico_iSC350.6"
                Return My.Resources.belvilix_logo_640x480

            Case "Ingenico_iSC480", "Ingenico_iSC480.6",
                 "Verifone_Mx925", "Verifone_Mx925.4", "Verifone_Mx925.7"
                Return My.Resources.belvilix_logo_800x480

            Case Else
                Throw New Exception("Device default image not found for " & DeviceName)
        End Select

    End Function
    ''' <summary>
    ''' Only three devices have header images. Any other device throws here, before the download
    ''' Try, so GetWelcomeHeaderImage rethrows instead of falling back.
    ''' </summary>
    Private Function GetDeviceBackupWelcomeHeaderImage(DeviceName As String) As Byte()
        Select Case DeviceName
            Case "Verifone_P200.4",
                 "Verifone_E285.4"
                Return My.Resources.belvilix_logo_240x40

            Case "Verifone_P400.4"
                Return My.Resources.belvilix_logo_320x80

            Case "Verifone_M400.4"
                Return My.Resources.belvilix_logo_854x80

            Case Else
                Throw New Exception("Device default image not found for " & DeviceName)
        End Select

    End Function
    ''' <summary>
    ''' These sizes match the suffixes of the resources chosen in GetDeviceBackupWelcomeHeaderImage.
    ''' </summary>
    Private Function GetDeviceWelcomeHeaderSize(DeviceName As String) As String
        Select Case DeviceName
            Case "Verifone_P200.4",
                 "Verifone_E285.4"
                Return "240x40"

            Case "Verifone_P400.4"
                Return "320x80"
            Case "Verifone_M400.4"
                Return "854x80"

            Case Else
                Throw New Exception("Device default image not found for " & DeviceName)
        End Select

    End Function


    Friend Function GetWelcomeHeaderImage(Settings As PaymentEngineSettings, CdnClient As ralroRex.xCDN.ICdnClient) As Byte()
        Try
            modLogger.Logger.Log("Enter", "GetWelcomeHeaderImage")

            ' Load default images as byte arrays
            Dim backupImage As Byte() = GetDeviceBackupWelcomeHeaderImage(Settings.Device_Name)
            ' Both lookups run outside the inner Try, so an unsupported device fails the call
            ' rather than getting a fallback image.
            Dim sizeString = GetDeviceWelcomeHeaderSize(Settings.Device_Name)

            Try
                ' Example: image "Promo" on "Verifone_P400.4" downloads
                ' "pe/welcome/promo/320x80.png", because the whole path is lower-cased.
                Dim imageFile = Nz(Settings.Internal.Device_Welcome_Image, "default")
                Return CdnClient.DownloadBytes(F("pe/welcome/{0}/{1}.{2}", imageFile, sizeString, "png").ToLower)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GetWelcomeHeaderImage")
                Logger.Log("Loading Default Image", "GetWelcomeHeaderImage")
                Return backupImage
            End Try

        Catch ex As Exception
            ' Reached by failures outside the download, such as a device name with no header
            ' image.
            Logger.LogException_LogOnly(ex, "GetWelcomeHeaderImage")
            Throw
        Finally
            Logger.Log("Exit", "GetWelcomeHeaderImage")
        End Try
    End Function

    Friend Function GetWelcomeImage(Settings As PaymentEngineSettings, DeviceNumber As String, CdnClient As ralroRex.xCDN.ICdnClient) As Byte()
        Try
            modLogger.Logger.Log("Enter", "GetWelcomeImage")

            ' Load default images as byte arrays
            Dim backupImage As Byte() = GetDeviceBackupWelcomeImage(Settings.Device_Name)
            ' An unknown device throws here and is rethrown by the outer Catch, before any local
            ' file or download is tried.
            Dim sizeString = GetDeviceScreenSize(Settings.Device_Name)
            Dim imageFile = Nz(Settings.Internal.Device_Welcome_Image, "default")

            ' Local files are used only for the default, non-animated image. A configured or
            ' animated image always comes from the CDN.
            If imageFile = "default" AndAlso (Settings.Internal.Device_Welcome_Image_IsAnimated = False) Then
                ' The per-device file is checked before the shared welcome.png, so a
                ' device-specific image takes precedence.
                Dim deviceImage = UserDataPath("PaymentEngine", F("welcome_{0}.png", DeviceNumber), False)
                Dim deviceImageD = UserDataPath("PaymentEngine", F("welcome_{0}_Deprecated.png", DeviceNumber), False)
                Dim oldImage = UserDataPath("PaymentEngine", "welcome.png", False)
                Dim oldImageD = UserDataPath("PaymentEngine", "welcome_Deprecated.png", False)
                If xIO.FileExists(deviceImage) Then
                    Logger.Log("Local Image 1", "GetWelcomeImage")
                    Dim ret = IO.File.ReadAllBytes(deviceImage)
                    ' The file is renamed right after reading, so a local image is served once.
                    ' Later calls go to the content server. The name of an image served before
                    ' is freed first, as Move does not overwrite.
                    IO.File.Delete(deviceImageD)
                    IO.File.Move(deviceImage, deviceImageD)
                    Logger.Log("Image renamed", "GetWelcomeImage")
                    Return ret
                End If
                ' The shared file follows the same serve-once rule: it is renamed to
                ' welcome_Deprecated.png after it is read.
                If xIO.FileExists(oldImage) Then
                    Logger.Log("Local Image 2", "GetWelcomeImage")
                    Dim ret = IO.File.ReadAllBytes(oldImage)
                    IO.File.Delete(oldImageD)
                    IO.File.Move(oldImage, oldImageD)
                    Logger.Log("Image renamed", "GetWelcomeImage")
                    Return ret
                End If
            End If

            ' Example: an animated image "promo" on "Verifone_Mx915" downloads
            ' "pe/welcome/promo/480x272.eet".
            Dim extensionType = If(Settings.Internal.Device_Welcome_Image_IsAnimated, "eet", "png")

            Try

                Return CdnClient.DownloadBytes(F("pe/welcome/{0}/{1}.{2}", imageFile, sizeString, extensionType).ToLower)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GetWelcomeImage")
                Logger.Log("Loading Default Image", "GetWelcomeImage")
                Return backupImage
            End Try

        Catch ex As Exception
            ' Whatever LogException_LogOnly returns is thrown, so the caller receives that value
            ' rather than a bare rethrow.
            Throw Logger.LogException_LogOnly(ex, "GetWelcomeImage")
        Finally
            ' Runs on every path, including early returns from local files and thrown errors.
            Logger.Log("Exit", "GetWelcomeImage")
        End Try
    End Function


End Module
End Namespace
