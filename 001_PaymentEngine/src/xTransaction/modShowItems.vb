' Runs "show items" work on a single background loop that passes the stored request to its device
' request. The first read of ShowItems_BC creates the queue and starts the loop. Each queued
' string only wakes the loop, and the data always comes from ShowItems_Request.
' ShowItems_InProgress tells callers whether work is running or waiting. GetLineItems turns
' numbered request fields into line items. Option Compare Text makes string "=" comparisons here
' case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports ralroRex
Imports PaymentEngine.xTransaction

Namespace PaymentEngine.xTransaction
Module modShowItems

    ''' <summary>
    ''' The loop reads only the "request" key, so whatever request was stored last is the one shown.
    ''' </summary>
    Friend ShowItems_Request As New ConcurrentDictionary(Of String, Request)
    Friend ReadOnly Property ShowItems_BC As BlockingCollection(Of String)
        Get
            Try
                ' The lock makes sure that concurrent first reads create only one queue and start
                ' only one loop task.
                SyncLock MyShowItems_Lock
                    If MyShowItems_BC Is Nothing Then
                        MyShowItems_BC = New BlockingCollection(Of String)
                        Logger.Log("StartTask", NameOf(ShowItems_BC))
                        ralroRex.StartTask(AddressOf ShowItems_Loop, Nothing)
                    End If
                End SyncLock
                Return MyShowItems_BC
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property
    Friend MyShowItems_BC As BlockingCollection(Of String)
    Private ReadOnly MyShowItems_Lock As New Object
    Private MyShowItems_InProgress As Boolean
    Private Sub ShowItems_Loop()
        Dim Func As String = NameOf(ShowItems_Loop)
        Try
            Logger.Log("Enter", Func)
            Do
                Try
                    MyShowItems_InProgress = False
                    Dim CurTask As String = Nothing
                    ' Waits up to 10 seconds for an item. On timeout the loop repeats and resets
                    ' the busy flag. The loop has no normal exit.
                    If MyShowItems_BC?.TryTake(CurTask, 10000) Then
                        MyShowItems_InProgress = True
                        Logger.Log("Start", Func)
                        Dim curReq As Request = Nothing
                        If Not ShowItems_Request.TryGetValue("request", curReq) Then
                            Throw New Exception("Unable to retreive items to show.")
                        End If
                        ' Creates the device request the first time it is needed, using the
                        ' request's own settings.
                        If curReq.MyDeviceRequest Is Nothing Then curReq.MyDeviceRequest = New BaseRequest(curReq.Settings, False)

                        curReq.MyDeviceRequest.ShowItems(request:=curReq)
                        Logger.Log("Stop", Func)
                    End If
                Catch ex As Exception
                    ' Errors for one item are logged and swallowed so the loop keeps serving later
                    ' items.
                    Logger.LogException_LogOnly(ex, Func)
                End Try
            Loop
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, Func)
        Finally
            Logger.Log("Exit", Func)
        End Try
    End Sub
    Friend ReadOnly Property ShowItems_InProgress As Boolean
        Get
            ' When idle, still reports busy while items are queued. If the queue does not exist
            ' yet, Count<>0 is Nothing, and NzBool receives False as its fallback.
            If Not MyShowItems_InProgress Then Return NzBool(MyShowItems_BC?.Count <> 0, False)
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Reads x1qty, x2qty and so on up to x999, and stops at the first empty quantity. For example,
    ''' if x1qty and x2qty are set but x3qty is empty, two items are returned. A missing quantity or
    ''' unit price is turned into 0 by NzDec.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Function GetLineItems(request As Request) As List(Of LineItem)
        Dim LineItems As New List(Of LineItem)
        For i As Integer = 1 To 999
            If request.TryGetValue($"x{i}qty") = "" Then Return LineItems
            Dim curLine As New LineItem With {
                    .Description = request.TryGetValue($"x{i}description"),
                    .UPC = request.TryGetValue($"x{i}upc"),
                    .Quantity = NzDec(request.TryGetValue($"x{i}qty"), 0D),
                    .Unit = Nz(request.TryGetValue($"x{i}unit"), ""),
                    .UnitPrice = NzDec(request.TryGetValue($"x{i}unitprice"), 0D)
                }
            LineItems.Add(curLine)
        Next
        Return LineItems
    End Function
End Module
End Namespace
