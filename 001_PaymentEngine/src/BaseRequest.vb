' Wraps a payment terminal behind one request object. The constructor normalises the configured
' device name, takes a device from the settings or builds one from the name, checks that the
' connection settings the device's interfaces need are present, opens the connection, and can
' cancel and validate first. Request runs the operation on a BackgroundWorker and then either
' polls in silent mode or shows a modal frmDevice; RunWorkerCompleted passes the result to the
' caller's OperationComplete handler and closes the form. The other members forward to the device
' only when it implements the matching capability interface, and throw Exception_Info otherwise.
' Many of them call TryCancelTransaction first; State_CancelTransaction in the shared settings
' stops a repeat device cancel until the next Request clears it.
Option Compare Text
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
Friend Class BaseRequest : Implements IDisposable

    ''' <summary>
    ''' Declared WithEvents, so the RunWorkerCompleted handler below is attached to whatever
    ''' instance is assigned here. Request assigns a new worker each time, and TryCancelTransaction
    ''' sets the field to Nothing, which detaches the handler from the old worker.
    ''' </summary>
    Friend WithEvents WorkerBee As BackgroundWorker
    ''' <summary>
    ''' Stored by Request and called from RunWorkerCompleted with the worker's result as a string.
    ''' </summary>
    Protected Friend MyOperationCompleteHandler As OperationComplete
    ''' <summary>
    ''' Shared with the device through MyDevice.Settings. It also carries State_CancelTransaction,
    ''' which Request, RunWorkerCompleted and TryCancelTransaction all read or write.
    ''' </summary>
    Protected friend MySettings As modPaymentEngine.PaymentEngineSettings
    ''' <summary>
    ''' Exists only while a non-silent Request shows the cancel dialog. It is Nothing otherwise,
    ''' which is why RunWorkerCompleted checks it before closing.
    ''' </summary>
    Private MyForm As frmDevice
    Friend CancelFormMessage As String
    ''' <summary>
    ''' Restarted just before each RunWorkerAsync. TryCancelTransaction reads it to tell how long
    ''' the current request has been running.
    ''' </summary>
    Friend Stopwatch As New Stopwatch
    Protected Friend MyDevice As IDevice
    ''' <summary>
    ''' Becomes True after a welcome screen is shown and is reset by each Request. This makes
    ''' ShowWelcomeScreen a one-time action per request unless the caller forces it.
    ''' </summary>
    Private MyState_RefreshDisplay As Boolean
    ''' <summary>
    ''' Minimum age in milliseconds that a running request must reach before TryCancelTransaction
    ''' cancels its worker. Set per model in the constructor.
    ''' </summary>
    Private MyWaitBeforeCancel As Integer

