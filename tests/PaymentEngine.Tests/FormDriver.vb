Imports System.Windows.Forms

' Application.OpenForms is shared by every thread, so a test could act on another test's window:
' the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a call that opens a modal window on its own STA thread, and acts on the window of type T
''' once it is showing, as a user would.
''' </summary>
Friend Module FormDriver
    Public Function WithOpenForm(Of T As Form, TResult)(show As Func(Of TResult), act As Action(Of T)) As TResult
        Dim result As TResult = Nothing
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Dim timer = WhenShown(Of T)(
                    Sub(form)
                        Try
                            act(form)
                        Catch ex As Exception
                            failure = ex
                            form.Close()
                        End Try
                    End Sub)
                Try
                    result = show()
                Catch ex As Exception
                    failure = If(failure, ex)
                End Try
                timer.Dispose()
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        If Not thread.Join(30000) Then Throw New TimeoutException("The window did not close")
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    ''' <summary>
    ''' Acts once on the window of type T when it is showing, from a timer on the calling thread
    ''' (which must run the window's message loop, as a modal window does).
    ''' </summary>
    Public Function WhenShown(Of T As Form)(act As Action(Of T)) As Timer
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim form = Application.OpenForms.OfType(Of T).FirstOrDefault
                If form Is Nothing OrElse Not form.Visible Then Exit Sub
                timer.Stop()
                act(form)
            End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' The control of the window that carries this name.
    ''' </summary>
    Public Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single, T)
    End Function
End Module
