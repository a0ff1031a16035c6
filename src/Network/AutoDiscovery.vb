Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Network
''' <summary>
''' Finds copies of the program on the network over UDP: PerformSearch sends a request, every
''' copy listening on the port answers it.
''' </summary>
''' <remarks>
''' Only an instance with a RequestReceived handler listens on the port; it starts when the first
''' handler is attached (WithEvents attaches after construction). The port is shared, so a second
''' serving copy on the machine can still start; a search to 127.0.0.1 reaches only one of them, a
''' broadcast all. A search is sent from a socket of the searching instance's own: to 127.0.0.1 (a
''' copy on this machine, even where broadcasts can't go) and to the broadcast address; the answers
''' come back to that socket. An answer that arrives again by the other way is raised only once per
''' search. Both events are raised on a background thread.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class AutoDiscovery
    Implements IDisposable

    Private ReadOnly Port As Integer
    ''' <summary>
    ''' Receives requests on Port; Nothing while no one handles them.
    ''' </summary>
    Private Listener As UdpClient
    ''' <summary>
    ''' Sends requests and receives the answers; made by the first search.
    ''' </summary>
    Private Searcher As UdpClient
    Private Disposed As Boolean
    Private RequestHandlers As EventHandler(Of RequestEventArgs)
    ''' <summary>
    ''' The answers of the current search, as hex text, to drop the same answer coming twice.
    ''' </summary>
    Private ReadOnly Answers As New HashSet(Of String)

    ''' <summary>
    ''' A search arrived; set e.Response to answer it. Attaching the first handler starts listening.
    ''' </summary>
    Friend Custom Event RequestReceived As EventHandler(Of RequestEventArgs)
        AddHandler(ByVal value As EventHandler(Of RequestEventArgs))
            SyncLock Answers
                RequestHandlers = DirectCast([Delegate].Combine(RequestHandlers, value), EventHandler(Of RequestEventArgs))
                If Listener Is Nothing Then
                    Listener = New UdpClient()
                    Listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    Listener.Client.Bind(New IPEndPoint(IPAddress.Any, Port))
                    Receive(Listener, AddressOf Listener_Received)
                End If
            End SyncLock
        End AddHandler
        RemoveHandler(ByVal value As EventHandler(Of RequestEventArgs))
            SyncLock Answers
                RequestHandlers = DirectCast([Delegate].Remove(RequestHandlers, value), EventHandler(Of RequestEventArgs))
            End SyncLock
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RequestEventArgs)
            Dim Handlers As EventHandler(Of RequestEventArgs) = RequestHandlers
            If Handlers IsNot Nothing Then Handlers(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' An answer to PerformSearch arrived.
    ''' </summary>
    Friend Event ResponseReceived As EventHandler(Of ResponseEventArgs)

    ''' <param name="Port">The UDP port on which copies listen for searches.</param>
    Friend Sub New(ByVal Port As Integer)
        Me.Port = Port
    End Sub

    ''' <summary>
    ''' Sends Request to every copy that listens; their answers raise ResponseReceived.
    ''' </summary>
    Friend Sub PerformSearch(ByVal Request As Byte())
        SyncLock Answers
            If Searcher Is Nothing Then
                Searcher = New UdpClient(New IPEndPoint(IPAddress.Any, 0)) With {.EnableBroadcast = True}
                Receive(Searcher, AddressOf Searcher_Received)
            End If
            Answers.Clear()
        End SyncLock
        For Each Target As IPAddress In New IPAddress() {IPAddress.Loopback, IPAddress.Broadcast}
            Try
                Searcher.Send(Request, Request.Length, New IPEndPoint(Target, Port))
            Catch ex As SocketException
                ' No route to this address (a broadcast with only a loopback interface): the
                ' other one still goes.
            End Try
        Next Target
    End Sub

    ''' <summary>
    ''' Stops listening and searching.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Answers
            Disposed = True
            If Listener IsNot Nothing Then Listener.Close()
            If Searcher IsNot Nothing Then Searcher.Close()
            Listener = Nothing : Searcher = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Receives datagrams on Socket on a background thread and hands each to Handle, until the
    ''' socket is closed.
    ''' </summary>
    Private Sub Receive(ByVal Socket As UdpClient, ByVal Handle As Action(Of UdpClient, Byte(), IPEndPoint))
        Dim Worker As New Thread(
            Sub()
                Do
                    Dim Source As New IPEndPoint(IPAddress.Any, 0)
                    Dim Data As Byte()
                    Try
                        Data = Socket.Receive(Source)
                    Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                        If Disposed Then Return
                        ' An error reported for an earlier send; keep receiving.
                        Continue Do
                    End Try
                    Try
                        Handle(Socket, Data, Source)
                    Catch ex As Exception
                        ' A datagram its handler can't read (not from this program, or too short)
                        ' is dropped; the next one is still received.
                    End Try
                Loop
            End Sub) With {.IsBackground = True, .Name = "AutoDiscovery"}
        Worker.Start()
    End Sub

    Private Sub Listener_Received(ByVal Socket As UdpClient, ByVal Data As Byte(), ByVal Source As IPEndPoint)
        Dim e As New RequestEventArgs(Data, Source)
        RaiseEvent RequestReceived(Me, e)
        If e.Response IsNot Nothing Then Socket.Send(e.Response, e.Response.Length, Source)
    End Sub

    Private Sub Searcher_Received(ByVal Socket As UdpClient, ByVal Data As Byte(), ByVal Source As IPEndPoint)
        SyncLock Answers
            If Not Answers.Add(BitConverter.ToString(Data)) Then Return
        End SyncLock
        RaiseEvent ResponseReceived(Me, New ResponseEventArgs(Data, Source))
    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class RequestEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Byte()
    Friend ReadOnly Source As IPEndPoint
    ''' <summary>
    ''' The answer to send back; Nothing sends none.
    ''' </summary>
    Friend Response As Byte()
    Friend Sub New(ByVal Data As Byte(), ByVal Source As IPEndPoint)
        Me.Data = Data
        Me.Source = Source
    End Sub
End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class ResponseEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Byte()
    Friend ReadOnly Source As IPEndPoint
    Friend Sub New(ByVal Data As Byte(), ByVal Source As IPEndPoint)
        Me.Data = Data
        Me.Source = Source
    End Sub
End Class
End Namespace
