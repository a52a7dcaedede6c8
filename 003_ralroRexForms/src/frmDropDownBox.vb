' Shows a modal list picker whose first entry is a placeholder, and reports the chosen item
' through ReturnValue. ShowDialog copies the caller's values in behind that placeholder, sizes the
' form, preselects a value and shows it; the OK and Cancel handlers then set ReturnValue.
' MyShowCheckBox carries the ShowCheckBox flag to the selection handler, so with a check box OK
' stays off until it is ticked. Option Compare Text makes the string comparisons here ignore case.
Option Compare Text
Public Class frmDropDownBox

    Public ReturnValue As String = ""
    Private MyShowCheckBox As Boolean = False

    Public Sub New(Optional ByVal TopMost As Boolean = False, Optional ByVal ShowMaximizeBox As Boolean = True, Optional ByVal ShowInTaskbar As Boolean = False)
        InitializeComponent()
        If TopMost Then Me.TopMost = True
        If Not ShowMaximizeBox Then Me.MaximizeBox = False
        Me.ShowInTaskbar = ShowInTaskbar
    End Sub
    Public Overloads Function ShowDialog(ByVal Prompt As String, ByVal ComboBoxValues() As String, ByVal ShowCheckBox As Boolean, Optional ByVal SelectText As String = "Select", Optional ByVal CheckBoxText As String = "", Optional ByVal Title As String = "", Optional ByVal DefaultSelectedValue As String = "", Optional ByVal FormHeight As Integer = 150, Optional ByVal LabelHeight As Integer = 15, Optional FormWidth As Integer = 310) As DialogResult
        lblPrompt.Text = Prompt
        MyShowCheckBox = ShowCheckBox
        If ShowCheckBox Then
            ' OK waits for the check box: ticking it turns OK on, and choosing an item turns it on
            ' only while the box is ticked.
            cmdOK.Enabled = False
            chkBox.Text = CheckBoxText
        Else
            chkBox.Visible = False
        End If
        Me.Text = Nz(Title, ApplicationTitle)
        ' ReDim takes an upper bound, so the array gets one slot more than the input. With three
        ' values, index 0 holds the placeholder and indices 1 to 3 hold the values.
        ReDim MyComboBoxValues(ComboBoxValues.Length)
        MyComboBoxValues(0) = SelectText
        For i As Integer = 0 To ComboBoxValues.Length - 1
            MyComboBoxValues(i + 1) = ComboBoxValues(i)
        Next i
        cboDropDown.DataSource = MyComboBoxValues
        Me.Height = FormHeight
        Me.Width = FormWidth
        ' The combo box is kept 39 pixels narrower than the form, so a width of 310 gives 271.
        cboDropDown.Width = FormWidth - 39
        lblPrompt.Height = LabelHeight
        cboDropDown.SelectedItem = If(DefaultSelectedValue <> "", DefaultSelectedValue, SelectText)

        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' This field is rebuilt on each ShowDialog call, and OK reads its slot 0 as the placeholder.
    ''' </summary>
    Public MyComboBoxValues() As String
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ReturnValue = ""
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        ReturnValue = cboDropDown.SelectedItem.ToString
        ' Picking the placeholder counts as no choice and yields an empty string, even when the
        ' case differs.
        If ReturnValue = MyComboBoxValues(0) Then
            ReturnValue = ""
        End If
        Me.Close()
    End Sub

    Private Sub chkBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBox.CheckedChanged
        cmdOK.Enabled = chkBox.Checked
    End Sub

    Private Sub cboDropDown_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDropDown.SelectedIndexChanged
        ' Index 0 is the placeholder, so selecting it always turns OK off.
        cmdOK.Enabled = cboDropDown.SelectedIndex <> 0 AndAlso (Not MyShowCheckBox OrElse chkBox.Checked)
    End Sub
End Class
