Namespace Logging

  ''' <summary>
  ''' Member names, upper-cased, become the level text of LogEvent entries.
  ''' </summary>
  Public Enum LogEventType
    Information
    Warning
    [Error]
  End Enum

End Namespace
