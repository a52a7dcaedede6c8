Imports System.Windows.Forms
Imports ralroRex.Forms

''' <summary>
''' The first lambda opens a dialog modally and gives the value under test; the second receives the
''' open form, checks it and ends it with a button click.
''' </summary>
Public Class DialogTests
    <Fact>
    Public Sub InputBoxReturnsWhatWasTyped()
        Dim typed = WithOpenForm(Of frmInputBox, String)(
            Function() modInputBox.solvodexFormInputBox("Name?", "Title", "old"),
            Sub(f)
                ' The third argument is shown as the starting text; OK then returns whatever the
                ' box holds at that moment.
                Assert.Equal("old", f.txtInput.Text)
                f.txtInput.Text = "Jane"
                f.cmdOK.PerformClick()
            End Sub)
        Assert.Equal("Jane", typed)
    End Sub

    <Fact>
    Public Sub CancelledInputBoxReturnsNothingAndRequiredInputThrows()
        Dim cancel As Action(Of frmInputBox) = Sub(f) f.cmdCancel.PerformClick()
        ' Cancelling an optional prompt gives an empty string; with the fourth argument True the
        ' same cancel raises Exception_Info instead.
        Assert.Equal("", WithOpenForm(Of frmInputBox, String)(Function() solvodexCoreF.solvodexInputBox("Name?"), cancel))
        Assert.Throws(Of Exception_Info)(Function() WithOpenForm(Of frmInputBox, String)(Function() solvodexCoreF.solvodexInputBox("Name?", "", "", True), cancel))
    End Sub

    <Fact>
    Public Sub DropDownReturnsTheValueOfTheChosenKey()
        ' The dictionary is read from "Primary=X1&Secondary=B1": the list offers the keys, and
        ' choosing Secondary returns its value B1.
        Dim chosen = WithOpenForm(Of frmDropDownBox, String)(
            Function() solvodexCoreF.solvodexDropDownBoxEx("Host:", New solvodexDictionary("Primary=X1&Secondary=B1"), False),
            Sub(f)
                Assert.False(Find(Of Button)(f, "cmdOK").Enabled)
                Find(Of ComboBox)(f, "cboDropDown").SelectedItem = "Secondary"
                Find(Of Button)(f, "cmdOK").PerformClick()
            End Sub)
        Assert.Equal("B1", chosen)
    End Sub

    <Fact>
    Public Sub DropDownWithOneEntryDoesNotAsk()
        ' No form is opened here, so with the single value "X1" the call must return it without
        ' showing a list.
        Assert.Equal("X1", solvodexCoreF.solvodexDropDownBoxEx_DefaultValue("Host:", "X1", False))
    End Sub

    <Fact>
    Public Sub WaitFormClosesItselfAndRefusesLongMessages()
        ' The action only reads the label and clicks nothing, so the dialog ends on its own and
        ' ShowDialog gives Cancel.
        Dim shown = WithOpenForm(Of FrmWait, DialogResult)(Function() New FrmWait("Wait", "Working", 300).ShowDialog(), Sub(f) Assert.Contains("Working", Find(Of Label)(f, "MessageLbl").Text))
        Assert.Equal(DialogResult.Cancel, shown)
        Assert.Throws(Of InvalidValueException)(Function() New FrmWait("Wait", "a" & vbCrLf & "b" & vbCrLf & "c"))
    End Sub

End Class

Public Class ClickToCopyLabelTests
    <Fact>
    Public Sub AboutBoxVersionIsCopiedOnClickAndTheBoxClosesWithOk()
        Dim shown = DialogResult.None
        Dim copied = WithOpenForm(Of FrmAbout, String)(
            Function()
                Dim about As New FrmAbout
                shown = about.ShowDialog()
                Return Clipboard.GetText()
            End Function,
            Sub(f)
                Dim label = Find(Of ClickToCopyLabel)(f, "lblVersion")
                label.ShowTime = 200
                ' OnClick is protected on Control, so it is called through reflection to raise
                ' Click as a mouse click would.
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(label, {EventArgs.Empty})
                Assert.Equal("2.40.2207.2824 Copied!", label.Text)
                ' DoEvents lets the form's pending messages run so the label can drop its suffix;
                ' after five seconds the loop gives up and the next assert decides.
                Dim until = Now.AddSeconds(5)
                While label.Text.EndsWith("Copied!") AndAlso Now < until
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                End While
                Assert.Equal("2.40.2207.2824", label.Text)
                Find(Of Button)(f, "OkButton").PerformClick()
            End Sub)
        ' The clipboard holds the bare version, without the " Copied!" shown on the label.
        Assert.Equal("2.40.2207.2824", copied)
        Assert.Equal(DialogResult.OK, shown)
    End Sub
End Class
