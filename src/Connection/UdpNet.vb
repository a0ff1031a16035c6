Imports System.Net
Imports System.Net.Sockets

Namespace Connection
''' <summary>
''' A device on the LAN, over UDP. Connect takes "UDP://address:port", sends the device one
''' datagram so it knows where to send, and then takes each datagram that comes back as a frame.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class UdpNet : Inherits ConnectionBase

    Private Client As UdpClient
    Private FrameType As Type

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    Friend Overrides Sub Connect(ByVal Settings As String)
        Dim Address As String = Settings.Substring(Settings.IndexOf("://", StringComparison.Ordinal) + 3)
        Dim Host As String = Address.Substring(0, Address.LastIndexOf(":"c))
        Dim Port As Integer = CInt(Address.Substring(Host.Length + 1))
        Dim Client As New UdpClient()
        Client.Connect(Host, Port)
        Client.Send(New Byte() {0}, 1)
        Me.Client = Client
        FrameType = App.Device.GetType
        StartWatchdog()
        Dim Reader As New Threading.Thread(AddressOf ReadFrames) With {.IsBackground = True, .Name = "UDP"}
        Reader.Start(Client)
    End Sub

    ''' <summary>
    ''' Closes the socket; no Disconnected event follows.
    ''' </summary>
    Friend Overrides Sub Disconnect()
        StopWatchdog()
        Dim Client As UdpClient = Threading.Interlocked.Exchange(Me.Client, Nothing)
        If Client IsNot Nothing Then Client.Close()
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return Me.Client IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Takes datagrams until Disconnect closes the socket. UDP has no link: a device that is not
    ''' there (the socket reports it refused) is silence, left to the watchdog.
    ''' </summary>
    Private Sub ReadFrames(ByVal State As Object)
        Dim Client As UdpClient = DirectCast(State, UdpClient)
        Dim From As IPEndPoint = Nothing
        Do While Me.Client Is Client
            Dim Datagram As Byte()
            Try
                Datagram = Client.Receive(From)
            Catch ex As SocketException
                Continue Do
            Catch ex As ObjectDisposedException
                Return
            End Try
            Dim Data As Devices.Device = CreateFrame(FrameType, Datagram)
            If Data IsNot Nothing Then OnDataRecieved(Data)
        Loop
    End Sub

End Class
End Namespace
