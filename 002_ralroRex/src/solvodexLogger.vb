' Writes timestamped, tab-separated log lines either to a size-archived NLog file through an
' asynchronous queue, or to the console on Lambda or GitHub Actions, and hands each finished line
' to an optional callback. Every Log overload and the exception helpers funnel into the shared
' LogToFile, which builds the line from level, thread id, caller name, optional username and
' masked message. Caller names come from walking stack frames and skipping async and iterator
' plumbing frames. TryCatch and BackgroundThread wrap a delegate in MethodContainer, which logs
' Enter_ and Exit_ around the call and catches failures; the background path reruns that wrapped
' call on a BackgroundWorker. The constructor must run first, since it installs the global NLog
' target that MyLogger writes to.
Option Compare Text

Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports NLog

#If Not NET35 Then
Imports System.Runtime.InteropServices
#End If

Public Class solvodexLogger
  ''' <summary>
  ''' Fetched only after the global configuration is installed, and used only on the branch of
  ''' LogToFile that is neither Lambda nor GitHub Actions.
  ''' </summary>
  Dim MyLogger As Logger
  ''' <summary>
  ''' Receives every formatted line on all three output branches, invoked synchronously on the
  ''' logging thread, so an exception it throws reaches the code that called Log.
  ''' </summary>
  Public AdditionalLogger As Action(Of LogLevel, String)

  ''' <summary>
  ''' Callbacks are stored before the session line is written so that AdditionalLogger already sees
  ''' it; GetUsername is not set here, so the session line carries no username column.
  ''' </summary>
  Public Sub New(fileName As String, Optional ByVal setAdditionalLogger As Action(Of LogLevel, String) = Nothing, Optional setExceptionHandler As ExceptionHandlerDelegate = Nothing, Optional setMsgBox As CustomMsgBoxDelegate = Nothing)
    xWeb.TryConfigureTls12()

    AdditionalLogger = setAdditionalLogger
    ExceptionHandler = setExceptionHandler
    CustomMsgBox = setMsgBox

    Dim myFileTarget As NLog.Targets.FileTarget = New NLog.Targets.FileTarget() With {.FileName = fileName}
    ' Only the message is written because LogToFile already builds the whole line, timestamp
    ' included.
    myFileTarget.Layout = "${message}"
    ' With MaxArchiveFiles at 100, archives are capped at 100 files of roughly 5,000,000 bytes
    ' each before the oldest are removed.
    myFileTarget.ArchiveAboveSize = 5000000 'Size In Bytes
    myFileTarget.MaxArchiveFiles = 100
    myFileTarget.ConcurrentWrites = True
    ' Combined with ConcurrentWrites, the file is opened per write rather than held, so several
    ' processes can append to the same file.
    myFileTarget.KeepFileOpen = False
    myFileTarget.Encoding = System.Text.Encoding.UTF8
    myFileTarget.LineEnding = NLog.Targets.LineEndingMode.CRLF

    Dim asyncWrapper As New NLog.Targets.Wrappers.AsyncTargetWrapper()
    asyncWrapper.WrappedTarget = myFileTarget
    ' Once 5000 lines are waiting in the queue, further lines are discarded rather than blocking
    ' the caller.
    asyncWrapper.QueueLimit = 5000
    asyncWrapper.OverflowAction = NLog.Targets.Wrappers.AsyncTargetWrapperOverflowAction.Discard

    ' This replaces NLog's global configuration, so creating another solvodexLogger redirects
    ' every logger in the process to the new file.
    NLog.Config.SimpleConfigurator.ConfigureForTargetLogging(asyncWrapper)
    MyLogger = LogManager.GetLogger(ApplicationProductName)

    ' Goes through LogToFile like any other line, so on Lambda or GitHub Actions it reaches the
    ' console instead of the file.
    LogToFile(Me, $"Session Begin | Version: {ApplicationVersion} | ralroRex Version: 2.40.2207.2824 | Release: stable | Computer Name: {ComputerName} | User Name: {Username} | .NET Framework: net48 | Platform: AnyCPU | OS Version: {Environment.OSVersion.VersionString} | Architecture: {ProcessArchitecture} | Commit: 60efcf72a95d5ddd37db364a89aa4ba27c81f4df", LogLevel.Info, MethodName)
  End Sub

  ''' <summary>
  ''' Builds the text in dictionary enumeration order, each entry as Key: Value placed after
  ''' whatever IIfNotNull returns for the text so far; an empty dictionary yields "".
  ''' </summary>
  Private Function MessageKVPsToString(messageDictionary As solvodexDictionary) As String
    Dim messageKVPs As String = ""
    For Each messageKVP As KeyValuePair(Of String, String) In messageDictionary
      messageKVPs = IIfNotNull("", messageKVPs, ", ") & messageKVP.Key & ": " & messageKVP.Value
    Next
    Return messageKVPs
  End Function

  <DebuggerStepThrough()>
  Public Sub Log(messageKvps As solvodexDictionary)
    ' Frame 0 is GetKnownMethodName and frame 1 is this Log, so index 1 makes the lookup start at
    ' frame 2, the method that called Log.
    Log(messageKvps, LogLevel.Info, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub Log(messageKVPs As solvodexDictionary, logLevel As LogLevel)
    Log(messageKVPs, logLevel, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub Log(messageKVPs As solvodexDictionary, logLevel As LogLevel, callingMethod As String)
    LogToFile(Me, MessageKVPsToString(messageKVPs), logLevel, callingMethod)
  End Sub

  ''' <summary>
  ''' Starts at frameIndex + 1 and moves outward one frame per pass until a name is not MoveNext,
  ''' Start or ExecutionContextCallback. In an async method the frames read MoveNext, Start, then
  ''' the real method Foo, so the result is "Foo:Start:MoveNext".
  ''' </summary>
  <DebuggerStepThrough()>
  Public Function GetKnownMethodName(frameIndex As Integer) As String
    Static excludedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
      "MoveNext",
      "Start",
      "ExecutionContextCallback"
      }

    Dim methodNames As New List(Of String)
    Dim methodName As String
    Do
      methodName = New StackFrame(frameIndex + 1 + methodNames.Count, fNeedFileInfo:=False).GetMethod().Name
      methodNames.Add(methodName)
    Loop Until methodName.NotIn(excludedNames)

    ' A single collected name means the first frame was already a real method, so no joining is
    ' needed.
    If methodNames.Count = 1 Then Return methodNames(0)
    ' Reversing puts the outermost, real method first in the joined name.
    methodNames.Reverse()
    Return methodNames.ToJoin(":")
  End Function

  <DebuggerStepThrough()>
  Public Sub LogBatchUpload(message As String)
    LogToFile(Me, message, LogLevel.Info, GetKnownMethodName(1))
  End Sub
  ''' <summary>
  ''' Marks the caller's entry: the same line as Log("Enter").
  ''' </summary>
  <DebuggerStepThrough()>
  Public Sub Log()
    If ComputerName.Contains("-BTCH-", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    LogToFile(Me, "Enter", LogLevel.Info, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub Log(message As String)
    ' On computers whose name contains "-BTCH-", this and the other short overloads log nothing.
    ' Log(message, level, caller), the dictionary overloads and LogBatchUpload still write.
    If ComputerName.Contains("-BTCH-", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    LogToFile(Me, message, LogLevel.Info, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub Log(message As String, logLevel As LogLevel)
    If ComputerName.Contains("-BTCH-", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    LogToFile(Me, message, logLevel, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub Log(message As String, logLevel As LogLevel, caller As String)
    LogToFile(Me, message, logLevel, caller)
  End Sub
  ''' <summary>
  ''' Logs for the named caller; an empty caller is the calling method.
  ''' </summary>
  <DebuggerStepThrough()>
  Public Sub Log(message As String, Optional caller As String = "")
    If ComputerName.Contains("-BTCH-", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    LogToFile(Me, message, LogLevel.Info, If(caller = "", GetKnownMethodName(1), caller))
  End Sub
  ''' <summary>
  ''' Logs the caller's Enter or Exit.
  ''' </summary>
  <DebuggerStepThrough()>
  Public Sub Log(logStep As LoggingLevel)
    If ComputerName.Contains("-BTCH-", StringComparison.OrdinalIgnoreCase) Then Exit Sub
    ' Writes the enum member's name as the message.
    LogToFile(Me, logStep.ToString, LogLevel.Info, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Public Sub LogCaller(message As String)
    ' Index 2 skips one more frame: if A calls B and B calls LogCaller, the line names A.
    LogToFile(Me, message, LogLevel.Info, GetKnownMethodName(2))
  End Sub

  <DebuggerStepThrough()>
  Public Sub LogIfNotNull(ByVal prefix As String, message As String, Optional suffix As String = "")
    ' Under VB string comparison a Nothing message also equals "", so neither prefix nor suffix is
    ' written for it; there is no computer-name check here.
    If message = "" Then Exit Sub
    LogToFile(Me, prefix & message & suffix, LogLevel.Info, GetKnownMethodName(1))
  End Sub
  <DebuggerStepThrough()>
  Private Shared Sub LogToFile(logger As solvodexLogger, message As String, logLevel As LogLevel, callingMethod As String)
    Dim currentUsername As String = ""
    If logger.GetUsername IsNot Nothing Then
      currentUsername = IIfNotNull("", logger.GetUsername.Invoke, vbTab & vbTab)
    End If

    Dim logMessage As String = ($"{logLevel.ToString.ToUpperInvariant}{vbTab}[{Threading.Thread.CurrentThread.ManagedThreadId}]{vbTab}{callingMethod}{vbTab}{vbTab}{currentUsername}{MaskSensitiveData(message, True)}").xReplace(vbCrLf, " ")
    ' The Lambda branch adds no timestamp; GitHub Actions stamps with NowLambda, and otherwise the
    ' local clock is used with four fractional-second digits, such as 2.1234 seconds. Only this
    ' last branch goes through NLog to the file.
    If IsLambdaInstance Then
      Console.WriteLine(logMessage)
    ElseIf IsGithubActions Then
      logMessage = $"{NowLambda.ToString("yyyy-MM-dd HH:mm:ss.ffff")}{vbTab}{logMessage}"
      Console.WriteLine(logMessage)
    Else
      logMessage = $"{Date.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff")}{vbTab}{logMessage}"
      logger.MyLogger.Log(ToNLogLevel(logLevel), logMessage)
    End If

    ' Gets the line exactly as built for the chosen branch, timestamp included except on Lambda.
    logger.AdditionalLogger?.Invoke(logLevel, logMessage)
  End Sub

  Delegate Function GetUsernameDelegate() As String
  ''' <summary>
  ''' Called for every line and again by LogException to pass a username to ExceptionHandler; when
  ''' it is Nothing the username column and that argument are empty.
  ''' </summary>
  Public GetUsername As GetUsernameDelegate
  ''' <summary>
  ''' Called only from LogException, for a non-null exception that is not one of the info types.
  ''' </summary>
  Public ExceptionHandler As ExceptionHandlerDelegate
  Public CustomMsgBox As CustomMsgBoxDelegate
  Public Delegate Sub ExceptionHandlerDelegate(ex As Exception, username As String)
  Public Delegate Sub CustomMsgBoxDelegate(message As String)
  Public Delegate Sub DatabaseLoggerDelegate(db As Object, logLevel As LogLevel, assembly As Assembly, methodName As String, stackTrace As String, additionalDetails As solvodexDictionary)

  Public Sub LogException_MsgBox(ex As Exception, Optional caller As String = "")
    ' The full exception goes to the log and handler, while the box shows only the message of
    ' NonAggregateInnerException.
    LogException("", ex, If(caller = "", GetKnownMethodName(1), caller))
    MsgBox(ex.NonAggregateInnerException.Message)
  End Sub
  Public Sub LogIgnoredException(ex As Exception)
    ' Logged at Error with only the message, never passed to ExceptionHandler, and not filtered by
    ' computer name because the three-argument overload has no check.
    Log($"{ex.Message} [Ignored]", LogLevel.Error, GetKnownMethodName(1))
  End Sub
  Public Sub LogIgnoredException(ex As Exception, message As String, Optional caller As String = "")
    Log($"{IIfNotNull("", message, ": ")}{ex.Message} [Ignored]", LogLevel.Error, If(caller = "", GetKnownMethodName(1), caller))
  End Sub
  Public Function LogException_LogOnly(ex As Exception, Optional caller As String = "") As Exception
    ' Source reads "LogOnly" while LogException and the handler run, then is set to "" before the
    ' same exception is returned.
    ex.Source = "LogOnly"
    LogException("", ex, If(caller = "", GetKnownMethodName(1), caller))
    ex.Source = ""
    Return ex
  End Function
  Public Function LogException(ex As Exception, Optional caller As String = "") As Exception
    ' The stack lookup happens here so it names this overload's caller; deferring it to the
    ' three-argument overload would name this method instead.
    Return LogException("", ex, If(caller = "", GetKnownMethodName(1), caller))
  End Function
  Public Function LogException(message As String, ex As Exception, Optional caller As String = "") As Exception
    If caller = "" Then caller = GetKnownMethodName(1)
    ' Info-type exceptions, matched by runtime type, are written as a plain Info line with no
    ' detail and no handler call. A null exception skips this branch and writes only the message
    ' entry, or an empty line when the message is also empty.
    If ex IsNot Nothing AndAlso ex.GetType.In(Exception_Info.CachedType, InfoException.CachedType) Then
      LogToFile(Me, ex.Message, LogLevel.Info, caller)
    Else
      Dim messageKVPs As New solvodexDictionary
      If message <> "" Then messageKVPs.Add("Error Message", message)
      If ex IsNot Nothing Then messageKVPs.Add("Exception Info", GetExceptionInfo(ex))
      ' Uses the dictionary overload with an explicit caller, so the line is written even on
      ' computers whose names contain "-BTCH-".
      Log(messageKVPs, LogLevel.Error, caller)
      If ex IsNot Nothing Then
        ExceptionHandler?.Invoke(ex, If(GetUsername IsNot Nothing, GetUsername.Invoke, ""))
      End If
    End If
    Return ex
  End Function

  Public Sub Shutdown()
    ' Flushes the asynchronous queue and closes targets; lines still queued at process exit may be
    ' lost without it.
    LogManager.Shutdown()
  End Sub

  Public Sub MsgBox(message As String)
    ' With no CustomMsgBox the text goes to the console and to Log(string), whose stack lookup
    ' names MsgBox as the caller and which is skipped on "-BTCH-" computers; with one set, nothing
    ' is logged.
    If CustomMsgBox Is Nothing Then
      Console.WriteLine(message)
      Log("MsgBox: " & message)
    Else
      CustomMsgBox.Invoke(message)
    End If
  End Sub

  ''' <summary>
  ''' Returns "" on success or the exception's message on failure; exceptions from the method do not
  ''' propagate.
  ''' </summary>
  Public Function TryCatch(method As Action, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Dim container As New MethodContainer(method)
    Return container.InvokeTryCatch(Me, showCustomMsgBoxOnError)
  End Function
  Public Function TryCatch(method As Action(Of Object), T As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Dim container As New MethodContainer(method, T)
    Return container.InvokeTryCatch(Me, showCustomMsgBoxOnError)
  End Function
  Public Function TryCatch(method As Action(Of Object, Object), T1 As Object, T2 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Dim container As New MethodContainer(method, T1, T2)
    Return container.InvokeTryCatch(Me, showCustomMsgBoxOnError)
  End Function
  Public Function TryCatch(method As Action(Of Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Dim container As New MethodContainer(method, T1, T2, T3)
    Return container.InvokeTryCatch(Me, showCustomMsgBoxOnError)
  End Function
  Public Function TryCatch(method As Action(Of Object, Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, T4 As Object, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Dim container As New MethodContainer(method, T1, T2, T3, T4)
    Return container.InvokeTryCatch(Me, showCustomMsgBoxOnError)
  End Function

  ''' <summary>
  ''' Returns right after the worker starts, so Enter_ and Exit_ are logged here around the start
  ''' and again on the worker thread around the actual run.
  ''' </summary>
  Public Sub BackgroundThread(method As Action, Optional WorkCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Dim container As New MethodContainer(method)
    container.InvokeBackgroundThread(Me, WorkCompletedHandler)
  End Sub
  Public Sub BackgroundThread(method As Action(Of Object), T As Object, Optional WorkCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Dim container As New MethodContainer(method, T)
    container.InvokeBackgroundThread(Me, WorkCompletedHandler)
  End Sub
  Public Sub BackgroundThread(method As Action(Of Object, Object), T1 As Object, T2 As Object, Optional WorkCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Dim container As New MethodContainer(method, T1, T2)
    container.InvokeBackgroundThread(Me, WorkCompletedHandler)
  End Sub
  Public Sub BackgroundThread(method As Action(Of Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, Optional WorkCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Dim container As New MethodContainer(method, T1, T2, T3)
    container.InvokeBackgroundThread(Me, WorkCompletedHandler)
  End Sub
  Public Sub BackgroundThread(method As Action(Of Object, Object, Object, Object), T1 As Object, T2 As Object, T3 As Object, T4 As Object, Optional WorkCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Dim container As New MethodContainer(method, T1, T2, T3, T4)
    container.InvokeBackgroundThread(Me, WorkCompletedHandler)
  End Sub

  Public Sub Wait()
    ' Polls up to 100 times with 10 ms sleeps, so it gives up after roughly one second and warns
    ' through modLogger.Logger rather than this instance.
    For attempt As Integer = 1 To 100
      If GlobalBC_Count() = 0 Then Exit Sub
      Threading.Thread.Sleep(10)
    Next
    modLogger.Logger.Log($"Unable to wait, current collection count: {GlobalBC_Count()}", LogLevel.Warn)
  End Sub
End Class

''' <summary>
''' Holds one delegate in one of five slots plus up to four arguments; the slots are checked in the
''' fixed order Method, MethodT1 to MethodT4, and the first one set wins.
''' </summary>
Public Class MethodContainer
  Public Method As Action
  Public MethodT1 As Action(Of Object)
  Public MethodT2 As Action(Of Object, Object)
  Public MethodT3 As Action(Of Object, Object, Object)
  Public MethodT4 As Action(Of Object, Object, Object, Object)
  Public T1 As Object
  Public T2 As Object
  Public T3 As Object
  Public T4 As Object

  ''' <summary>
  ''' Leaves every slot empty, so MethodInfo and both invoke methods throw "Method not found" unless
  ''' a slot is assigned first.
  ''' </summary>
  Public Sub New()
  End Sub
  Public Sub New(method As Action)
    Me.Method = method
  End Sub
  Public Sub New(method As Action(Of Object), setT As Object)
    Me.MethodT1 = method
    T1 = setT
  End Sub
  Public Sub New(method As Action(Of Object, Object), setT1 As Object, setT2 As Object)
    Me.MethodT2 = method
    T1 = setT1
    T2 = setT2
  End Sub
  Public Sub New(method As Action(Of Object, Object, Object), setT1 As Object, setT2 As Object, setT3 As Object)
    Me.MethodT3 = method
    T1 = setT1
    T2 = setT2
    T3 = setT3
  End Sub
  Public Sub New(method As Action(Of Object, Object, Object, Object), setT1 As Object, setT2 As Object, setT3 As Object, setT4 As Object)
    Me.MethodT4 = method
    T1 = setT1
    T2 = setT2
    T3 = setT3
    T4 = setT4
  End Sub

  ''' <summary>
  ''' Supplies the name used in the Enter_, Exit_ and error lines.
  ''' </summary>
  Public ReadOnly Property MethodInfo As MethodInfo
    Get
      If Method IsNot Nothing Then
        Return Method.Method
      ElseIf MethodT1 IsNot Nothing Then
        Return MethodT1.Method
      ElseIf MethodT2 IsNot Nothing Then
        Return MethodT2.Method
      ElseIf MethodT3 IsNot Nothing Then
        Return MethodT3.Method
      ElseIf MethodT4 IsNot Nothing Then
        Return MethodT4.Method
      End If
      Throw New Exception("Method not found")
    End Get
  End Property

  Public Function InvokeTryCatch(logger As solvodexLogger, Optional showCustomMsgBoxOnError As Boolean = False) As String
    Try
      ' Logged through Log(string), so the caller column reads InvokeTryCatch and the line is
      ' skipped on "-BTCH-" computers.
      logger.Log("Enter_" & MethodInfo.Name)
      If Method IsNot Nothing Then
        Method.Invoke
        Return ""
      ElseIf MethodT1 IsNot Nothing Then
        MethodT1.Invoke(T1)
        Return ""
      ElseIf MethodT2 IsNot Nothing Then
        MethodT2.Invoke(T1, T2)
        Return ""
      ElseIf MethodT3 IsNot Nothing Then
        MethodT3.Invoke(T1, T2, T3)
        Return ""
      ElseIf MethodT4 IsNot Nothing Then
        MethodT4.Invoke(T1, T2, T3, T4)
        Return ""
      End If
      Throw New Exception("Method not found")
    Catch ex As Exception
      ' Passing the wrapped method's name as caller makes the error line name it rather than
      ' InvokeTryCatch.
      logger.LogException(ex, MethodInfo.Name)
      If showCustomMsgBoxOnError Then logger.MsgBox(ex.Message)
      Return ex.Message
    Finally
      ' Runs after either Return as well, so Exit_ is logged on both success and failure.
      logger.Log("Exit_" & MethodInfo.Name)
    End Try
  End Function

  Public Sub InvokeBackgroundThread(logger As solvodexLogger, Optional WorkCompletedMethod As System.ComponentModel.RunWorkerCompletedEventHandler = Nothing)
    Try
      logger.Log("Enter_" & MethodInfo.Name)
      Dim bgw As New System.ComponentModel.BackgroundWorker
      AddHandler bgw.DoWork, AddressOf DoWork
      If WorkCompletedMethod IsNot Nothing Then
        AddHandler bgw.RunWorkerCompleted, WorkCompletedMethod
      End If
      ' The logger travels as the DoWork argument; the delegate and its arguments are read from
      ' this container by the instance handler DoWork.
      bgw.RunWorkerAsync(logger)

    Catch ex As Exception
      logger.LogException(ex, MethodInfo.Name)
    Finally
      logger.Log("Exit_" & MethodInfo.Name)
    End Try
  End Sub
  Private Sub DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
    ' Runs on the worker's thread with no message box; failures are caught here, so
    ' RunWorkerCompleted sees no error from the wrapped method.
    InvokeTryCatch(DirectCast(e.Argument, solvodexLogger), False)
  End Sub
End Class
