''' <summary>
''' A unit of work queued on an xBlockingCollection; a consumer runs DoTask on a pool task.
''' </summary>
Public Interface ITask
    Sub DoTask()
End Interface
