Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Public Module solvodexExtensionsF

#Region "String Extentions"

  <System.Runtime.CompilerServices.Extension()>
  Public Function RemoveTextQualifiers(source As String, Optional TextQualifier As String = """") As String
    If source.StartsWith(TextQualifier) AndAlso source.EndsWith(TextQualifier) Then
      'Boom -- we have a string with the first and last characters as the qualifiers
      source = Replace(source, TextQualifier, "", 1, 1)
      If String.IsNullOrEmpty(source) Then Return ""
      ' Reversing and removing the first match takes away the closing qualifier. A qualifier
      ' inside the text is kept, so "a"b" becomes a"b.
      source = New String(Replace(New String(source.Reverse.ToArray), TextQualifier, "", 1, 1).Reverse.ToArray)
    End If
    Return source
  End Function
#End Region

#Region "UserControl show()"

  ''' <summary>
  ''' The compact framework does not natively support the Forms.ShowDialog method.  This extension
  ''' method adds the .show extension to a usercontrol, so it will generate and place in and show a form
  ''' </summary>
  ''' <param name="value">The system.windows.forms.usercontrol to be shown (extension)</param>
  ''' <remarks>This routines require a reference to ralroRex.dll</remarks>
  <System.Runtime.CompilerServices.Extension()>
  Public Sub Show(value As UserControl, Optional FormBorderStyle As FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow,
                  Optional StartPosition As FormStartPosition = FormStartPosition.CenterScreen,
                  Optional ShowIcon As Boolean = True, Optional RightToLeftLayout As Boolean = False,
                  Optional CancelButton As IButtonControl = Nothing,
                  Optional FormClosingEventHandler As FormClosingEventHandler = Nothing)
    'First, create the form we'll use to hold the control based on the values listed
    Dim NewForm As Form = CreateForm(value.Size, FormBorderStyle, StartPosition, ShowIcon, RightToLeftLayout, CancelButton, FormClosingEventHandler)
    value.Dock = DockStyle.Fill
    NewForm.Controls.Add(value)
    NewForm.Show()
    NewForm.BringToFront()
  End Sub
  <System.Runtime.CompilerServices.Extension()>
  Public Sub Show(value As UserControl, ParentControl As Control)
    'Example:
    '   myusercontrol.Show(me.UserControlHost.UsercontrolPanel)
    'This allows you to leave a usercontrolhost in place that does nothing until the user asks else.
    'Once called, you can (as long as you're careful) swap between several user controls placed in the same
    'host
    If ParentControl Is Nothing Then
      ' With no host, this binds to the instance Control.Show, which only makes the control
      ' visible and does not create a form.
      value.Show()
    Else
      value.Dock = DockStyle.Fill
      ParentControl.Controls.Add(value)
      ' The new control is last in the collection. Bringing it to the front puts it above earlier
      ' panels in the same host, so the latest one is what the user sees.
      ParentControl.Controls(ParentControl.Controls.Count - 1).BringToFront()
    End If
  End Sub
#End Region

#Region "UserControl showdialog() and private createform()"
  <System.Runtime.CompilerServices.Extension()>
  Public Function ShowDialog(value As UserControl, Optional FormBorderStyle As FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow,
                  Optional StartPosition As FormStartPosition = FormStartPosition.CenterScreen,
                  Optional ShowIcon As Boolean = True, Optional RightToLeftLayout As Boolean = False,
                  Optional CancelButton As IButtonControl = Nothing,
                  Optional FormClosingEventHandler As FormClosingEventHandler = Nothing,
                  Optional TopMost As Boolean = False) As DialogResult
    'First, create the form we'll use to hold the control based on the values listed
    Dim NewForm As Form = CreateForm(value.Size, FormBorderStyle, StartPosition, ShowIcon, RightToLeftLayout, CancelButton, FormClosingEventHandler)
    value.Dock = DockStyle.Fill
    NewForm.Controls.Add(value)
    NewForm.TopMost = TopMost
    Dim Result As DialogResult = NewForm.ShowDialog
    NewForm.Controls.Remove(value)
    NewForm.Dispose()
    Return Result
  End Function

  Private Function CreateForm(ByVal Size As Size, FormBorderStyle As FormBorderStyle, ByVal StartPosition As FormStartPosition,
                                ByVal ShowIcon As Boolean, ByVal RightToLeftLayout As Boolean, ByVal CancelButton As IButtonControl, ByVal FormClosingEventHandler As FormClosingEventHandler) As Form
    Dim NewForm As New Form
    ' ClientSize excludes the border and title bar, so the filled control keeps its original size.
    NewForm.FormBorderStyle = FormBorderStyle
    NewForm.ClientSize = Size
    NewForm.StartPosition = StartPosition
    NewForm.ShowIcon = ShowIcon
    NewForm.RightToLeftLayout = RightToLeftLayout
    NewForm.CancelButton = CancelButton
    If FormClosingEventHandler IsNot Nothing Then AddHandler NewForm.FormClosing, FormClosingEventHandler
    Return NewForm
  End Function

#End Region

#Region "Control Services"

  <System.Runtime.CompilerServices.Extension()>
  Public Sub Close(value As UserControl, Optional DialogResult As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.Cancel)
    If value.Parent IsNot Nothing Then
      ' Only a parent of type Form, or any subclass of Form, is closed. Any other parent,
      ' including a host panel, leads to Dispose below.
      If TypeOf value.Parent Is Form Then
        ' Set before Close so that a waiting ShowDialog returns this value, which is Cancel by
        ' default.
        CType(value.Parent, Form).DialogResult = DialogResult
        CType(value.Parent, Form).Close()
        Exit Sub
      End If
    End If
    value.Dispose()
  End Sub

#End Region

#Region "Control.Control() getting child controls"

  <System.Runtime.CompilerServices.Extension()>
  Public Function Controls_All(value As Control) As List(Of Control)
    Dim Controls As New List(Of Control)
    ' False leaves the starting control out. Children are listed depth-first, each parent before
    ' its own children.
    AddChildControls(value, Controls, False)
    Return Controls
  End Function
  Private Sub AddChildControls(ByVal ParentControl As Control, ByVal Controls As List(Of Control), Optional ByVal AddParentControl As Boolean = True)
    If AddParentControl Then Controls.Add(ParentControl)
    For Each child As Control In ParentControl.Controls
      'Every time this calls itself, it tests to see if it has child controls.  If so, it does this again
      'eventually exhausting every child for every control.  This is a recursive call.
      AddChildControls(child, Controls, True)
    Next
  End Sub

#End Region

End Module
