' Network helpers for ICMP reachability with one retry, IPv4 text conversion and host-name
' resolution. Ping_Double pings once. After a failure it resets the process-wide
' ServicePointManager certificate validation callback to Nothing through
' SetCipherSuiteAllowAllCerts and BypassCertificateCheck, then pings again. AllowAllCerts probes
' with Ping_Double and switches the process-wide SecurityProtocol if that fails. The pinging,
' validating and resolving methods log failures through the given AdvancedLogger and return False
' or Nothing instead of throwing.
Imports System.Net
Imports System.Text
Imports System.Net.NetworkInformation

Public Class NetworkTools

  ' Leaves the certificate check to the .NET default validation
  Public Shared Sub BypassCertificateCheck()
    ' The next line restores the platform's default certificate validation.
    ServicePointManager.ServerCertificateValidationCallback = Nothing
  End Sub

  ''' <summary>
  ''' Pointer size 8 means a 64-bit process, the only case in which the message is logged; the
  ''' callback is reset either way.
  ''' </summary>
  Private Shared Sub SetCipherSuiteAllowAllCerts(ByVal newCipher As Boolean, logger As Logging.AdvancedLogger)

    If (System.Runtime.InteropServices.Marshal.SizeOf(IntPtr.Zero) = 8) Then

      logger.LogInfo("Changing cipherSuite from 49200 to 53. Comment this function appropriately.")

    End If

    ServicePointManager.ServerCertificateValidationCallback = Nothing
  End Sub

  Public Shared Sub AllowAllCerts(ByVal url As String, ByRef err As String, logger As Logging.AdvancedLogger)

    Try

      Dim result = False
      Const firstAttemptProtocol = SecurityProtocolType.Tls12
      Const secondAttemptProtocol = SecurityProtocolType.Tls
      ' Swaps SecurityProtocol between the two protocols: the first becomes the second, and any
      ' other value becomes the first.
      Dim newProtocol = If(ServicePointManager.SecurityProtocol = firstAttemptProtocol, secondAttemptProtocol, firstAttemptProtocol)

      BypassCertificateCheck()

      Try

        ' The round-trip time is discarded here; True selects the mode in which Ping logs an
        ' unreachable host with LogError instead of LogInfo.
        result = NetworkTools.Ping_Double(url, Nothing, err, logger, True)

      Catch ex2 As Exception

        logger.LogException(ex2, True)

      End Try

      ' A failed or throwing probe changes SecurityProtocol for every later ServicePointManager
      ' connection in the process, not only for url; a successful probe leaves it alone.
      If (result = False) Then
        SetCipherSuiteAllowAllCerts(True, logger)
        ServicePointManager.SecurityProtocol = newProtocol
      End If

    Catch ex As Exception

      logger.LogException(ex, True)

      Return
    End Try
  End Sub

  Private Shared Function Ping(ByVal IPorHostname As String, ByRef delay_rtt As Integer,
                               logger As Logging.AdvancedLogger, Optional timeout As Integer = 2500) As Boolean
    Return Ping(IPorHostname, delay_rtt, logger, False, timeout)
  End Function

  Private Shared Function Ping(ByVal IPorHostname As String, ByRef delay_rtt As Integer,
                               logger As Logging.AdvancedLogger, ByVal errorSilentMode As Boolean,
                               Optional timeout As Integer = 2500) As Boolean
  Try
  Dim result As Boolean = False
  Using PingClass As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping()
    Const PingData As String = "0123456789ABCDEF"
    Dim PingBuffer() As Byte = Encoding.[Default].GetBytes(PingData)
    ' Send throws PingException for a name it can't resolve; the outer Catch logs it and returns
    ' False.
    Dim PingReply As PingReply = PingClass.Send(IPorHostname, timeout, PingBuffer)

  If (PingReply.Status = IPStatus.Success) Then
      result = True
      ' RoundtripTime is in milliseconds; delay_rtt is written only on success, so a failed ping
      ' leaves the caller's value unchanged.
      delay_rtt = CInt(PingReply.RoundtripTime)
    Else
      If (errorSilentMode) Then
      logger.LogError(("Connection unreachable. Check your network settings and the integrity of the following string: " + IPorHostname), True)
      Else
      logger.LogInfo(("Connection unreachable while retrieving host versions. Check your network settings and the integrity of the following string: " + IPorHostname))
      End If
    End If
  End Using

  Return result
  Catch ex As Exception
  logger.LogException(ex, True)

  Return False
  End Try
  End Function

  Public Shared Function Ping_Double(ByVal IPorHostname As String, ByRef delay_rtt As Integer,
                                     ByRef err As String, logger As Logging.AdvancedLogger,
                                     Optional timeout As Integer = 2500) As Boolean
    Return Ping_Double(IPorHostname, delay_rtt, err, logger, False, timeout)
  End Function

  Public Shared Function Ping_Double(ByVal IPorHostname As String, ByRef delay_rtt As Integer,
                                     ByRef err As String, logger As Logging.AdvancedLogger,
                                     ByVal errorSilentMode As Boolean, Optional timeout As Integer = 2500) As Boolean
  Try
  Dim result As Boolean = False
  Dim tempDelay As Integer = 0

    If (errorSilentMode) Then
      result = Ping(IPorHostname, tempDelay, logger, True)
    Else
      result = Ping(IPorHostname, tempDelay, logger)
    End If


    If (result) Then

      delay_rtt = tempDelay

      Return result
    End If

    ' For the second attempt, the same Ping call is repeated after the certificate validation
    ' callback is reset, so a host that missed one echo gets another chance.
    SetCipherSuiteAllowAllCerts(True, logger)
    BypassCertificateCheck()

    If (errorSilentMode) Then
      result = Ping(IPorHostname, tempDelay, logger, True)
    Else
      result = Ping(IPorHostname, tempDelay, logger)
    End If


    If (result) Then
      delay_rtt = tempDelay
    End If

    Return result
  Catch ex As Exception
  ' err is set only here, for an exception raised outside Ping's own handler; a ping that simply
  ' gets no answer leaves err unchanged.
  err = ex.Message

  logger.LogException(ex, True)

  Return False
  End Try
  End Function

  ''' <summary>
  ''' Null, empty or whitespace input returns False without logging; IPAddress.TryParse accepts IPv6
  ''' as well as IPv4, and short forms such as "10.1".
  ''' </summary>
  Public Shared Function IsIpAddressValid(ByVal Address As String, logger As Logging.AdvancedLogger) As Boolean
  Try
  Dim ParsedAddress As IPAddress

    If Not String.IsNullOrWhiteSpace(Address) Then

      If IPAddress.TryParse(Address, ParsedAddress) Then
        logger.LogDebug("SUCCESS: The supplied IP Address '" + Address + "' is correct!")

        Return True
      Else
        logger.LogError("ERROR: The supplied IP Address '" + Address + "' seems not to be correct!!")
      End If
    End If

  Return False
  Catch ex As Exception
  logger.LogException(ex, True)

  Return False
  End Try
  End Function

  Public Shared Function IP2String(ByVal ip As Integer, ByVal mask As Integer) As String
  Return CStr((ip >> 24) And 255) + "." +
  CStr((ip >> 16) And 255) + "." +
  CStr((ip >> 8) And 255) + "." +
  CStr(ip And 255) + "/" +
  CStr(mask)
  End Function

  Public Shared Sub String2IP(ByVal s As String, ByRef parts As Integer(), ByRef mask As Integer)
  parts = {255, 255, 255, 255}
  mask = 32
  ' "a.b.c.d/m" is the form IP2String writes; without "/m" the mask stays 32.
  Dim ipAndMask = s.Split("/"c)
  ' Neither the number of pieces nor their 0 to 255 range is checked, so "10.1" yields a
  ' two-element array.
  parts = ipAndMask(0).Split("."c).Select(Function(p) CInt(p)).ToArray()
  If ipAndMask.Length > 1 Then mask = CInt(ipAndMask(1))
  End Sub

  Public Shared Function GetIPbyDNS(ByVal hostname As String, logger As Logging.AdvancedLogger) As String
  Try
  Try
  logger.LogDebug("Trying to resolve the host address from the specified host name...")

  Dim hostEntry = System.Net.Dns.GetHostEntry(hostname)
  ' When there are exactly two addresses, the debug message shows the second and then the first.
  ' The returned value is always the first, IPv4 or IPv6, in the order the resolver gave them.
  Dim mess = "Successfully resolved the address of '" +
  hostname + "'" +
  "...: " +
  If(hostEntry.AddressList.Count = 2,
  hostEntry.AddressList(1).ToString + " -> redirected to ->: ",
  "") +
  hostEntry.AddressList(0).ToString

  logger.LogDebug(mess)

  Return hostEntry.AddressList(0).ToString()
  Catch ex1 As Exception
  logger.LogWarning("Failed to compose an address with the domain extension. Trying to resolve the host name...")

  ' The fallback resolves the host name's addresses directly: an IP address needs no lookup, and a
  ' name that doesn't resolve throws to the handler below.
  Return System.Net.Dns.GetHostAddresses(hostname)(0).ToString()
  End Try
  Catch ex As Exception
  logger.LogException(ex, True)

  Return Nothing
  End Try
  End Function

End Class
