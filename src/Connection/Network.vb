Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace Connection
''' <summary>
''' Follows another copy of the program that runs a Network.Server, over TCP.
''' </summary>
''' <remarks>
''' The server first sends one packet with its whole log and its last reading, then a packet with
''' each new reading; every packet is numbered one higher than the one before. A background thread
''' reads packet after packet: Connected comes with the first, a log that holds entries goes on as
''' StoreRecieved, a reading as DataRecieved, a gap in the numbers as PacketLost. While a log arrives, ProgressChanged tells how far it is. When the server goes away
''' or sends something that is no packet, Disconnected follows.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class Network : Inherits ConnectionBase

    ''' <summary>
    ''' The link to the server; Nothing once disconnected.
    ''' </summary>
    Private Client As TcpClient
    ''' <summary>
    ''' The "host:port" given to Connect.
    ''' </summary>
    Private Settings As String
    ''' <summary>
    ''' The model of the last reading received.
    ''' </summary>
    Private LastModel As String
    ''' <summary>
    ''' The packet being read: DataPacket's progress event is shared by every packet.
    ''' </summary>
    Private Current As Global.TelviZa.Network.Packet
    Private LastPercent As Integer

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    ''' <summary>
    ''' Connects to the server at Settings, "host:port", and starts reading from it.
    ''' </summary>
    Friend Overrides Sub Connect(ByVal Settings As String)
        Dim Elm As String() = Settings.Split(":"c)
        Dim Client As New TcpClient()
        Client.Connect(Elm(0), CInt(Elm(1)))
        Me.Settings = Settings
        Me.Client = Client
        StartWatchdog()
        Dim Reader As New Thread(AddressOf ReadPackets) With {.IsBackground = True, .Name = "Network client"}
        Reader.Start(Client)
    End Sub

    ''' <summary>
    ''' Closes the link; no Disconnected event follows.
    ''' </summary>
    Friend Overrides Sub Disconnect()
        StopWatchdog()
        Dim Client As TcpClient = Interlocked.Exchange(Of TcpClient)(Me.Client, Nothing)
        If Client IsNot Nothing Then Client.Close()
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return Me.Client IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The model of the server's device, once a reading has come; before that the server's
    ''' "host:port".
    ''' </summary>
    Friend Overrides ReadOnly Property DeviceName() As String
        Get
            If LastModel IsNot Nothing Then Return LastModel
            Return Settings
        End Get
    End Property

    ''' <summary>
    ''' Reads packets from the server until the link ends.
    ''' </summary>
    Private Sub ReadPackets(ByVal State As Object)
        Dim Client As TcpClient = DirectCast(State, TcpClient)
        Dim First As Boolean = True
        Dim NextNr As Integer
        AddHandler Global.TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_ProgressChanged
        Try
            Using Reader As New BinaryReader(New BufferedStream(Client.GetStream()))
                Do
                    Dim Packet As New Global.TelviZa.Network.Packet
                    Current = Packet : LastPercent = -1
                    Packet.Read(Reader)

                    If Not First AndAlso Packet.SequenceNr > NextNr Then OnPacketLost(Packet.SequenceNr - NextNr)
                    NextNr = Packet.SequenceNr + 1

                    If Packet.ContainsFrame Then LastModel = Packet.Frame.Model
                    If Packet.ContainsData AndAlso Packet.Data.Count > 0 Then
                        ' The log ends with the server's last reading already; handed on as well,
                        ' it would be logged twice. An empty log is not handed on at all: the main
                        ' form reads its last entry.
                        If First Then OnConnected()
                        OnStoreRecieved(Packet.Data)
                    ElseIf Packet.ContainsFrame Then
                        OnDataRecieved(Packet.Frame)
                    ElseIf First Then
                        OnConnected()
                    End If
                    First = False
                Loop
            End Using
        Catch ex As Exception
            ' The server closed the link, or what came is no packet. If Disconnect closed it, this
            ' is no news.
            If Interlocked.CompareExchange(Of TcpClient)(Me.Client, Nothing, Client) Is Client Then
                Client.Close()
                OnDisconnected()
            End If
        Finally
            RemoveHandler Global.TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_ProgressChanged
        End Try
    End Sub

    ''' <summary>
    ''' Hands on the progress of the packet being read, once per whole percent.
    ''' </summary>
    Private Sub DataPacket_ProgressChanged(ByVal sender As Object, ByVal e As Global.TelviZa.Network.ProgressEventArgs)
        If sender IsNot Current Then Return
        Dim Percent As Integer = CInt(e.Percent)
        If Percent = LastPercent Then Return
        LastPercent = Percent
        OnProgressChanged(e)
    End Sub

End Class
End Namespace
