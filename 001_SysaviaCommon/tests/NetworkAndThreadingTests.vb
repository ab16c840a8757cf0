''' <summary>
''' Exercises the network helpers against localhost and the reserved .invalid domain, which never
''' resolves, and the parallel-task types. Each test logs into a StringWriter, so assertions read
''' the log text. xUnit builds a new instance for each test, so logs from different tests never mix.
''' </summary>
Public Class NetworkAndThreadingTests

  Private ReadOnly _log As New StringWriter()
  Private ReadOnly _logger As New AdvancedLogger(_log)

  <Fact>
  Public Sub Ping_Double_AnswersForLocalhostAndLogsAnUnresolvableName()
    Dim rtt = -1, err As String = Nothing

    Assert.True(NetworkTools.Ping_Double("localhost", rtt, err, _logger))
    Assert.InRange(rtt, 0, 2500)

    rtt = -1
    Assert.False(NetworkTools.Ping_Double("no-such-host.invalid", rtt, err, _logger, True))
    ' A failed ping leaves rtt untouched and is logged as an exception entry.
    Assert.Equal(-1, rtt)
    Assert.Contains("[EXCEPTION]", _log.ToString())
  End Sub

  <Fact>
  Public Sub AllowAllCerts_SwapsTheSecurityProtocolAfterAFailedPing()
    ' SecurityProtocol is process-wide, so the value found here is restored in Finally to keep
    ' other tests unaffected.
    Dim before = ServicePointManager.SecurityProtocol, err As String = Nothing
    Try
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
      NetworkTools.AllowAllCerts("no-such-host.invalid", err, _logger)
      ' Each call that cannot reach the host toggles between Tls12 and Tls, so two calls return to
      ' the starting value.
      Assert.Equal(SecurityProtocolType.Tls, ServicePointManager.SecurityProtocol)
      NetworkTools.AllowAllCerts("no-such-host.invalid", err, _logger)
      Assert.Equal(SecurityProtocolType.Tls12, ServicePointManager.SecurityProtocol)
    Finally
      ServicePointManager.SecurityProtocol = before
    End Try
  End Sub

  <Fact>
  Public Sub AddressHelpers_ValidateParseAndResolve()
    Dim parts As Integer() = Nothing, mask As Integer

    Assert.True(NetworkTools.IsIpAddressValid("10.1.2.3", _logger))
    Assert.False(NetworkTools.IsIpAddressValid("10.1.2.300", _logger))
    ' An out-of-range octet is logged at error level; whitespace alone is also rejected.
    Assert.Contains("[ERROR]", _log.ToString())
    Assert.False(NetworkTools.IsIpAddressValid(" ", _logger))

    ' The first octet sits in the top byte: 10<<24 = 167772160, plus 65536, 512 and 3, gives
    ' 167838211.
    Dim text = NetworkTools.IP2String((10 << 24) Or (1 << 16) Or (2 << 8) Or 3, 24)
    Assert.Equal("10.1.2.3/24", text)
    NetworkTools.String2IP(text, parts, mask)
    Assert.Equal({10, 1, 2, 3}, parts)
    Assert.Equal(24, mask)
    NetworkTools.String2IP("192.168.0.1", parts, mask)
    Assert.Equal({192, 168, 0, 1}, parts)
    Assert.Equal(32, mask)

    Assert.True(IPAddress.IsLoopback(IPAddress.Parse(NetworkTools.GetIPbyDNS("localhost", _logger))))
    ' An unresolvable name gives Nothing rather than an exception.
    Assert.Null(NetworkTools.GetIPbyDNS("no-such-host.invalid", _logger))
  End Sub

  <Fact>
  Public Sub ParallelTaskContext_LogsToOneLoggerAndReportsTaggedProgress()
    Dim eventLog As New StringWriter(), progress As New List(Of Integer())
    Dim eventLogger As New ParallelTaskEventLogger(eventLog)
    AddHandler eventLogger.TaskProgressChanged, Sub(id, current, maximum) progress.Add({id, current, maximum})

    Using source As New CancellationTokenSource(), context As New ParallelTaskContext(eventLogger, _logger, source.Token)
      Dim state As Object = context
      Assert.Same(context, ParallelTaskContext.FromObject(state))
      Assert.Null(ParallelTaskContext.FromObject(Nothing))
      ' Nothing passes through, but any object that is not a context raises InvalidCastException.
      Assert.Throws(Of InvalidCastException)(Function() ParallelTaskContext.FromObject("x"))

      context.TaskID = 7
      context.LogEvent(LogEventType.Warning, "half way", 50)
      context.LogException(New TimeoutException("late"))
      context.ReportProgress(5, 10)
      Assert.Contains("[WARNING] half way | 50", eventLog.ToString())
      Assert.Contains("[EXCEPTION] System.TimeoutException: late", eventLog.ToString())
      ' With an event logger present, nothing reaches the plain logger.
      Assert.Equal("", _log.ToString())
      ' ReportProgress(5, 10) arrives as id, current, maximum, tagged with the TaskID 7 set
      ' earlier.
      Assert.Equal({New Integer() {7, 5, 10}}, progress)

      source.Cancel()
      Assert.True(context.IsCancellationRequested)
      context.Dispose()
      Assert.True(context.IsCancellationRequested)
    End Using

    ' Without an event logger, entries fall back to the plain logger and progress is dropped, so
    ' the list still holds one report.
    Dim plain As New ParallelTaskContext(Nothing, _logger, New CancellationTokenSource().Token)
    plain.LogEvent(LogEventType.Information, "started")
    plain.LogException(New TimeoutException("late"))
    plain.ReportProgress(1, 2)
    Assert.Contains("[INFORMATION] started", _log.ToString())
    Assert.Contains("[EXCEPTION] System.TimeoutException: late", _log.ToString())
    Assert.Single(progress)
    plain.Dispose()
    ' After Dispose the context hands out CancellationToken.None.
    Assert.Equal(CancellationToken.None, plain.CancellationToken)
  End Sub

  <Fact>
  Public Sub TaskExceptions_CarryTheirTaskIDAndMessage()
    Dim exceptions As ParallelTaskException() = {New TaskNotFoundException(1, "not found"), New TaskAlreadyStartedException(2, "started"),
                                                 New TaskNotCancellableException(3, "not cancellable"), New TaskStillRunningException(4, "running")}

    ' Each exception type keeps the task id and message given to its constructor.
    Assert.Equal({1, 2, 3, 4}, exceptions.Select(Function(e) e.TaskID))
    Assert.Equal({"not found", "started", "not cancellable", "running"}, exceptions.Select(Function(e) e.Message))
  End Sub

End Class
