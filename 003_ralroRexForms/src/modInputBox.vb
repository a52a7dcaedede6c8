Imports System.Drawing
Public Module modInputBox
    ''' <summary>
    ''' Displays a message form with a customized Text box.
    ''' </summary>
    ''' <param name="Prompt">A message describing what is to be entered into the text box.</param>
    ''' <param name="Title">The title of the message form.</param>
    ''' <param name="DefaultResponse">The default response to fill in the text box.</param>
    ''' <param name="Width">The width of the form.</param>
    ''' <param name="TopMost">True sets the window style to be "always on top."</param>
    ''' <param name="MaskCharacters">If set to True, the password character will be set to "*".</param>
    ''' <returns>Returns a string obtained from the value the user entered in the text box.  If the user clicks the Cancel button, then an empty string is returned.</returns>
    Public Function solvodexFormInputBox(ByVal Prompt As String, Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal Width As Integer = 360, Optional ByVal TopMost As Boolean = False, Optional ByVal MaskCharacters As Boolean = False) As String

        Using IB As New frmInputBox
            IB.txtInput.ScrollBars = System.Windows.Forms.ScrollBars.None
            IB.txtInput.Multiline = False
            ' The designer sets a minimum height of 210 for the multi-line box, so the minimum is
            ' lowered first or the single-line box would stay tall.
            IB.txtInput.MinimumSize = New Size(1, IB.txtInput.PreferredHeight)
            IB.txtInput.Height = IB.txtInput.PreferredHeight
            ' The form height follows the text box bottom plus 10. ShowDialog applies Width later, but
            ' this minimum of 360 raises any smaller width to 360.
            IB.MinimumSize = New Size(360, IB.txtInput.Bottom + 10)
            IB.Size = New Size(360, IB.txtInput.Bottom + 10)
            IB.StartPosition = FormStartPosition.CenterScreen
            IB.TopMost = TopMost
            If MaskCharacters Then IB.txtInput.PasswordChar = "*"
            ' The leading line break pushes the prompt down one line.
            IB.ShowDialog(vbCrLf & Prompt, Title, DefaultResponse, Width, TopMost, MaskCharacters)
            Return IB.ReturnValue
        End Using
    End Function

    Public Function solvodexInputBoxEx(ByVal Prompt As String, Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal Width As Integer = 360, Optional ByVal Editable As Boolean = True, Optional ByVal TopMost As Boolean = False, Optional ByVal AcceptButton As Boolean = True, Optional ByVal ShowInTaskBar As Boolean = False) As String
        Using IB As New frmInputBox
            IB.ShowInTaskbar = ShowInTaskBar
            ' A read-only box also hides Cancel.
            If Not Editable Then
                IB.txtInput.ReadOnly = Not Editable
                IB.cmdCancel.Visible = False
            End If
            If TopMost Then IB.TopMost = True
            ' With no AcceptButton, Enter adds a line break in the multi-line box instead of clicking
            ' OK.
            If AcceptButton Then
                IB.AcceptButton = IB.cmdOK
            Else
                IB.AcceptButton = Nothing
            End If
            IB.ShowDialog(Prompt, Title, DefaultResponse, Width, TopMost, False, AcceptButton)
            Return IB.ReturnValue
        End Using
    End Function
    ''' <summary>
    ''' Overload for pasting lists: the prompt is built from the field names instead of free text.
    ''' </summary>
    Public Function solvodexInputBoxEx(ByVal ExpectedFields As String(), Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal Width As Integer = 360, Optional ByVal AcceptButton As Boolean = True) As String
        Using IB As New frmInputBox
            IB.ShowDialog(ExpectedFields, Title, DefaultResponse, Width, AcceptButton)
            Return IB.ReturnValue
        End Using
    End Function

End Module
