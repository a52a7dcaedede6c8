' Backs a settings panel for choosing a card device and how it connects, either by COM port or by
' IP address, port and optional serial number. Setup copies the saved request into the controls,
' the combo box handlers keep SelectedDevice in step with the manufacturer, model and
' configuration the user picks, and OnDeviceUpdated refits the connection controls to the chosen
' device. SaveSettings validates and then writes the values back into the same request passed to
' the constructor. Option Compare Text makes the = and <> string comparisons below
' case-insensitive, but not Items.Contains or StartsWith.
Option Compare Text

Imports PaymentEngine.xTransaction
Imports ralroRex
Imports ralroRex.Extensions
Imports ralroRex.xGateway

Namespace PaymentEngine
Public Class pnlDeviceSettings
    Inherits SettingsPanel

    ''' <summary>
    ''' Format templates whose {0} takes a field name, such as "Connection type" or "IP address".
    ''' </summary>
    Private Const RequiredMessage As String = "{0} is required"
    Private Const InvalidMessage As String = "{0} is invalid"
    ''' <summary>
    ''' The request read by Setup and written in place by SaveSettings and the Init button.
    ''' </summary>
    Private Settings As xTransaction.Request
    ''' <summary>
    ''' The device the panel currently describes; the combo box handlers change its Manufacturer,
    ''' Name and OOSIdentifier as the user picks.
    ''' </summary>
    Private SelectedDevice As New DeviceMetadata
    ''' <summary>
    ''' Captured in the constructor, before SetSerialNumberBoxVisibility moves the port controls, so
    ''' the designer position can be restored later.
    ''' </summary>
    Private ReadOnly IpPortLabelStartingPoint As Point
    Private ReadOnly IpPortNumericUpDownStartingPoint As Point

    ''' <summary>
    ''' The order matters: the first entry, 115200, is used when no baud rate is saved.
    ''' </summary>
    Private Shared BaudRates() As String = {
            "115200",
            "57600",
            "38400",
            "19200",
            "9600",
            "4800",
            "2400",
            "1200"}

    ''' <summary>
    ''' "8" is the default when no data bits are saved.
    ''' </summary>
    Private Shared DataBits() As String = {
        "8",
        "7"}

    ''' <summary>
    ''' Only the first letter of each entry is stored, so the initials must stay distinct; "None" is
    ''' the fallback.
    ''' </summary>
    Private Shared Parities() As String = {
        "None",
        "Even",
        "Odd"}

    ''' <summary>
    ''' Each list holds only non-deprecated devices of one manufacturer, sorted by Name, and is
    ''' built once for the class; a model name repeats once for each of its configurations.
    ''' </summary>
    Private Shared VerifoneDeviceNames As List(Of DeviceMetadata) = ((From x In GetByManufacturer(Manufacturer.VERIFONE) Select New DeviceMetadata(x)).Where(Function(x) x.IsDeprecated = False).OrderBy(Function(x) x.Name).ToList)
    Private Shared IngenicoDeviceNames As List(Of DeviceMetadata) = ((From x In GetByManufacturer(Manufacturer.INGENICO) Select New DeviceMetadata(x)).Where(Function(x) x.IsDeprecated = False).OrderBy(Function(x) x.Name).ToList)
    Private Shared PaxDeviceNames As List(Of DeviceMetadata) = ((From x In GetByManufacturer(Manufacturer.PAX) Select New DeviceMetadata(x)).Where(Function(x) x.IsDeprecated = False).OrderBy(Function(x) x.Name).ToList)
    Private Shared IDTechDeviceNames As List(Of DeviceMetadata) = ((From x In GetByManufacturer(Manufacturer.IDTECH) Select New DeviceMetadata(x)).Where(Function(x) x.IsDeprecated = False).OrderBy(Function(x) x.Name).ToList)

    Public Sub New(ByVal Settings As xTransaction.Request)

        ' This call is required by the designer.
        InitializeComponent()
        ' DeviceManufacturers is a lazy iterator, so ToArray runs it once and the same array feeds
        ' both the items and the autocomplete list.
        Dim Manufacturers = DeviceManufacturers.ToArray
        DeviceManufacturerComboBox.Items.AddRange(Manufacturers)
        DeviceManufacturerComboBox.AutoCompleteCustomSource.AddRange(Manufacturers)
        BaudRateComboBox.Items.AddRange(BaudRates)
        ParityComboBox.Items.AddRange(Parities)
        DataBitsComboBox.Items.AddRange(DataBits)
        ' Add any initialization after the InitializeComponent() call.

        Me.Settings = Settings
        IpPortLabelStartingPoint = IPPortLabel.Location
        IpPortNumericUpDownStartingPoint = IpPortNumericUpDown.Location

        ToolTip.SetToolTip(SerialNumberTextBox, "Serial Number can be set instead of IP Address")
    End Sub

    ''' <summary>
    ''' True only when the selected device resolves and its type implements
    ''' IDeviceIpVerifySerialNumber; an unknown LongName gives False rather than an error.
    ''' </summary>
    Private ReadOnly Property IsSerialNumberConfigurable As Boolean
        Get
            Dim RequestedDevice As IDevice = BaseRequest.TryGetDeviceFromName(SelectedDevice.LongName)
            If RequestedDevice Is Nothing Then
                Return False
            Else
                Return GetType(IDeviceIpVerifySerialNumber).IsAssignableFrom(RequestedDevice.GetType)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Fills the controls in dependency order: manufacturer, then model names, then configurations,
    ''' then connection values. OnDeviceUpdated runs last so the connection controls match the
    ''' device. Errors are logged and rethrown to the caller.
    ''' </summary>
    Public Overrides Function Setup() As Boolean
        Try
            Logger.Log(LoggingLevel.Enter)
            Me.EnableDeviceSwipeCheckBox.Checked = Settings.EnableDeviceInsertSwipeTap
            RequireSignatureCheckBox.Checked = Settings.EnableDeviceSignature

            ' A saved name that no longer resolves falls back to a fixed default device.
            If BaseRequest.TryGetDeviceFromName(Settings.Settings.Device_Name) Is Nothing Then
                'defaults to the most basic device type
                SelectedDevice.LongName = "Verifone_P400.4"
            Else
                SelectedDevice.LongName = Settings.Settings.Device_Name
            End If
            ' Manufacturer and Name are read back from SelectedDevice after LongName is set. When
            ' the combo already matches SelectedDevice, the manufacturer handler's guard keeps
            ' this assignment from replacing the loaded device with a default.
            DeviceManufacturerComboBox.SelectedItem = SelectedDevice.Manufacturer
            Dim Mnfctr = StringToManufacturer(SelectedDevice.Manufacturer)

            DeviceNameComboBox.Items.Clear()
            ' The HashSet removes duplicate model names, because several configurations can share
            ' one name.
            DeviceNameComboBox.Items.AddRange(New HashSet(Of String)(From x In GetManufacturerDevices(Mnfctr) Select x.Name).ToArray)

            ' The static lists leave out deprecated devices, so a saved deprecated model is added
            ' here to keep it selectable and shown.
            If Not DeviceNameComboBox.Items.Contains(SelectedDevice.Name) Then
                DeviceNameComboBox.Items.Add(SelectedDevice.Name)
            End If
            DeviceNameComboBox.SelectedItem = SelectedDevice.Name

            Dim ModelConfigurations = (From x In GetManufacturerDevices(Mnfctr) Where x.Name = SelectedDevice.Name)

            ClassComboBox.Items.Clear()
            ' SortIndex orders the configurations by their numeric OOSID.
            ClassComboBox.Items.AddRange((From x In ModelConfigurations Select New OOSIDComboBoxItem(x)).OrderBy(Function(x) x.SortIndex).ToArray)
            Dim SelectedConfig As New OOSIDComboBoxItem(SelectedDevice)

            ' Contains and the SelectedItem assignment below match items through the overridden
            ' Equals, so a new OOSIDComboBoxItem with the same OOSID and description finds the
            ' existing entry.
            If Not ClassComboBox.Items.Contains(SelectedConfig) Then
                ClassComboBox.Items.Add(SelectedConfig)
            End If
            ' The configuration picker is shown only when the model has more than one
            ' configuration.
            ClassComboBox.Visible = ClassComboBox.Items.Count > 1
            ClassLabel.Visible = ClassComboBox.Visible
            ClassComboBox.SelectedItem = New OOSIDComboBoxItem(SelectedDevice)

            ' A saved "com3" becomes "COM3", then "3" after Replace, so the spinner shows 3; an
            ' empty value gives 9.
            ComPortNumericUpDown.Value = If(Settings.Settings.Device_COM_Port <> "", Decimal.Parse(Settings.Settings.Device_COM_Port.ToUpper.Replace("COM", "")), 9)
            BaudRateComboBox.SelectedItem = If(Settings.Settings.Device_COM_Baud <> "", Settings.Settings.Device_COM_Baud, BaudRateComboBox.Items(0))
            ' StartsWith matches the stored initial, so "E" selects "Even"; when nothing matches,
            ' the next line falls back to "None".
            ParityComboBox.SelectedItem = (From x In Parities Where x.StartsWith(Settings.Settings.Device_COM_Parity)).FirstOrDefault
            If ParityComboBox.SelectedItem Is Nothing Then ParityComboBox.SelectedItem = Parities(0)
            DataBitsComboBox.SelectedItem = If(Settings.Settings.Device_COM_DataBits <> "", Settings.Settings.Device_COM_DataBits, DataBits(0))
            IpAddressTextBox.Text = Settings.Settings.Device_IP_Address
            SerialNumberTextBox.Text = Settings.Settings.Device_SerialNumber
            ' A saved COM port takes priority, so when both ports are saved, USB is checked.
            If Not Settings.Settings.Device_COM_Port.IsNullOrWhiteSpace = True Then
                UsbRadioButton.Checked = True
            ElseIf Not Settings.Settings.Device_IP_Port.IsNullOrWhiteSpace = True Then
                IpRadioButton.Checked = True
            End If
            OnDeviceUpdated()
            InitButton.Visible = CanInitialize(SelectedDevice.LongName)
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Function

    ''' <summary>
    ''' Runs after every device change: fixes which connection types are allowed, shows or hides the
    ''' serial number box, then loads the IP port.
    ''' </summary>
    Private Sub OnDeviceUpdated()
        Try
            Logger.Log(LoggingLevel.Enter)

            SetDeviceInfoGroupBox()
            SetSerialNumberBoxVisibility()
            SetIpPortValue()

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

    Private Sub SetIpPortValue()
        Try
            Logger.Log(LoggingLevel.Enter)

            ' A device without IDevice_IP leaves the port spinner unchanged.
            Dim Device As IDevice = BaseRequest.DeviceFromName(SelectedDevice.LongName)
            Dim Ip As Boolean = GetType(IDevice_IP).IsAssignableFrom(Device.GetType)
            If Not Ip Then
                Return
            End If
            Dim NewDevice As IDevice_IP = Device

            ' A saved port wins over the device's DefaultPort, so changing device keeps a port the
            ' user already saved.
            IpPortNumericUpDown.Value = NzInt(Settings.Settings.Device_IP_Port, NzInt(NewDevice.DefaultPort, 0))

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

    ''' <summary>
    ''' A connection type the device does not support is unchecked and disabled. Each group box is
    ''' enabled only when its radio button is checked.
    ''' </summary>
    Private Sub SetDeviceInfoGroupBox()
        Try
            Logger.Log(LoggingLevel.Enter)

            Dim Device As IDevice = BaseRequest.DeviceFromName(SelectedDevice.LongName)
            Dim Serial As Boolean = GetType(IDevice_Serial).IsAssignableFrom(Device.GetType)
            Dim Ip As Boolean = GetType(IDevice_IP).IsAssignableFrom(Device.GetType)
            If Not Serial Then
                UsbRadioButton.Checked = False
            End If
            UsbRadioButton.Enabled = Serial
            UsbGroupBox.Enabled = UsbRadioButton.Checked

            If Not Ip Then
                IpRadioButton.Checked = False
            End If
            IpRadioButton.Enabled = Ip
            IpGroupBox.Enabled = IpRadioButton.Checked

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

    ''' <summary>
    ''' When the serial number box is hidden, the IP port label and spinner move up into its place;
    ''' otherwise they go back to the positions captured in the constructor.
    ''' </summary>
    Private Sub SetSerialNumberBoxVisibility()
        Try

            Logger.Log(LoggingLevel.Enter)
            If IsSerialNumberConfigurable Then
                SerialNumberLabel.Visible = True
                SerialNumberTextBox.Visible = True
                IPPortLabel.Location = IpPortLabelStartingPoint
                IpPortNumericUpDown.Location = IpPortNumericUpDownStartingPoint
            Else
                SerialNumberLabel.Visible = False
                SerialNumberTextBox.Visible = False
                IPPortLabel.Location = SerialNumberLabel.Location
                IpPortNumericUpDown.Location = SerialNumberTextBox.Location
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

#Region "Enable Setting Handlers"

#End Region

    Private Function ParseParity(Parity As String) As String
        Select Case Settings.Settings.Device_COM_Parity.ToUpper
            Case "N"
                Return "None"
            Case "E"
                Return "Even"
            Case "O"
                Return "Odd"
            Case Else
                Return Parities(0)
        End Select
    End Function

    ''' <summary>
    ''' Unknown manufacturers throw, so every value produced by StringToManufacturer must map to one
    ''' of these four lists.
    ''' </summary>
    Private Shared Function GetManufacturerDevices(Mnfctr As Manufacturer) As IEnumerable(Of DeviceMetadata)
        Select Case Mnfctr
            Case Manufacturer.INGENICO
                Return IngenicoDeviceNames
            Case Manufacturer.VERIFONE
                Return VerifoneDeviceNames
            Case Manufacturer.PAX
                Return PaxDeviceNames
            Case Manufacturer.IDTECH
                Return IDTechDeviceNames
            Case Else
                Throw New Exception("Device Type Not Supported")
        End Select
    End Function

    ''' <summary>
    ''' Turning the device off disables both group boxes outright. Turning it on relies on
    ''' DeviceInfoGroupBox_EnabledChanged to re-enable only the group whose radio button is checked.
    ''' </summary>
    Private Sub EnableDeviceSwipeBox_CheckedChanged(sender As Object, e As EventArgs) _
        Handles EnableDeviceSwipeCheckBox.CheckedChanged
        DeviceInfoGroupBox.Enabled = EnableDeviceSwipeCheckBox.Checked
        InitButton.Enabled = EnableDeviceSwipeCheckBox.Checked
        If EnableDeviceSwipeCheckBox.Checked = False Then
            UsbGroupBox.Enabled = EnableDeviceSwipeCheckBox.Checked
            IpGroupBox.Enabled = EnableDeviceSwipeCheckBox.Checked
        End If
    End Sub

    Private Sub DeviceInfoGroupBox_EnabledChanged(sender As Object, e As EventArgs) Handles DeviceInfoGroupBox.EnabledChanged
        UsbGroupBox.Enabled = UsbRadioButton.Checked
        IpGroupBox.Enabled = IpRadioButton.Checked
    End Sub

    ''' <summary>
    ''' The guard skips the reset when the selection has not really changed. On a real change, the
    ''' model list is rebuilt and the first default model is selected, or the first name when none
    ''' is default. Selecting the model then cascades through DeviceNameBox_SelectedIndexChanged.
    ''' </summary>
    Private Sub DeviceManufacturerBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles DeviceManufacturerComboBox.SelectedIndexChanged

        If SelectedDevice.Manufacturer <> DeviceManufacturerComboBox.SelectedItem.ToString Then
            SelectedDevice.Manufacturer = DeviceManufacturerComboBox.SelectedItem.ToString

            DeviceNameComboBox.Items.Clear()
            Dim Devices = GetManufacturerDevices(StringToManufacturer(SelectedDevice.Manufacturer))

            If Devices.Any Then
                Dim DefaultDevices = (From x In Devices Where x.IsDefault)
                Dim DeviceNames = New HashSet(Of String)(From x In Devices Select x.Name).ToArray
                DeviceNameComboBox.Items.AddRange(DeviceNames)
                DeviceNameComboBox.AutoCompleteCustomSource = GetAutoCompleteStringCollection(DeviceNames)

                DeviceNameComboBox.SelectedItem = If(DefaultDevices.Count > 0, DefaultDevices.First.Name, DeviceNameComboBox.Items(0))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Text typed into the combo is accepted only if it equals an item exactly; Items.Contains
    ''' ignores Option Compare Text, so "verifone" reverts to the current manufacturer.
    ''' </summary>
    Private Sub DeviceManufacturerBox_Validating(sender As Object, e As CancelEventArgs) _
        Handles DeviceManufacturerComboBox.Validating
        If DeviceManufacturerComboBox.Items.Contains(DeviceManufacturerComboBox.Text) Then
            DeviceManufacturerComboBox.SelectedItem = DeviceManufacturerComboBox.Text
        Else
            DeviceManufacturerComboBox.Text = SelectedDevice.Manufacturer
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the configuration list for the new model and selects the first default
    ''' configuration, or else the last item, which has the highest SortIndex. This selection fires
    ''' ClassComboBox_SelectedIndexChanged, which sets OOSIdentifier and refreshes the device.
    ''' </summary>
    Private Sub DeviceNameBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles DeviceNameComboBox.SelectedIndexChanged
        If SelectedDevice.Name <> DeviceNameComboBox.SelectedItem.ToString Then
            SelectedDevice.Name = DeviceNameComboBox.SelectedItem.ToString

            ClassComboBox.Items.Clear()

            Dim Mnfctr = StringToManufacturer(SelectedDevice.Manufacturer)

            Dim ModelConfigurations = (From x In GetManufacturerDevices(Mnfctr) Where x.Name = SelectedDevice.Name).ToList
            Dim DefaultConfigurations = (From x In ModelConfigurations Where x.IsDefault)
            ClassComboBox.Items.AddRange((From x In ModelConfigurations Select New OOSIDComboBoxItem(x)).OrderBy(Function(x) x.SortIndex).ToArray)
            ClassComboBox.Visible = ClassComboBox.Items.Count > 1
            ClassLabel.Visible = ClassComboBox.Visible
            ClassComboBox.SelectedItem = If(DefaultConfigurations.Count > 0, New OOSIDComboBoxItem(DefaultConfigurations.First), ClassComboBox.Items(ClassComboBox.Items.Count - 1))

            InitButton.Visible = CanInitialize(SelectedDevice.LongName)
            OnDeviceUpdated()
        End If
    End Sub

    ''' <summary>
    ''' Works like the manufacturer validator: text that is not an exact item reverts to the current
    ''' model name.
    ''' </summary>
    Private Sub DeviceNameBox_Validating(sender As Object, e As CancelEventArgs) _
        Handles DeviceNameComboBox.Validating
        If DeviceNameComboBox.Items.Contains(DeviceNameComboBox.Text) Then
            DeviceNameComboBox.SelectedItem = DeviceNameComboBox.Text
        Else
            DeviceNameComboBox.Text = SelectedDevice.Name
        End If
    End Sub

    Private Sub ClassComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles ClassComboBox.SelectedIndexChanged
        ' Every item in ClassComboBox is an OOSIDComboBoxItem, so the cast holds for any non-empty
        ' selection.
        Dim SelectedItem = DirectCast(ClassComboBox.SelectedItem, OOSIDComboBoxItem).OOSID

        SelectedDevice.OOSIdentifier = SelectedItem
        OnDeviceUpdated()

    End Sub

    ''' <summary>
    ''' Only the newly checked button acts, so the unchecked event of its partner does not undo the
    ''' group box states.
    ''' </summary>
    Private Sub UsbRadioBtn_CheckedChanged(sender As Object, e As EventArgs) _
        Handles UsbRadioButton.CheckedChanged
        If UsbRadioButton.Checked Then
            UsbGroupBox.Enabled = True
            IpGroupBox.Enabled = False
        End If
    End Sub

    Private Sub IpRadioBtn_CheckedChanged(sender As Object, e As EventArgs) _
        Handles IpRadioButton.CheckedChanged
        If IpRadioButton.Checked Then
            UsbGroupBox.Enabled = False
            IpGroupBox.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' ValidateSettings runs before any write, so a failed check leaves the request untouched. Only
    ''' the checked connection type keeps its values, and the other type's fields are blanked.
    ''' </summary>
    Public Overrides Function SaveSettings() As Boolean
        Try
            Logger.Log(LoggingLevel.Enter)

            ValidateSettings()
            With Settings
                .EnableDeviceInsertSwipeTap = Me.EnableDeviceSwipeCheckBox.Checked
                .EnableDeviceSignature = RequireSignatureCheckBox.Checked
                With .Settings
                    .Device_Name = SelectedDevice.LongName
                    .Device_COM_Port = If(UsbRadioButton.Checked, "COM" & ComPortNumericUpDown.Value.ToString, "")
                    .Device_COM_Baud = If(UsbRadioButton.Checked, BaudRateComboBox.SelectedItem?.ToString, "")
                    .Device_COM_DataBits = If(UsbRadioButton.Checked, DataBitsComboBox.SelectedItem?.ToString, "")
                    ' Keeps only the first letter, "Even" to "E", which is the form Setup's
                    ' StartsWith lookup expects.
                    .Device_COM_Parity = If(UsbRadioButton.Checked, ParityComboBox.SelectedItem?.ToString.Substring(0, 1), "")
                    .Device_IP_Address = If(IpRadioButton.Checked, IpAddressTextBox.Text, "")
                    .Device_SerialNumber = If(IpRadioButton.Checked, SerialNumberTextBox.Text, "")
                    .Device_IP_Port = If(IpRadioButton.Checked, IpPortNumericUpDown.Value.ToString, "")
                End With
            End With
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Function

    ''' <summary>
    ''' Nothing is checked while the device is disabled. Otherwise a connection type is required,
    ''' and for IP an address that Net.IPAddress.TryParse accepts, either IPv4 or IPv6. Failures
    ''' throw Exception_Info, which SaveSettings logs and rethrows.
    ''' </summary>
    Private Sub ValidateSettings()
        Try
            Logger.Log(LoggingLevel.Enter)

            If Not EnableDeviceSwipeCheckBox.Checked Then Return

            If {UsbRadioButton, IpRadioButton}.Any(Function(x) x.Checked) = False Then
                Throw New Exception_Info(F(RequiredMessage, "Connection type"))
            End If

            If ShouldValidateIpSetting() Then
                If IpAddressTextBox.Text.IsNullOrWhiteSpace = True Then
                    Throw New Exception_Info(F(RequiredMessage, "IP address"))
                Else
                    Dim Val As String = IpAddressTextBox.Text
                    Dim Result As Net.IPAddress = Nothing
                    If Not Net.IPAddress.TryParse(Val, Result) Then
                        Throw New Exception_Info(F(InvalidMessage, "IP address"))
                    End If
                End If
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

    ''' <summary>
    ''' The IP address is required unless the device accepts a serial number and the serial number
    ''' box still holds characters once RemoveNonAlphaNumerics has stripped them.
    ''' </summary>
    Private Function ShouldValidateIpSetting() As Boolean
        If Not IpRadioButton.Checked Then
            Return False
        ElseIf Not IsSerialNumberConfigurable Then
            Return True
        Else
            Return RemoveNonAlphaNumerics(SerialNumberTextBox.Text).IsNullOrEmpty
        End If
    End Function

    ''' <summary>
    ''' Wraps one device configuration for ClassComboBox. Equals compares OOSID and description so
    ''' that a freshly built item can select the matching entry.
    ''' </summary>
    Private Class OOSIDComboBoxItem
        Public OOSID As String
        Public ConfigurationDescription As String
        ''' <summary>
        ''' An OOSID that does not parse as an integer sorts as 0.
        ''' </summary>
        Public ReadOnly Property SortIndex As Integer
            Get
                Dim RetVal As Integer
                Integer.TryParse(OOSID, RetVal)
                Return RetVal
            End Get
        End Property

        Public Sub New(Device As DeviceMetadata)
            OOSID = Device.OOSIdentifier
            ConfigurationDescription = Device.ConfigurationShortDescription
        End Sub

        Public Overrides Function ToString() As String
            ' The description is shown when present, otherwise the OOSID, otherwise "0".
            Return If(Not ConfigurationDescription.IsNullOrWhiteSpace, ConfigurationDescription, If(Not OOSID.IsNullOrWhiteSpace, OOSID, "0"))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim Val = TryCast(obj, OOSIDComboBoxItem)
            Return Val IsNot Nothing AndAlso OOSID = Val.OOSID AndAlso ConfigurationDescription = Val.ConfigurationDescription
        End Function
    End Class

    ''' <summary>
    ''' Yields a manufacturer only if it has a non-deprecated device, in the order Ingenico, IDTech,
    ''' Verifone, Pax. These strings are later passed to StringToManufacturer.
    ''' </summary>
    Private Shared Iterator Function DeviceManufacturers() As IEnumerable(Of String)
        If IngenicoDeviceNames.Any Then Yield "Ingenico"
        If IDTechDeviceNames.Any Then Yield "IDTech"
        If VerifoneDeviceNames.Any Then Yield "Verifone"
        If PaxDeviceNames.Any Then Yield "Pax"
    End Function

    Private Function GetAutoCompleteStringCollection(objectCollection As String()) As AutoCompleteStringCollection
        Dim RetVal As New AutoCompleteStringCollection
        RetVal.AddRange(objectCollection)
        Return RetVal
    End Function

    ''' <summary>
    ''' Saves the panel first, so a validation error reaches the message box and skips the forced
    ''' initialization. Unlike the other methods, errors here are shown to the user and not
    ''' rethrown.
    ''' </summary>
    Private Sub InitBtn_Click(sender As Object, e As EventArgs) Handles InitButton.Click
        Try
            Logger.Log(LoggingLevel.Enter)
            SaveSettings()
            'If the init button is being clicked it means that there is a settings issue between the device id in the service and the device in the settings. We need to import the settings onto the device to fix it!
            'in this case we need to dummy up a version number. It will be replaced in PEService.ConfigureDevice
            Settings.xVersion = "4.5.5"
            'and xSoftwareVersion blows away the DLL version!
            Settings.xSoftwareVersion = ApplicationVersion()
            Settings.Device_ForceInitialize()
        Catch ex As Exception
            Logger.LogException_MsgBox(ex)
        Finally
            logger.Log(LoggingLevel.Exit)
        End Try
    End Sub

End Class
End Namespace
