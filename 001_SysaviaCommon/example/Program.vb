Module Program

  ' Usage: SysaviaCommon.Example.exe [host] [a.b.c.d/m]
  Sub Main(ByVal args As String())

    Dim logger As New AdvancedLogger(Console.Out)
    Dim host = If(args.Length > 0, args(0), "localhost")
    Dim parts As Integer() = Nothing, mask As Integer, rtt As Integer, err As String = Nothing

    Console.WriteLine(SQLQueryText.Compose(<sql>
SELECT name, pkid
  FROM device
 WHERE name LIKE 'SEP%'
</sql>, MultilineTextOptions.TrimLines))

    Console.WriteLine("Unique path: " + FileFuncs.ToUniqueFilePath(Reflection.Assembly.GetExecutingAssembly().Location))

    If NetworkTools.Ping_Double(host, rtt, err, logger) Then
      Console.WriteLine("Ping " + host + ": " + rtt.ToString() + " ms")
    Else
      Console.WriteLine("Ping " + host + " failed")
    End If

    ' parts and mask are filled through ByRef arguments; a text without /m comes back with mask
    ' 32.
    NetworkTools.String2IP(If(args.Length > 1, args(1), "192.168.10.1/24"), parts, mask)
    Console.WriteLine("Address parts: " + String.Join(".", parts) + ", mask " + mask.ToString())

  End Sub

End Module
