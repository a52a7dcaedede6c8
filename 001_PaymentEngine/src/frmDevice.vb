' Shows a topmost form that does not take focus and displays a message while a request runs. The
' Cancel button tries to cancel the request and closes the form. For an ePad signature request, a
' Done button sets the request's EpadDone flag. Other threads close the form through InvokeClose,
' which moves the Close call onto the UI thread. Every handler logs its entry and exit, and
' exceptions are logged before they are rethrown.
Imports ralroRex.modLogger

Namespace PaymentEngine
Friend Class frmDevice

	Private MyRequest As BaseRequest
	Private Const WS_EX_TOPMOST As Integer = &H8

	''' <summary>
	''' Returning True shows the form without taking focus from the window that is currently active.
	''' </summary>
	Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
		Get
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property CreateParams() As CreateParams
		Get
			Dim cp As CreateParams = MyBase.CreateParams
			' OR-ing the extended style makes the window topmost from the moment it is created.
			cp.ExStyle = cp.ExStyle Or WS_EX_TOPMOST
			Return cp
		End Get
	End Property

	Public Sub New(ByVal Request As BaseRequest, ByVal Message As String)
		Try
			Logger.Log("Enter", ".ctor")
			InitializeComponent()
			MyRequest = Request
			lblLabel.Text = Message
		Catch ex As Exception
			Throw Logger.LogException(ex, ".ctor")
		Finally
			Logger.Log("Exit", ".ctor")
		End Try
	End Sub 'New

	Private Sub frmDevice_Load(sender As Object, e As EventArgs) _
    Handles MyBase.Load
		Try
			Logger.Log("Enter", NameOf(frmDevice_Load))
			' Done appears only when the request is exactly a SignatureRequest, not a subclass,
			' and its device type implements IDevice_Signature_ePad.
			If MyRequest.GetType Is GetType(SignatureRequest) AndAlso GetType(IDevice_Signature_ePad).IsAssignableFrom(MyRequest.DeviceType) Then
				Logger.Log("Done.Visible", NameOf(frmDevice_Load))
				cmdDone.Visible = True
				' Under Mono a button's Cancel result closes a modal form before its Click handler can
				' reset it, so Done carries none: the form stays until the request ends.
				cmdDone.DialogResult = System.Windows.Forms.DialogResult.None
			End If
		Catch ex As Exception
			Throw Logger.LogException(ex, NameOf(frmDevice_Load))
		Finally
			Logger.Log("Exit", NameOf(frmDevice_Load))
		End Try
	End Sub 'frmDevice_Load

	Private Sub btnCancel_Click(sender As Object, e As EventArgs) _
	Handles btnCancel.Click
		Try
			Logger.Log("Enter", NameOf(btnCancel_Click))
			' The form tries to cancel the request before it closes, so if TryCancelTransaction
			' throws, the form stays open.
			TryCancelTransaction(MyRequest)
			Me.Close()
		Catch ex As Exception
			Throw Logger.LogException(ex, NameOf(btnCancel_Click))
		Finally
			Logger.Log("Exit", NameOf(btnCancel_Click))
		End Try
	End Sub 'btnCancel_Click

	Private Sub cmdDone_Click(sender As Object, e As EventArgs) _
    Handles cmdDone.Click
		Try
			Logger.Log("Enter", NameOf(cmdDone_Click))
			MyRequest.EpadDone = True
			DialogResult = System.Windows.Forms.DialogResult.None
		Catch ex As Exception
			Throw Logger.LogException(ex, NameOf(cmdDone_Click))
		Finally
			Logger.Log("Exit", NameOf(cmdDone_Click))
		End Try
	End Sub

	Friend Sub InvokeClose()
		Try
			Logger.Log("Enter", NameOf(InvokeClose))
			If InvokeRequired Then
				Logger.Log("Form.Close (InvokeRequired)", NameOf(InvokeClose))
				' BeginInvoke queues Close on the UI thread and returns without waiting for it.
				BeginInvoke(New Action(AddressOf Close))
			Else
				Logger.Log("Form.Close", NameOf(InvokeClose))
				Close()
			End If
		Catch ex As Exception
			Logger.LogException_LogOnly(ex, NameOf(InvokeClose))
			' A bare Throw keeps the original stack trace after the exception is logged.
			Throw
		Finally
			Logger.Log("Exit", NameOf(InvokeClose))
		End Try
	End Sub

End Class 'frmDevice
End Namespace