#Region "Initialize"

    ''' <summary>
    ''' The order of steps matters. Aliases are rewritten first so that the lookup and the per-model
    ''' wait see the full name. Validation runs before the settings are handed to the device, and
    ''' the connection is opened before any cancel or identifier validation talks to it.
    ''' </summary>
    Public Sub New(ByVal settings As modPaymentEngine.PaymentEngineSettings, ByVal validateIdentifier As Boolean)
        Try
            Logger.Log("Enter", ".ctor")

            MySettings = settings
            ' Default wait, kept for every name not listed in the Select below.
            MyWaitBeforeCancel = 1500

            Logger.Log("Device Name: " & MySettings.Device_Name, ".ctor")
            Logger.Log("Device Comm V2: " & CStr(Me.MySettings.Internal.Debug_Comm_V2), ".ctor")

            ' Option Compare Text makes these Case matches case-insensitive, so "pad" is rewritten
            ' the same way as "Pad". The rewritten name is written back into the settings, so it
            ' stays in effect after construction.
            Select Case MySettings.Device_Name
                Case "Ingenico" : MySettings.Device_Name = "Ingenico_iSC250"
                Case "Pad" : MySettings.Device_Name = "ePad"
            End Select

            ' If() only evaluates its second operand when the first is Nothing. A device supplied
            ' in the settings therefore skips the name lookup and its "Invalid Device Name"
            ' exception entirely.
            MyDevice = If(MySettings.Device, DeviceFromName(settings.Device_Name))

            Select Case MySettings.Device_Name
                ' The iCT250.10 gets 3000 ms instead of the 1500 ms default. For example, a cancel
                ' that arrives 1000 ms into a request sleeps 2000 ms on this model but only 500 ms
                ' on the others.
                Case "Ingenico_iCT250.10" : MyWaitBeforeCancel = 3000
                Case "Ingenico_iPP320.6" : MyWaitBeforeCancel = 1500
                Case "Ingenico_iPP350.6" : MyWaitBeforeCancel = 1500
                Case "Ingenico_iSC250.6" : MyWaitBeforeCancel = 1500
                Case "Ingenico_iSC350.6" : MyWaitBeforeCancel = 1500
                Case "Ingenico_iSC480.6" : MyWaitBeforeCancel = 1500
            End Select

            ' When the device does not pass IsIDevice_ExternalComm, any external comm object is
            ' cleared. Later code then cannot take the external path for a device that did not
            ' pass that check.
            If Not IsIDevice_ExternalComm(Me) Then MySettings.IExternalComm = Nothing

            ' Validation checks only the settings the device's interfaces use. When an external
            ' comm object is set, no COM or IP values are required. A device that passes none of
            ' the serial, IP or external checks reaches the end with nothing validated.
            If IsIDevice_ExternalComm(Me) AndAlso MySettings.IExternalComm IsNot Nothing Then
                Logger.Log("External Comm: Set", ".ctor")
            ElseIf IsIDevice_Serial(Me) AndAlso IsIDevice_IP(Me) Then
                If MySettings.Device_COM_Port.Trim <> "" Then
                    Logger.Log("Device COM Port: " & MySettings.Device_COM_Port, ".ctor")
                    Logger.Log("Device COM Baud: " & MySettings.Device_COM_Baud, ".ctor")
                    Logger.Log("Device COM DataBits: " & MySettings.Device_COM_DataBits, ".ctor")
                    Logger.Log("Device COM Parity: " & MySettings.Device_COM_Parity, ".ctor")

                    ' With a COM port given, baud, parity and data bits must also be non-empty.
                    ' The check order decides which missing value is reported first.
                    If MySettings.Device_COM_Baud = "" Then Throw New MissingRequiredValueException("Required: Device COM Baud")
                    If MySettings.Device_COM_Parity = "" Then Throw New MissingRequiredValueException("Required: Device COM Parity")
                    If MySettings.Device_COM_DataBits = "" Then Throw New MissingRequiredValueException("Required: Device COM DataBits")
                ElseIf {MySettings.Device_IP_Address, MySettings.Device_MacAddress}.Any(Function(ip As String) ip.IsNotNullOrWhiteSpace) Then
                    Logger.Log("Device IP Address: " & MySettings.Device_IP_Address, ".ctor")
                    Logger.Log("Device Mac Address: " & MySettings.Device_MacAddress, ".ctor")
                    Logger.Log("Device IP Port: " & MySettings.Device_IP_Port, ".ctor")

                    ' An IP or MAC address alone is not enough; the port is required as well.
                    If MySettings.Device_IP_Port = "" Then Throw New MissingRequiredValueException("Required: Device IP Port")
                ElseIf IsIDeviceIpVerifySerialNumber(Me) AndAlso MySettings.Device_SerialNumber <> "" Then
                    Logger.Log("Device SerialNumber: " & MySettings.Device_SerialNumber, ".ctor")
                    Logger.Log("Device IP Port: " & MySettings.Device_IP_Port, ".ctor")

                    ' Discovery by serial number still needs the port.
                    If MySettings.Device_IP_Port = "" Then Throw New MissingRequiredValueException("Required: Device IP Port")
                Else
                    Throw New MissingRequiredValueException("Required: Device COM Port or IP Address")
                End If
            ElseIf IsIDevice_Serial(Me) Then
                Logger.Log("Device COM Port: " & MySettings.Device_COM_Port, ".ctor")
                Logger.Log("Device COM Baud: " & MySettings.Device_COM_Baud, ".ctor")
                Logger.Log("Device COM DataBits: " & MySettings.Device_COM_DataBits, ".ctor")
                Logger.Log("Device COM Parity: " & MySettings.Device_COM_Parity, ".ctor")

                ' A serial-only device must have all four COM values, starting with the port
                ' itself.
                If MySettings.Device_COM_Port = "" Then Throw New MissingRequiredValueException("Required: Device COM Port (Ex. COM9)")
                If MySettings.Device_COM_Baud = "" Then Throw New MissingRequiredValueException("Required: Device COM Baud")
                If MySettings.Device_COM_Parity = "" Then Throw New MissingRequiredValueException("Required: Device COM Parity")
                If MySettings.Device_COM_DataBits = "" Then Throw New MissingRequiredValueException("Required: Device COM DataBits")
            ElseIf IsIDevice_IP(Me) Then
                Logger.Log("Device IP Address: " & MySettings.Device_IP_Address, ".ctor")
                Logger.Log("Device IP Port: " & MySettings.Device_IP_Port, ".ctor")

                ' Passes if either the IP address or the MAC address is non-blank. It throws only
                ' when both are blank.
                If {MySettings.Device_IP_Address, MySettings.Device_MacAddress}.All(Function(ip As String) ip.IsNullOrWhiteSpace) Then Throw New MissingRequiredValueException("Required: Device IP Address")
                If MySettings.Device_IP_Port = "" Then Throw New MissingRequiredValueException("Required: Device IP Port")
            End If

            ' Assigned only after validation has passed, so the device never receives settings
            ' that failed these checks.
            MyDevice.Settings = MySettings

            ' A connection is opened only when PinPad returns Nothing for these settings. The
            ' transport is chosen in the same priority order as the validation above. The last
            ' branch uses CType, so a device that does not implement IDevice_OtherComm raises
            ' InvalidCastException, which the Catch below logs and rethrows.
            If PinPad(MyDevice.Settings) Is Nothing Then
                If IsIDevice_Serial(Me) AndAlso MySettings.Device_COM_Port <> "" Then
                    CType(MyDevice, IDevice_Serial).InstantiateSerial()
                ElseIf IsIDevice_IP(Me) AndAlso {MySettings.Device_IP_Address, MySettings.Device_MacAddress}.Any(Function(ip As String) ip.IsNotNullOrWhiteSpace) Then
                    CType(MyDevice, IDevice_IP).InstantiateIP()
                ElseIf IsIDeviceIpVerifySerialNumber(Me) AndAlso MyDevice.Settings.Device_SerialNumber <> "" Then
                    ' When a serial number is available, the device is located on the network
                    ' through InitiateIpDiscover rather than by a configured IP address.
                    InitiateIpDiscover(CType(MyDevice, IDeviceIpVerifySerialNumber), True)
                Else
                    CType(MyDevice, IDevice_OtherComm).InstantiateOtherComm()
                End If
            End If

            ' For names that contain "pax" in any letter case, no cancel is sent before the
            ' identifier is validated. Every other device gets TryCancelTransaction first. The
            ' cancel's result is ignored, and validation goes ahead either way.
            If validateIdentifier AndAlso TypeOf MyDevice Is IDevice_Validate Then
                If MySettings.Device_Name.ToLower.contains("pax") = False Then TryCancelTransaction()
                DirectCast(MyDevice, IDevice_Validate).Validate_Identifier()
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the same exception after logging, so callers still see the
            ' original error, for example MissingRequiredValueException.
            Logger.LogException_LogOnly(ex, ".ctor")
            Throw
        Finally
            Logger.Log("Exit", ".ctor")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new instance on every call, or Nothing for an unknown name. Option Compare Text
    ''' makes the match case-insensitive, so "PAX_SP30" and "pax_sp30" both give DeviceOOS3Legacy.
    ''' The suffix after the dot picks the class: "Verifone_Mx850.4" gives Device_XPI_Mx8xx, while
    ''' "Verifone_Mx850.7" gives Device_XPI_Mx8xx_NonEMV.
    ''' </summary>
    Friend Shared Function TryGetDeviceFromName(ByVal deviceName As String) As IDevice
        Select Case deviceName
            Case "Verifone_1000" : Return New Verifone1000.Device_Verifone1000
            Case "Verifone_Vx805" : Return New Device_XPI_Vx805_NonEMV
            Case "Verifone_Mx850.4" : Return New Device_XPI_Mx8xx
            Case "Verifone_Mx860.4" : Return New Device_XPI_Mx8xx
            Case "Verifone_Mx870.4" : Return New Device_XPI_Mx8xx
            Case "Verifone_Mx880.4" : Return New Device_XPI_Mx8xx
            Case "Verifone_Mx915.4" : Return New Device_XPI_Mx
            Case "Verifone_Mx925.4" : Return New Device_XPI_Mx
            Case "Verifone_P200.4" : Return New Device_XPI_Engage
            Case "Verifone_P400.4" : Return New Device_XPI_Engage_TouchScreen
            Case "Verifone_M400.4" : Return New Device_XPI_Engage_TouchScreen
            Case "Verifone_E285.4" : Return New Device_XPI_Engage_TouchScreen

            Case "Verifone_Mx830.7" : Return New Device_XPI_Mx8xx_NonEMV
            Case "Verifone_Mx850.7" : Return New Device_XPI_Mx8xx_NonEMV
            Case "Verifone_Mx860.7" : Return New Device_XPI_Mx8xx_NonEMV
            Case "Verifone_Mx870.7" : Return New Device_XPI_Mx8xx_NonEMV
            Case "Verifone_Mx880.7" : Return New Device_XPI_Mx8xx_NonEMV
            Case "Verifone_Mx915.7" : Return New Device_XPI_Mx_NonEMV
            Case "Verifone_Mx925.7" : Return New Device_XPI_Mx_NonEMV

            Case "Verifone_Vx805.4" : Return New Device_XPI_Vx805
            Case "Verifone_Vx805.5" : Return New OOS5.Device_OOS5
            Case "Verifone_Vx820.1" : Return New PVM.Device_PVM
            Case "PAX_SP30" : Return New DeviceOOS3Legacy
            Case "Pax_SP30.3" : Return New Device_OOS3_NoSignature
            Case "PAX_S300" : Return New DeviceOOS3Legacy
            Case "Pax_S300.3" : Return New Device_OOS3_Signature
            Case "Pax_S920.3" : Return New Device_OOS3_Signature
            Case "Pax_PX7.3" : Return New Device_OOS3_Signature
            Case "Pax_A35.3" : Return New Device_OOS3_Signature
            Case "Pax_A3700.3" : Return New Device_OOS3_Signature
            Case "Pax_A60.3" : Return New Device_OOS3_Signature
            Case "Pax_A77.3" : Return New Device_OOS3_Signature
            Case "Pax_A80.3" : Return New Device_OOS3_Signature
            Case "Pax_A920.3" : Return New Device_OOS3_Signature
            Case "Pax_A920Max.3" : Return New Device_OOS3_Signature
            Case "Pax_A920Pro.3" : Return New Device_OOS3_Signature
            Case "Pax_Aries6.3" : Return New Device_OOS3_Signature
            Case "Pax_Aries8.3" : Return New Device_OOS3_Signature
            Case "Pax_PX5.3" : Return New Device_OOS3_Signature
            Case "Pax_D210.3" : Return New Device_OOS3_NoSignature
            Case "Pax_D220.3" : Return New Device_OOS3_Signature

            Case "Pax_A35.13"
                Return New DevicePaxV13
            Case "Pax_A3700.13"
                Return New DevicePaxV13
            Case "Pax_A60.13"
                Return New DevicePaxV13
            Case "Pax_A77.13"
                Return New DevicePaxV13
            Case "Pax_A80.13"
                Return New DevicePaxV13
            Case "Pax_A920.13"
                Return New DevicePaxV13
            Case "Pax_A920Pro.13"
                Return New DevicePaxV13
            Case "Pax_A920Max.13"
                Return New DevicePaxV13
            Case "Pax_A30.13"
                Return New DevicePaxV13

            Case "Ingenico_iCT250.2" : Return New OOS2.Device_OOS2
            Case "Ingenico_Desk5000.2" : Return New OOS2.Device_OOS2
            Case "Ingenico_Move5000.2" : Return New OOS2.Device_OOS2

            Case "Ingenico_iCT250.10" : Return New OOS10.Device_OOS10

            Case "Ingenico_iPP320.6" : Return New Device_IngenicoRBA_iPP
            Case "Ingenico_iPP350.6" : Return New Device_IngenicoRBA_iPP
            Case "Ingenico_iSC250.6" : Return New Device_IngenicoRBA_iSC
            Case "Ingenico_iSC350.6" : Return New Device_IngenicoRBA_iSC
            Case "Ingenico_iSC480.6" : Return New Device_IngenicoRBA_iSC

            Case "IDTech_VP3300.12" : Return New PaymentEngine.IDTech.VP3300
            Case "IDTech_VP6300.12" : Return New PaymentEngine.IDTech.VP6300
            Case "IDTech_VP6800.12" : Return New PaymentEngine.IDTech.VP6800
            Case "IDTech_VP3350.12" : Return New PaymentEngine.IDTech.VP3350
            Case "IDTech_VP6825.12" : Return New PaymentEngine.IDTech.VP6825

            Case "ePad" : Return New Device_ePad
            Case Else : Return Nothing
        End Select
    End Function
    
    ''' <summary>
    ''' Same lookup, but an unknown name becomes InvalidValueException instead of Nothing. The
    ''' constructor relies on this so that MyDevice is never Nothing after it succeeds.
    ''' </summary>
    Friend Shared Function DeviceFromName(ByVal deviceName As String) As IDevice
        Dim device = TryGetDeviceFromName(deviceName)

        If device Is Nothing Then Throw New InvalidValueException("Invalid Device Name: " & deviceName)

        Return device
    End Function

    ''' <summary>
    ''' A narrower version of the constructor's connection step. It chooses serial when a COM port
    ''' is set and IP otherwise, with no discovery or other-comm path. It uses TryCast, so a device
    ''' without the needed interface gives NotSupportedException instead of InvalidCastException.
    ''' </summary>
    Friend Sub InstantiatePinpad()
        Try
            Logger.Log("Enter", NameOf(InstantiatePinpad))

            If PinPad(MyDevice.Settings) Is Nothing Then
                If MySettings.Device_COM_Port <> "" Then
                    Dim device = TryCast(MyDevice, IDevice_Serial)
                    If device Is Nothing Then Throw New NotSupportedException("Device does not support serial")
                    device.InstantiateSerial()
                Else
                    Dim device = TryCast(MyDevice, IDevice_IP)
                    If device Is Nothing Then Throw New NotSupportedException("Device does not support IP")
                    device.InstantiateIP()
                End If
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(InstantiatePinpad))
            Throw
        Finally
            Logger.Log("Exit", NameOf(InstantiatePinpad))
        End Try
    End Sub

