' Adds click-to-copy behaviour to a label: clicking puts TextToCopy on the clipboard, appends "
' Copied!" to the shown text and starts ShowTimer. When the timer ticks after ShowTime
' milliseconds, the handler restores OriginalMessage and stops the timer. The Text override keeps
' OriginalMessage in step with text set from outside. Option Compare Text makes that override's
' string comparison ignore case.
Option Compare Text

Public Class ClickToCopyLabel
    Inherits Label

    Private WithEvents ShowTimer As Timer

    Private OriginalMessage As String

    Private _ShowTime As Integer = 500

    Private Const CopiedMessage As String = " Copied!"

    Private _TextToCopy As String

    Public Sub New()
        MyBase.New()
        OriginalMessage = MyBase.Text

        ShowTimer = New Timer()
        ShowTimer.Interval = _ShowTime
    End Sub

    Private Sub ClickHandler(sender As Object, e As EventArgs) Handles Me.Click
        Try
            Logger.Log("Enter")

            ' A click while the timer is running is ignored, so the suffix is never appended
            ' twice.
            If ShowTimer.Enabled Then Exit Sub

            ShowTimer.Start()

            Clipboard.SetText(TextToCopy)

            MyBase.Text = OriginalMessage + CopiedMessage
        Catch ex As Exception
            Logger.LogException_MsgBox(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Property ShowTime As Integer
        Get
            Return _ShowTime
        End Get
        Set(value As Integer)
            _ShowTime = value
            ' The new interval applies the next time the timer starts.
            ShowTimer.Interval = ShowTime
        End Set
    End Property


    Public Property TextToCopy As String
        Get
            Return _TextToCopy
        End Get
        Set(value As String)
            _TextToCopy = value
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Assigning the copied form of the text does not replace OriginalMessage, so the timer
            ' still restores the text that was shown before.
            If value <> (OriginalMessage + CopiedMessage) Then OriginalMessage = value
            MyBase.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Stopping the timer here makes each click's timer one-shot.
    ''' </summary>
    Public Sub OnTimerComplete(ByVal source As Object, ByVal e As EventArgs) Handles ShowTimer.Tick
        MyBase.Text = OriginalMessage
        ShowTimer.Stop()
    End Sub


    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing Then ShowTimer.Dispose()
    End Sub

End Class
