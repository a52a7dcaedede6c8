''' <summary>
''' Collects a line of text in a modal form. Each ShowDialog overload fills in the prompt, title,
''' width and default text, then shows the form. OK copies the text box into ReturnValue and Cancel
''' clears it, so callers read ReturnValue after the dialog closes. The first overload takes a free
''' prompt and can mask input or keep the form on top. The second builds its prompt from a list of
''' field names and states the expected entry format.
''' </summary>
Public Class frmInputBox

    Public ReturnValue As String = ""

    Public Overloads Function ShowDialog(ByVal Prompt As String, Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal Width As Integer = 360, Optional ByVal TopMost As Boolean = False, Optional ByVal MaskCharacters As Boolean = False, Optional ByVal AcceptButton As Boolean = True) As DialogResult
        lblPrompt.Text = Prompt
        Me.Text = Nz(Title, ApplicationTitle)
        Me.Width = Width
        ' This lifts the text box's default length limit, so long or pasted input is not cut
        ' short.
        txtInput.MaxLength = Int32.MaxValue
        txtInput.Text = DefaultResponse
        Me.TopMost = TopMost
        If AcceptButton Then
            Me.AcceptButton = Me.cmdOK
        Else
            Me.AcceptButton = Nothing
        End If
        ' Masking is only switched on here, never back off.
        If MaskCharacters Then txtInput.PasswordChar = "*"c

        Return MyBase.ShowDialog()
    End Function
    Public Overloads Function ShowDialog(ByVal ExpectedFields As String(), Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal Width As Integer = 360, Optional ByVal AcceptButton As Boolean = True) As DialogResult
        ' With two or more field names the heading reads "Field(s)" and asks for tab-delimited
        ' rows. With a single name it has no suffix and asks for one entry per line.
        lblPrompt.Text = F("Expected Field{0}:{CR}{1}{CR}{CR}Expected Format:{CR}{2}", If(ExpectedFields.ToArray.Length > 1, "(s)", ""), ExpectedFields.ToJoin(","), If(ExpectedFields.Length = 1, "Line break between entries.", "Tab delimited with a line break between entries."))
        Me.Text = Nz(Title, ApplicationTitle)
        Me.Width = Width
        txtInput.MaxLength = Int32.MaxValue
        txtInput.Text = DefaultResponse
        ' Unlike the first overload, this one only clears the accept button and otherwise keeps
        ' the form's own setting.
        If Not AcceptButton Then
            Me.AcceptButton = Nothing
        End If
        ' Without an owner window the dialog gets a taskbar button.
        If Me.Owner Is Nothing AndAlso Form.ActiveForm Is Nothing Then Me.ShowInTaskbar = True
        Return MyBase.ShowDialog()
    End Function
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ReturnValue = ""
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        ' The text is returned as typed, so an empty box also gives an empty string.
        ReturnValue = txtInput.Text
        Me.Close()
    End Sub
End Class