#End Region

#Region "Request"

    ''' <summary>
    ''' Receives the worker's result as a string; an empty string is passed when the result is
    ''' Nothing.
    ''' </summary>
    Friend Delegate Sub OperationComplete(ByVal data As String)

    ''' <summary>
    ''' Starts one asynchronous operation and, if showCancelForm is True, blocks until it ends.
    ''' Exceptions are logged and swallowed, so a caller learns of failure only through the handler
    ''' not being called.
    ''' </summary>
    Public Sub Request(ByVal operationCompleteHandler As OperationComplete, ByVal showCancelForm As Boolean, ByVal setCancelFormMessage As String, ByVal cancelPreviousTransaction As Boolean)
        Try
            Logger.Log("Enter", NameOf(Request))

            CancelFormMessage = setCancelFormMessage

            ' This runs before WorkerBee is replaced by the new worker, so a previous worker that
            ' is still running is cancelled here as well. It also runs before the state flag is
            ' reset below. If the last completion already set State_CancelTransaction to True, no
            ' cancel is sent to the device.
            If MySettings.Device_Name.ToLower.contains("pax") = False Then
                If cancelPreviousTransaction Then TryCancelTransaction()
            End If

            ' The handler is stored before the worker starts, so RunWorkerCompleted always finds
            ' the handler for the current request.
            MyOperationCompleteHandler = operationCompleteHandler
            ' Assigning to the WithEvents field attaches RunWorkerCompleted to the new worker.
            ' WorkerSupportsCancellation must be set before CancelAsync; otherwise CancelAsync
            ' throws InvalidOperationException.
            WorkerBee = New BackgroundWorker
            WorkerBee.WorkerSupportsCancellation = True

            ' Cleared after the optional cancel above, so the next TryCancelTransaction during
            ' this request will ask the device to cancel again.
            MySettings.State_CancelTransaction = False
            MyState_RefreshDisplay = False

            Logger.Log("Stopwatch.Restart", NameOf(Request))
            ' Restarted before RunWorkerAsync, so the elapsed time used by TryCancelTransaction
            ' counts from the moment the worker is started.
            Stopwatch.Restart()
            Logger.Log("RunWorkerAsync", NameOf(Request))
            WorkerBee.RunWorkerAsync()

            Logger.Log("ShowCancelForm: " & CStr(showCancelForm), NameOf(Request))

            If showCancelForm Then
                Logger.Log("IsBusy: " & CStr(WorkerBee.IsBusy), NameOf(Request))

                ' The worker may already have finished. One 100 ms grace check happens before
                ' giving up. Returning here also skips CloseConnection below.
                If WorkerBee.IsBusy = False Then
                    Logger.Log("IsBusy: False (Waiting)", NameOf(Request))
                    Threading.Thread.Sleep(100)
                End If

                If WorkerBee.IsBusy = False Then
                    Logger.Log("IsBusy: False (Exiting 1)", NameOf(Request))
                    Return
                Else
                    ' Silent mode blocks this thread without a dialog. Each pass sleeps about 502
                    ' ms.
                    If MySettings.EnableSilentMode Then
                        Logger.Log("Worker: Waiting", NameOf(Request))
                        Dim i As Integer
                        While WorkerBee.IsBusy
                            Threading.Thread.Sleep(500)
                            i += 1
                            Threading.Thread.Sleep(2)
                            ' RunWorkerCompleted is raised on the synchronization context that
                            ' called RunWorkerAsync. On a Windows Forms thread, DoEvents lets that
                            ' callback run while this loop is still blocking. On other contexts no
                            ' pumping is done.
                            If TypeOf Threading.SynchronizationContext.Current Is System.Windows.Forms.WindowsFormsSynchronizationContext Then System.Windows.Forms.Application.DoEvents()

                            ' One log line every 250 passes, which is roughly 250 × 502 ms ≈ 125 s
                            ' of waiting.
                            If i Mod 250 = 0 Then Logger.Log("Worker: Waiting...", NameOf(Request))
                        End While

                        Logger.Log("Worker: IsBusy = False", NameOf(Request))
                        Logger.Log("Worker: Done", NameOf(Request))
                    Else
                        Logger.Log("New frmDevice", NameOf(Request))
                        ' The form receives this instance and the message, so it can cancel
                        ' through this object.
                        MyForm = New frmDevice(Me, CancelFormMessage)

                        ' Checked again because the worker can finish while the form is being
                        ' built. In that case the dialog would never be closed by InvokeClose, so
                        ' it is disposed without being shown.
                        If (WorkerBee.IsBusy = False) Then
                            Logger.Log("IsBusy: False (Exiting 2)", NameOf(Request))
                            MyForm.Dispose()
                            MyForm = Nothing
                            Return
                        Else
                            Logger.Log("ShowDialog", NameOf(Request))
                            ' Blocks until RunWorkerCompleted calls InvokeClose or the form closes
                            ' itself.
                            MyForm.ShowDialog()
                            Logger.Log("Dispose", NameOf(Request))
                            MyForm.Dispose()
                            MyForm = Nothing
                        End If
                    End If
                End If

                ' Reached only after a wait that saw the worker busy; the early returns above skip
                ' it.
                If IsIDevice_CloseConnection(Me) Then
                    Logger.Log("Close Connection", NameOf(Request))
                    CloseConnection()
                End If
            End If
        Catch ex As Exception
            Logger.LogException(ex, NameOf(Request))
        Finally
            Logger.Log("Exit", NameOf(Request))
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per worker that is still attached to WorkerBee. A worker detached by
    ''' TryCancelTransaction never gets here.
    ''' </summary>
    Private Sub WorkerBee_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles WorkerBee.RunWorkerCompleted
        Try
            Logger.Log("Enter", NameOf(WorkerBee_RunWorkerCompleted))

            ' If the work ended in an error or cancellation, reading e.Result raises an exception.
            ' That lands in the Catch, so the handler and the form close below are skipped.
            Logger.Log("Result: " & CStr(Nz(e.Result, "").Length), NameOf(WorkerBee_RunWorkerCompleted))
            MySettings.Form_SetDeviceStatus("Ready", modPaymentEngine.PeMainStatus.InProgress)

            ' A cancelled run is only logged. The caller's handler is not called and the form is
            ' not closed from here.
            If e.Cancelled Then Throw New Exception_LogOnly("Request Cancelled")
            ' Any result without "Aborting" marks the transaction as already ended. The next
            ' TryCancelTransaction then sends no device cancel until Request clears the flag. A
            ' result that does contain "Aborting" leaves the flag as it was.
            If Not Nz(e.Result, "").Contains("Aborting") Then MySettings.State_CancelTransaction = True

            ' Called before the form is closed, so the handler runs while Request is still blocked
            ' in ShowDialog.
            MyOperationCompleteHandler(Nz(e.Result, ""))

            If MyForm IsNot Nothing Then MyForm.InvokeClose()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(WorkerBee_RunWorkerCompleted))
        Finally
            Logger.Log("Exit", NameOf(WorkerBee_RunWorkerCompleted))
        End Try
    End Sub

#End Region

#Region "Device"

    ''' <summary>
    ''' Works in two stages. First it asks the device to cancel, but only once per request. Then it
    ''' stops a still-running worker. It returns True when nothing needed cancelling. It returns
    ''' False when the device refused or an exception occurred.
    ''' </summary>
    Public Function TryCancelTransaction() As Boolean
        Try
            Logger.Log("Enter", NameOf(TryCancelTransaction))

            ' The device cancel is skipped when State_CancelTransaction is already True, either
            ' from an earlier cancel or from a completed result. Devices without IDevice_Cancel go
            ' straight to the worker stage.
            If IsIDevice_Cancel(Me) AndAlso MySettings.State_CancelTransaction = False Then
                Logger.Log("StartCancel", NameOf(TryCancelTransaction))
                If Not CType(MyDevice, IDevice_Cancel).TryCancelRequest() Then
                    Logger.Log("Cancel Request Failed", NameOf(TryCancelTransaction))
                    ' A failed device cancel returns at once, so a running worker is left running.
                    Return False
                Else
                    Logger.Log("EndCancel", NameOf(TryCancelTransaction))

                    ' Set only on success, so a failed attempt can be retried by the next call.
                    MySettings.State_CancelTransaction = True
                End If
            End If

            If WorkerBee IsNot Nothing AndAlso WorkerBee.IsBusy Then
                Dim elapsed = Stopwatch.ElapsedMilliseconds
                Logger.Log("Elapsed: " & elapsed, NameOf(TryCancelTransaction))
                ' Keeps a cancel from arriving too early in a request. With the default 1500 ms
                ' and 400 ms elapsed, it sleeps 1100 ms. At 2000 ms elapsed it does not sleep. The
                ' CInt is within range because elapsed is below MyWaitBeforeCancel here.
                If elapsed < MyWaitBeforeCancel Then
                    Logger.Log("Waiting: " & CStr(MyWaitBeforeCancel - CInt(elapsed)), NameOf(TryCancelTransaction))

                    Threading.Thread.Sleep(MyWaitBeforeCancel - CInt(elapsed))
                End If

                Logger.Log("CancelAsync", NameOf(TryCancelTransaction))
                ' CancelAsync only sets CancellationPending. The loop below then waits at most 5 ×
                ' 100 ms = 500 ms for the worker to stop.
                WorkerBee.CancelAsync()
                For i = 1 To 5
                    If WorkerBee.IsBusy = False Then Exit For

                    Logger.Log("Waiting for Cancellation", NameOf(TryCancelTransaction))
                    Threading.Thread.Sleep(100)
                Next

                Logger.Log("Dispose", NameOf(TryCancelTransaction))
                ' Disposed and dropped whether or not it stopped. Setting the WithEvents field to
                ' Nothing detaches RunWorkerCompleted, so a late finish no longer reaches the
                ' caller's handler.
                WorkerBee.Dispose()
                Logger.Log("Nothing", NameOf(TryCancelTransaction))
                WorkerBee = Nothing
            End If

            Return True
        Catch ex As Exception
            Logger.LogException(ex, NameOf(TryCancelTransaction))
            Return False
        Finally
            Logger.Log("Exit", NameOf(TryCancelTransaction))
        End Try
    End Function

    ''' <summary>
    ''' No cancel is sent first. Any error, including an unsupported device, is logged and rethrown
    ''' to the caller.
    ''' </summary>
    Public Function ReprintReceipt(ByVal request As xTransaction.Request) As String
        Try
            Logger.Log("Enter", NameOf(ReprintReceipt))

            Dim device = TryCast(MyDevice, IDevice_ReprintReceipt)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.ReprintReceipt(request)
        Catch ex As Exception
            Logger.LogException(ex, NameOf(ReprintReceipt))
            Throw
        Finally
            Logger.Log("Exit", NameOf(ReprintReceipt))
        End Try
    End Function

    Public Function PrintReceipt(ByVal response As Transaction.Response, ByVal isMerchantCopy As Boolean) As String
        Try
            Logger.Log("Enter", NameOf(PrintReceipt))

            Dim device = TryCast(MyDevice, IDevice_PrintReceipt)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.PrintReceipt(response, isMerchantCopy)
        Catch ex As Exception
            Logger.LogException(ex, NameOf(PrintReceipt))
            Throw
        Finally
            Logger.Log("Exit", NameOf(PrintReceipt))
        End Try
    End Function

    ''' <summary>
    ''' Skipped when a welcome screen was already shown since the last Request, unless
    ''' forceShowWelcome is True. Failures are logged only, and the flag stays False so a later call
    ''' retries.
    ''' </summary>
    Public Sub ShowWelcomeScreen(ByVal forceShowWelcome As Boolean)
        Try
            Logger.Log("Enter", NameOf(ShowWelcomeScreen))

            Logger.Log("State: " & CStr(MyState_RefreshDisplay), NameOf(ShowWelcomeScreen))
            If MyState_RefreshDisplay = False OrElse forceShowWelcome Then
                Dim device = TryCast(MyDevice, IDevice_Welcome)
                If device Is Nothing Then Throw New Exception_Info("Device not supported")
                ' For non-PAX names, any running request is cancelled before the screen is
                ' replaced.
                If MySettings.Device_Name.ToLower.contains("pax") = False Then TryCancelTransaction()

                Logger.Log("Start", NameOf(ShowWelcomeScreen))
                device.ShowWelcomeScreen()
                Logger.Log("End", NameOf(ShowWelcomeScreen))

                MyState_RefreshDisplay = True
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ShowWelcomeScreen))
        Finally
            Logger.Log("Exit", NameOf(ShowWelcomeScreen))
        End Try
    End Sub

    ''' <summary>
    ''' Always cancels first, for PAX too. Any failure, including an unsupported device, returns 0,
    ''' so callers cannot tell an error apart from no cashback.
    ''' </summary>
    Public Function PromptForCashback(ByVal amount As Decimal, ByVal cardNumber As String) As Decimal
        Try
            Logger.Log("Enter", NameOf(PromptForCashback))

            Dim device = TryCast(MyDevice, IDevice_Cashback)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            TryCancelTransaction()

            Return device.PromptForCashback(amount, cardNumber)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(PromptForCashback))
            Return 0
        Finally
            Logger.Log("Exit", NameOf(PromptForCashback))
        End Try
    End Function

    ''' <summary>
    ''' Errors are logged with LogException rather than LogException_LogOnly, and "0" is returned
    ''' instead of throwing.
    ''' </summary>
    Public Function PromptForAccountType(ByVal amount As Decimal) As String
        Try
            Logger.Log("Enter", NameOf(PromptForAccountType))

            Dim device = TryCast(MyDevice, IDevice_AccountType)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            TryCancelTransaction()

            Return device.PromptAccountType(amount)
        Catch ex As Exception
            Logger.LogException(ex, NameOf(PromptForAccountType))
            Return "0"
        Finally
            Logger.Log("Exit", NameOf(PromptForAccountType))
        End Try
    End Function

    Public Function PromptForEbtType() As String
        Try
            Logger.Log("Enter", NameOf(PromptForEbtType))

            Dim device = TryCast(MyDevice, IDevice_Prompt)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            TryCancelTransaction()

            ' The option labels are the upper-cased enum member names, for example "SNAP" and
            ' "CASH".
            Dim options = {EnumPromptForEbtTypes.Snap.ToString().ToUpper, EnumPromptForEbtTypes.Cash.ToString().ToUpper}
            ' Returns whatever the device's Prompt returns. An empty string means an error was
            ' logged.
            Return device.Prompt("EBTFS_EBTCB", options, "SELECT EBT TYPE", "")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(PromptForEbtType))
            Return ""
        Finally
            Logger.Log("Exit", NameOf(PromptForEbtType))
        End Try
    End Function

    ''' <summary>
    ''' Cancels first for every device. Errors are logged only.
    ''' </summary>
    Public Sub ShowItems(ByVal request As xTransaction.Request)
        Try
            Logger.Log("Enter", NameOf(ShowItems))

            Dim device = TryCast(MyDevice, IDevice_ShowItems)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            TryCancelTransaction()

            device.ShowItems(request)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ShowItems))
        Finally
            Logger.Log("Exit", NameOf(ShowItems))
        End Try
    End Sub

    ''' <summary>
    ''' For non-PAX names, cancels any running request before showing the message. Errors are logged
    ''' only.
    ''' </summary>
    Public Sub ShowMessage(ByVal line1 As String, Optional ByVal line2 As String = "", Optional ByVal line3 As String = "", Optional ByVal line4 As String = "")
        Try
            Logger.Log("Enter", NameOf(ShowMessage))

            Dim device = TryCast(MyDevice, IDevice_ShowMessage)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            If MySettings.Device_Name.ToLower.contains("pax") = False Then TryCancelTransaction()

            device.ShowMessage(line1, line2, line3, line4)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ShowMessage))
        Finally
            Logger.Log("Exit", NameOf(ShowMessage))
        End Try
    End Sub

    ''' <summary>
    ''' Same cancel rule and error handling as ShowMessage.
    ''' </summary>
    Public Sub ShowLongMessage(ByVal message As String)
        Try
            Logger.Log("Enter", NameOf(ShowLongMessage))

            Dim device = TryCast(MyDevice, IDevice_ShowLongMessage)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            If MySettings.Device_Name.ToLower.contains("pax") = False Then TryCancelTransaction()

            device.ShowLongMessage(message)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ShowLongMessage))
        Finally
            Logger.Log("Exit", NameOf(ShowLongMessage))
        End Try
    End Sub

    ''' <summary>
    ''' Same cancel rule as ShowMessage. Any failure returns an empty string.
    ''' </summary>
    Public Function ShowLongMessageWithConfirmation(ByVal message As String, ByVal button1Text As String, ByVal button2Text As String) As String
        Try
            Logger.Log("Enter", NameOf(ShowLongMessageWithConfirmation))

            Dim device = TryCast(MyDevice, IDevice_ShowLongMessageWithConfirmation)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            If MySettings.Device_Name.ToLower.contains("pax") = False Then TryCancelTransaction()

            Return device.ShowLongMessageWithConfirmation(message, button1Text, button2Text)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(ShowLongMessageWithConfirmation))
            Return ""
        Finally
            Logger.Log("Exit", NameOf(ShowLongMessageWithConfirmation))
        End Try


    End Function

    ''' <summary>
    ''' Needs IDevice_OOS. Sends no cancel and rethrows every error.
    ''' </summary>
    Public Function SendCommand(ByVal command As String) As String
        Try
            Logger.Log("Enter", NameOf(SendCommand))

            Dim device = TryCast(MyDevice, IDevice_OOS)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.SendCommand(command)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(SendCommand))
            Throw
        Finally
            Logger.Log("Exit", NameOf(SendCommand))
        End Try
    End Function

    ''' <summary>
    ''' Cancels first for every device. Errors are logged only.
    ''' </summary>
    Public Sub RemoveCard(Optional ByVal line1 As String = "", Optional ByVal line2 As String = "", Optional ByVal showMessageIfCardRemoved As Boolean = False)
        Try
            Logger.Log("Enter", NameOf(RemoveCard))

            Dim device = TryCast(MyDevice, IDevice_EMV)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            TryCancelTransaction()

            device.RemoveCard(line1, line2, showMessageIfCardRemoved)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(RemoveCard))
        Finally
            Logger.Log("Exit", NameOf(RemoveCard))
        End Try
    End Sub

    ''' <summary>
    ''' Does not call TryCancelTransaction, so any running worker is left alone. The device may
    ''' replace the caller's response through ByRef.
    ''' </summary>
    Public Function HostResponse(ByVal request As xTransaction.Request, ByRef response As Transaction.Response, ByVal hostDecision As xEMV.EnumHostDecision) As xEMV.EnumCryptogram
        Try
            Logger.Log("Enter", NameOf(HostResponse))

            Dim device = TryCast(MyDevice, IDevice_EMV)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.HostResponse(request, response, hostDecision)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(HostResponse))
            Throw
        Finally
            Logger.Log("Exit", NameOf(HostResponse))
        End Try
    End Function


    ''' <summary>
    ''' Requires IDevice_Validate, the same interface the constructor uses for Validate_Identifier.
    ''' Errors are rethrown.
    ''' </summary>
    Friend Function Identifier() As String
        Try
            Logger.Log("Enter", NameOf(Identifier))

            Dim device = TryCast(MyDevice, IDevice_Validate)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.Identifier()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Identifier))
            Throw
        Finally
            Logger.Log("Exit", NameOf(Identifier))
        End Try
    End Function


    ''' <summary>
    ''' Gives the concrete class chosen by the constructor, for example Device_XPI_Mx for
    ''' "Verifone_Mx915.4". The constructor throws rather than leave MyDevice Nothing.
    ''' </summary>
    Friend Function DeviceType() As Type
        Return MyDevice.GetType
    End Function

    
    ''' <summary>
    ''' This and GetData below require IDevice_Passthrough, send no cancel and rethrow every error.
    ''' </summary>
    Friend Sub Send(ByVal data As Byte())
        Try
            Logger.Log("Enter", NameOf(Send))

            Dim device = TryCast(MyDevice, IDevice_Passthrough)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            device.Send(data)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Send))
            Throw
        Finally
            Logger.Log("Exit", NameOf(Send))
        End Try
    End Sub

    
    Friend Function GetData(ByVal data As Byte()) As Byte()
        Try
            Logger.Log("Enter", NameOf(GetData))

            Dim device = TryCast(MyDevice, IDevice_Passthrough)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.GetData(data)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetData))
            Throw
        Finally
            Logger.Log("Exit", NameOf(GetData))
        End Try
    End Function

    
    ''' <summary>
    ''' Forwards the data, name and timeout to the device unchanged. Errors are rethrown.
    ''' </summary>
    Friend Sub Download(ByVal sourceData() As Byte, ByVal caseSensitiveName As String, ByVal timeout As Integer)
        Try
            Logger.Log("Enter", NameOf(Download))

            Dim device = TryCast(MyDevice, IDevice_Download)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            device.Download(sourceData, caseSensitiveName, timeout)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(Download))
            Throw
        Finally
            Logger.Log("Exit", NameOf(Download))
        End Try
    End Sub

    
    ''' <summary>
    ''' Forwards to the device's GetScreenshot. Errors are rethrown.
    ''' </summary>
    Friend Function GetScreenShot() As String
        Try
            Logger.Log("Enter", NameOf(GetScreenShot))

            Dim device = TryCast(MyDevice, IDevice_Screenshot)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.GetScreenshot
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetScreenShot))
            Throw
        Finally
            Logger.Log("Exit", NameOf(GetScreenShot))
        End Try
    End Function

    
    ''' <summary>
    ''' This and UpdateOs below both require IDevice_UpdateOS. Errors are rethrown.
    ''' </summary>
    Friend Function OsUpdateAvailable() As Boolean
        Try
            Logger.Log("Enter", NameOf(OsUpdateAvailable))

            Dim device = TryCast(MyDevice, IDevice_UpdateOS)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.OsUpdateAvailable
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(OsUpdateAvailable))
            Throw
        Finally
            Logger.Log("Exit", NameOf(OsUpdateAvailable))
        End Try
    End Function

    
    Friend Sub UpdateOs()
        Try
            Logger.Log("Enter", NameOf(UpdateOs))

            Dim device = TryCast(MyDevice, IDevice_UpdateOS)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            device.UpdateOS()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(UpdateOs))
            Throw
        Finally
            Logger.Log("Exit", NameOf(UpdateOs))
        End Try
    End Sub

    
    ''' <summary>
    ''' This and UpdateFirmware below both require IDevice_UpdateFirmware. Errors are rethrown.
    ''' </summary>
    Friend Function FirmwareUpdateAvailable() As Boolean
        Try
            Logger.Log("Enter", NameOf(FirmwareUpdateAvailable))

            Dim device = TryCast(MyDevice, IDevice_UpdateFirmware)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.FirmwareUpdateAvailable
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(FirmwareUpdateAvailable))
            Throw
        Finally
            Logger.Log("Exit", NameOf(FirmwareUpdateAvailable))
        End Try
    End Function

    
    Friend Sub UpdateFirmware()
        Try
            Logger.Log("Enter", NameOf(UpdateFirmware))

            Dim device = TryCast(MyDevice, IDevice_UpdateFirmware)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            device.UpdateFirmware()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(UpdateFirmware))
            Throw
        Finally
            Logger.Log("Exit", NameOf(UpdateFirmware))
        End Try
    End Sub

    
    ''' <summary>
    ''' Returns the device's GetSignatureDeta value. Errors are rethrown.
    ''' </summary>
    Friend Function GetSignatureData() As String
        Try
            Logger.Log("Enter", NameOf(GetSignatureData))

            Dim device = TryCast(MyDevice, IDevice_SignatureData)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.GetSignatureDeta
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(GetSignatureData))
            Throw
        Finally
            Logger.Log("Exit", NameOf(GetSignatureData))
        End Try
    End Function

    
    ''' <summary>
    ''' Errors are logged and swallowed, so the call at the end of Request can never make Request
    ''' itself fail.
    ''' </summary>
    Friend Sub CloseConnection()
        Try
            Logger.Log("Enter", NameOf(CloseConnection))

            Dim device = TryCast(MyDevice, IDevice_CloseConnection)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            device.CloseConnection()
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(CloseConnection))
        Finally
            Logger.Log("Exit", NameOf(CloseConnection))
        End Try
    End Sub

    
    ''' <summary>
    ''' This member and EpadDone below require IDevice_Signature_ePad, the interface used for the
    ''' "ePad" name.
    ''' </summary>
    Friend Function EpadSignatureBitmap() As Bitmap
        Try
            Logger.Log("Enter", NameOf(EpadSignatureBitmap))

            Dim device = TryCast(MyDevice, IDevice_Signature_ePad)
            If device Is Nothing Then Throw New Exception_Info("Device not supported")
            Return device.SignatureBitmap
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, NameOf(EpadSignatureBitmap))
            Throw
        Finally
            Logger.Log("Exit", NameOf(EpadSignatureBitmap))
        End Try
    End Function

    
    ''' <summary>
    ''' Both the getter and the setter pass straight through to the device's Done. An unsupported
    ''' device throws Exception_Info in either direction.
    ''' </summary>
    Friend Property EpadDone As Boolean
        Get
            Try
                Logger.Log("Enter", NameOf(EpadDone))

                Dim device = TryCast(MyDevice, IDevice_Signature_ePad)
                If device Is Nothing Then Throw New Exception_Info("Device not supported")


                Return device.Done
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, NameOf(EpadDone))
                Throw
            Finally
                Logger.Log("Exit", NameOf(EpadDone))
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                Logger.Log("Enter", NameOf(EpadDone))

                Dim device = TryCast(MyDevice, IDevice_Signature_ePad)
                If device Is Nothing Then Throw New Exception_Info("Device not supported")

                device.Done = value
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, NameOf(EpadDone))
                Throw
            Finally
                Logger.Log("Exit", NameOf(EpadDone))
            End Try
        End Set
    End Property

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call; later calls find it True and do nothing more.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The class declares no finalizer, so this call matters only for a derived class that adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
