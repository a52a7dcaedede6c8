''' <summary>
''' Fills the form's labels with fixed version, framework, release and platform strings on load, and
''' gives the version label its click-to-copy text. OK closes the form with DialogResult.OK.
''' </summary>
Public Class FrmAbout

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion.Text = "2.40.2207.2824"
        lblVersion.TextToCopy = "2.40.2207.2824"

        lblDotnetVersion.Text = "net48"

        lblRelease.Text = solvodexCore.ProperCase("stable")
        lblPlatform.Text = "AnyCPU"

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
