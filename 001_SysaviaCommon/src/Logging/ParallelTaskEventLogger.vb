Imports System.IO

Namespace Logging

  ''' <summary>
  ''' A logger for parallel tasks that also raises their progress for the program that shows it.
  ''' </summary>
  Public Class ParallelTaskEventLogger
    Inherits AdvancedLogger

    Public Event TaskProgressChanged(ByVal taskID As Integer, ByVal current As Integer, ByVal maximum As Integer)

    Public Sub New(ByVal writer As TextWriter)

      MyBase.New(writer)

    End Sub

    Public Sub ReportTaskProgress(ByVal current As Integer, ByVal maximum As Integer, ByVal taskID As Integer)

      RaiseEvent TaskProgressChanged(taskID, current, maximum)

    End Sub

  End Class

End Namespace
