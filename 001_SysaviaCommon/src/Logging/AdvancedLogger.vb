Imports System.IO

Namespace Logging

  ''' <summary>
  ''' Writes each entry as one line, with its level, to the TextWriter it was made with. A
  ''' non-silent error or exception is also written to standard error.
  ''' </summary>
  Public Class AdvancedLogger

    ''' <summary>
    ''' Every entry goes through this writer, which also serves as the lock, so lines from several
    ''' threads never interleave.
    ''' </summary>
    Private _writer As TextWriter

    Public Sub New(ByVal writer As TextWriter)

      _writer = writer

    End Sub

    Public Sub LogDebug(ByVal message As String)
      WriteEntry("DEBUG", message, True)
    End Sub

    Public Sub LogInfo(ByVal message As String)
      WriteEntry("INFO", message, True)
    End Sub

    Public Sub LogWarning(ByVal message As String)
      WriteEntry("WARNING", message, True)
    End Sub

    Public Sub LogError(ByVal message As String, Optional silent As Boolean = False)
      WriteEntry("ERROR", message, silent)
    End Sub

    Public Sub LogException(ByVal ex As Exception, Optional silent As Boolean = False)
      WriteEntry("EXCEPTION", ex.GetType().FullName + ": " + ex.Message, silent)
    End Sub

    Public Sub LogEvent(ByVal evtType As LogEventType, ByVal message As String, Optional data As Object = Nothing)
      ' The event type's name, upper-cased, becomes the level, so Warning gives [WARNING]; data,
      ' when given, follows after " | ". Event entries never go to standard error.
      WriteEntry(evtType.ToString().ToUpperInvariant(), If(data Is Nothing, message, message + " | " + data.ToString()), True)
    End Sub

    Private Sub WriteEntry(ByVal level As String, ByVal message As String, ByVal silent As Boolean)

      ' Local time to the second, then the level in brackets and the message, such as "[ERROR]
      ' disk full".
      Dim line = String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}", DateTime.Now, level, message)

      SyncLock _writer
        _writer.WriteLine(line)
        ' Flushing each entry keeps the output current even if the process stops before the writer
        ' is closed.
        _writer.Flush()
      End SyncLock

      If Not silent Then Console.Error.WriteLine(line)

    End Sub

  End Class

End Namespace
