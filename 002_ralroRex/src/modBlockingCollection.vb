' Runs queued ITask work on background consumers fed from a BlockingCollection, starting more
' consumers as the queue grows and posting alerts to a Slack hook. xBlockingCollection owns the
' queue and its consumer list. Add enqueues and then calls CheckCount, which may call StartTask
' with Run. Run hands each item to a pool task and records it in a shared bag that WaitAll later
' polls.
Imports System.Collections.Concurrent
Imports System.Threading
Public Module modBlockingCollection

    ''' <summary>
    ''' Returns True once the task is started and recorded. A failure is logged and rethrown, so
    ''' False is never returned.
    ''' </summary>
    Public Function StartTask(method As Action, Optional threads As List(Of Task) = Nothing) As Boolean
        Try
            Logger?.Log("Enter")
            Dim thread As New Task(method)
            thread.Start()
            threads?.Add(thread)
            Return True
        Catch ex As Exception
            Logger?.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger?.Log("Exit")
        End Try
    End Function

    Public Sub CheckCount(bc As BlockingCollection(Of ITask), method As Action, threads As List(Of Task), bcIdentifier As String)
        Dim Count = bc.Count
        ' The threshold grows with the consumer count, and the check fires only when the count is
        ' an exact multiple of 10000. With one consumer the first trigger is at 50000 items, then
        ' 60000, 70000 and so on.
        If Count >= 40000 + threads.Count * 10000 AndAlso Count Mod 10000 = 0 Then
            ' Below three consumers another one is started. At three or more, only the alert is
            ' sent.
            If threads.Count < 3 Then
                ' Captured before StartTask, so the alert reports the count from before the new
                ' consumer was added.
                Dim ThreadCount = threads.Count
                StartTask(method, threads)
                If Slack.BCHook IsNot Nothing Then
                    TrySendMessage(Slack.BCHook, $"{bcIdentifier} Blocking Collection Alert", $"Items: {Count}  Threads: {ThreadCount}  Starting new thread... ({ComputerName()})", alertUsers:=Nothing)
                End If
            Else
                If Slack.BCHook IsNot Nothing Then
                    TrySendMessage(Slack.BCHook, $"{bcIdentifier} Blocking Collection Alert", $"Items: {Count}  Threads: {threads.Count} ({ComputerName()})", alertUsers:=Nothing)
                End If
            End If
        End If
    End Sub

    Public Sub WaitAll(bc As BlockingCollection(Of ITask), tasks As ConcurrentBag(Of Task), maxSecondsToWait As Integer)

        Dim StartTime = NowLambda()
        ' Polls every 10 ms until the queue is empty or the limit passes. DateDiff counts whole
        ' seconds.
        While bc.Count > 0 AndAlso DateDiff(DateInterval.Second, StartTime, NowLambda()) < maxSecondsToWait
            Thread.Sleep(10)
        End While

        ' Whatever time is left goes to waiting on the tasks already taken from the queue.
        Dim SecondsLeft = maxSecondsToWait - DateDiff(DateInterval.Second, StartTime, NowLambda())
        If SecondsLeft > 0 Then
            'Note: this will not catch if the bc or the tasks have more than the initial count
            Task.WaitAll(tasks.ToArray, NzInt(SecondsLeft * 1000, 0))
        End If

        ' Items still queued and unfinished tasks are added into a single warning, and nothing is
        ' thrown.
        Dim UncompletedTasks = tasks.Where(Function(t) t.IsCompleted = False).Count()
        If bc.Count > 0 OrElse UncompletedTasks > 0 Then
            Logger.Log($"Unable to complete [{bc.Count + UncompletedTasks}] task(s)", LogLevel.Warn)
        End If

    End Sub

End Module

Public Class xBlockingCollection

    ''' <summary>
    ''' Holds the consumer loops for this queue. They run until aborted, so CompleteAllTasks waits
    ''' on Tasks rather than on these.
    ''' </summary>
    Private Threads As New List(Of Task)
    Private Tasks As New ConcurrentBag(Of Task)
    Private BC As BlockingCollection(Of ITask)
    Private BCIdentifier As String

    Public Sub New(bcIdentifier As String)
        Try
            Logger.Log("Enter")
            BC = New BlockingCollection(Of ITask)
            Me.BCIdentifier = bcIdentifier
            Threads = New List(Of Task)
            StartTask(AddressOf Run, Threads)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    Public Sub Add(task As ITask)
        BC.Add(task)
        CheckCount(BC, AddressOf Run, Threads, BCIdentifier)
    End Sub

    Public Function Count() As Integer
        Return BC.Count
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub Run()

        While True

            Try

                Dim Task As ITask = Nothing
                ' The 10-second timeout lets the loop come back around while the queue stays
                ' empty.
                If BC.TryTake(Task, 10000) Then
                    Dim T = System.Threading.Tasks.Task.Run(AddressOf Task.DoTask)
                    ' The task is kept in Tasks while it runs so WaitAll can wait for work already
                    ' taken from the queue.
                    Tasks.Add(T)
                    Try
                        ' Waiting here means each consumer handles one item at a time, so parallel
                        ' work comes only from extra consumers. A fault from DoTask surfaces here
                        ' and is reported by the general handler below, and then the loop goes on.
                        T.Wait()
                    Finally
                        Dim Done As System.Threading.Tasks.Task = Nothing
                        ' Removes one task from the bag and puts it back if it is still running,
                        ' so finished tasks do not pile up. The bag is unordered, so the task
                        ' removed may not be T.
                        If Tasks.TryTake(Done) AndAlso Not Done.IsCompleted Then Tasks.Add(Done)
                    End Try
                End If

            Catch threadabortEx As ThreadAbortException
                Try
                    TrySendMessage(Slack.BCHook,
                                   $"{BCIdentifier} Blocking Collection Error",
                                   $"Exiting (ThreadAbortException): {threadabortEx.Message} ({ComputerName()})",
                                   alertUsers:=Nothing)
                    Exit While
                Catch

                End Try

            Catch ex As Exception
                ' Any other error is reported and the loop continues. A failure while sending the
                ' report is ignored.
                Try

                    TrySendMessage(Slack.BCHook,
                                   $"{BCIdentifier} Blocking Collection Error",
                                   $"{ex.Message} ({ComputerName()})",
                                   alertUsers:=Nothing)

                Catch ex1 As Exception

                End Try
            End Try


        End While
    End Sub

    Public Sub CompleteAllTasks(maxSecondsToWait As Integer)

        If BC Is Nothing Then
            Exit Sub
        End If

        WaitAll(BC, Tasks, maxSecondsToWait)

    End Sub

End Class
