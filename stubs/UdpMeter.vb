Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' STAND-IN: the TelviZa 4960 meter on the LAN. It listens on 127.0.0.1:PORT; once a datagram has
''' come, it sends its frames, one a datagram, to where the last one came from.
''' </summary>
Public Module UdpMeter

    ''' <summary>
    ''' Listens on 127.0.0.1:Port and starts playing Readings (see Meter).
    ''' </summary>
    Public Function Start(ByVal Port As Integer, ByVal Readings As IEnumerable(Of String)) As Meter
        Dim Socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, Port))
        Dim Peer As IPEndPoint = Nothing
        Dim Listen As New Threading.Thread(Sub()
                                                Do
                                                    Try
                                                        Dim From As IPEndPoint = Nothing
                                                        Socket.Receive(From)
                                                        Peer = From
                                                    Catch ex As SocketException
                                                        ' The peer went away (ICMP); closed when Client is gone.
                                                        If Socket.Client Is Nothing Then Return
                                                    Catch ex As ObjectDisposedException
                                                        Return
                                                    End Try
                                                Loop
                                            End Sub) With {.IsBackground = True}
        Listen.Start()
        Return New Meter(Readings, Sub(F)
                                       If Peer IsNot Nothing Then Socket.Send(F, F.Length, Peer)
                                   End Sub, Socket)
    End Function

    Public Sub Run(ByVal Port As Integer, ByVal Readings As String())
        Start(Port, Readings).Serve()
    End Sub

End Module
