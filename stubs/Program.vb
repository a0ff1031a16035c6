''' <summary>
''' Stand-ins for what this machine lacks: the TelviZa 4960 on a serial port or on UDP, and the
''' report server. Not the real things: each plays just enough of its part for the program to run.
''' Usage:
'''   mono TelviZa.Stubs.exe serial PORT [VALUE UNIT …]   the meter on a serial port
'''   mono TelviZa.Stubs.exe udp PORT [VALUE UNIT …]      the meter on UDP 127.0.0.1:PORT
'''   mono TelviZa.Stubs.exe report PORT                  the report server as an HTTP proxy on 127.0.0.1:PORT
''' </summary>
Public Module Program

    Public Function Main(ByVal Args As String()) As Integer
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: serial PORT [VALUE UNIT ...] | udp PORT [VALUE UNIT ...] | report PORT")
            Return 2
        End If
        Dim Rest As String() = Args.Skip(2).ToArray()
        Select Case Args(0).ToLowerInvariant
            Case "serial" : SerialMeter.Run(Args(1), Rest)
            Case "udp" : UdpMeter.Run(CInt(Args(1)), Rest)
            Case "report" : ReportServer.Run(CInt(Args(1)))
            Case Else
                Console.Error.WriteLine("unknown stand-in: " & Args(0))
                Return 2
        End Select
        Return 0
    End Function

End Module
