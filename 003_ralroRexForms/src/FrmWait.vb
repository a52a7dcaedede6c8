' Shows a centered, titled wait form with a wait cursor and a message padded to exactly two line
' breaks. The three-argument constructor runs the two-argument one first, then starts a timer that
' closes the form after the given milliseconds.
Imports System.Windows.Forms

Public Class FrmWait
    Private ReadOnly AutoCloseTimer As Timer

    Public Sub New(ByVal title As String, ByVal message As String)
        If Not message.StartsWith(Environment.NewLine) Then
            message = Environment.NewLine & message
        End If
        Dim newLineLength = Environment.NewLine.Length
        ' Counts line breaks by how much shorter the text gets without them: a 10-character
        ' message with one CRLF drops to 8, so (10-8)\2 = 1.
        Dim countLines = (message.Length - message.Replace(Environment.NewLine, "").Length) \ newLineLength
        If countLines > 2 Then
            Throw New InvalidValueException("Invalid: Message cannot contain more than 2 lines")
        ElseIf countLines < 2 Then
            message = Environment.NewLine & message
        End If

        InitializeComponent()
        Text = title
        StartPosition = FormStartPosition.CenterScreen
        MessageLbl.Text = message

    End Sub

    Public Sub New(ByVal title As String, ByVal message As String, ByVal timeToShow As Integer)
        Me.New(title, message)
        AutoCloseTimer = New Timer With {.Interval = timeToShow}
        ' Each Tick closes the form; the timer runs until then.
        AddHandler AutoCloseTimer.Tick, Sub() Me.Close()
        AutoCloseTimer.Start()

    End Sub

    Private Sub WaitForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Cursor = Cursors.WaitCursor
        Catch ex As Exception
            modLogger.Logger.LogException_LogOnly(ex, "")
        End Try

    End Sub

    Private Sub WaitForm_Close(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        Cursor = Cursors.Default
    End Sub
End Class
