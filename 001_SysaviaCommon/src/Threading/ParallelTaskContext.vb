' Bundles a parallel task's cancellation token, task ID and two loggers into one object.
' FromObject recovers it from an Object reference with DirectCast, which throws
' InvalidCastException for any other type. Event and exception logging go to the
' ParallelTaskEventLogger when one was given and otherwise to the AdvancedLogger, while progress
' reports reach only the event logger. The file also defines ParallelTaskException, which carries
' a task ID, and four subclasses that only pass their arguments through.
Imports System.Threading
Imports Sysavia.Common.Logging

Namespace Threading

  Public Class ParallelTaskContext
    Implements IDisposable

    Private _eventLogger As ParallelTaskEventLogger
    Private _logger As AdvancedLogger
    Private _cancellationToken As CancellationToken
    ''' <summary>
    ''' The constructor doesn't set the ID; it stays 0 until TaskID is assigned, and ReportProgress
    ''' sends whatever value it holds at that point.
    ''' </summary>
    Private _TaskID As Integer

    Public Shared Function FromObject(ByVal obj As Object) As ParallelTaskContext

      Return DirectCast(obj, ParallelTaskContext)

    End Function

    Public Sub New(ByVal evtLogger As ParallelTaskEventLogger, ByVal logger As AdvancedLogger,
                   ByVal token As CancellationToken)

      _logger = logger
      _eventLogger = evtLogger
      _cancellationToken = token

    End Sub

    Public Property TaskID As Integer

      Get
        Return _TaskID
      End Get
      Set(ByVal value As Integer)
        _TaskID = value
      End Set

    End Property

    Public ReadOnly Property CancellationToken As CancellationToken

      Get
        Return _cancellationToken
      End Get

    End Property

    Public ReadOnly Property IsCancellationRequested As Boolean

      Get
        Return _cancellationToken.IsCancellationRequested
      End Get

    End Property

    Public ReadOnly Property AdvancedLogger As AdvancedLogger

      Get
        Return _logger
      End Get

    End Property

    Public ReadOnly Property EventLogger As ParallelTaskEventLogger

      Get
        Return _eventLogger
      End Get

    End Property

    Public Sub LogEvent(ByVal evtType As LogEventType, ByVal msg As String, Optional data As Object = Nothing)

      ' One lambda serves both branches, so the chosen logger receives exactly the same LogEvent
      ' call.
      Dim writeEvent = Sub(l As AdvancedLogger) l.LogEvent(evtType, msg, data)

      If _eventLogger IsNot Nothing Then
        writeEvent(_eventLogger)
      Else
        writeEvent(_logger)
      End If

    End Sub

    Public Sub LogException(ByVal ex As System.Exception)

      Dim writeException = Sub(l As AdvancedLogger) l.LogException(ex, True)

      If _eventLogger IsNot Nothing Then
        writeException(_eventLogger)
      Else
        writeException(_logger)
      End If

    End Sub

    Public Sub ReportProgress(ByVal current As Integer, ByVal maximum As Integer)

      ' Without an event logger the progress report is dropped; unlike LogEvent and LogException
      ' there is no fallback to _logger.
      If _eventLogger IsNot Nothing Then
        _eventLogger.ReportTaskProgress(current, maximum, _TaskID)
      End If

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      ' A cancelled context keeps its token, so IsCancellationRequested stays True. Otherwise the
      ' token is swapped for CancellationToken.None, which can never be cancelled. Neither logger
      ' is disposed here.
      If _cancellationToken.IsCancellationRequested Then Return

      _cancellationToken = System.Threading.CancellationToken.None

    End Sub
  End Class

  Public Class ParallelTaskException
    Inherits Exception

    Private _taskID As Integer

    Public Sub New(ByVal taskID As Integer, ByVal message As String)

      MyBase.New(message)
      _taskID = taskID

    End Sub

    Public ReadOnly Property TaskID As Integer

      Get
        Return _taskID
      End Get

    End Property

  End Class

  Public Class TaskNotFoundException
    Inherits ParallelTaskException

    Public Sub New(ByVal taskID As Integer, ByVal message As String)
      MyBase.New(taskID, message)
    End Sub

  End Class

  Public Class TaskAlreadyStartedException
    Inherits ParallelTaskException

    Public Sub New(ByVal taskID As Integer, ByVal message As String)
      MyBase.New(taskID, message)
    End Sub

  End Class

  Public Class TaskNotCancellableException
    Inherits ParallelTaskException

    Public Sub New(ByVal taskID As Integer, ByVal message As String)
      MyBase.New(taskID, message)
    End Sub

  End Class

  Public Class TaskStillRunningException
    Inherits ParallelTaskException

    Public Sub New(ByVal taskID As Integer, ByVal message As String)
      MyBase.New(taskID, message)
    End Sub

  End Class

End Namespace
