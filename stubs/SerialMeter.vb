''' <summary>
''' STAND-IN: the TelviZa 4960 meter on a serial port. Here the port is one end of a pty pair made
''' by socat, whose other end is linked where Mono lists serial ports (README). It writes to the
''' port as a file: socat already made the pty raw, and a pty has no baud rate or lines to set.
''' </summary>
Public Module SerialMeter

    ''' <summary>
    ''' Opens PortName and starts sending the frames of Readings (see Meter).
    ''' </summary>
    Public Function Start(ByVal PortName As String, ByVal Readings As IEnumerable(Of String)) As Meter
        Dim Port As New IO.FileStream(PortName, IO.FileMode.Open, IO.FileAccess.Write)
        Return New Meter(Readings, Sub(F)
                                       Port.Write(F, 0, F.Length)
                                       Port.Flush()
                                   End Sub, Port)
    End Function

    Public Sub Run(ByVal PortName As String, ByVal Readings As String())
        Start(PortName, Readings).Serve()
    End Sub

End Module
