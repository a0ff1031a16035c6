Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports TelviZa
Imports Packet = TelviZa.Network.Packet

''' <summary>
''' Sharing readings between copies: packets, the server and the client over 127.0.0.1, discovery.
''' </summary>
Public Class NetworkTests

    Private Shared Function Frame(ByVal Volts As Double) As Devices.Device
        ' Builds a virtual meter device whose frame carries the given voltage as its primary
        ' value.
        Return New Devices.Virtual_Meter(Devices.Virtual_Meter.CreateFrame(Volts))
    End Function

    Private Shared Function Store(ByVal Count As Integer) As Core.DataStore
        Dim S As New Core.DataStore
        For i As Integer = 1 To Count
            ' "/" is floating-point division, so Count 3 stores 0.25, 0.5 and 0.75.
            S.AddEntry(Frame(i / 4))
        Next
        Return S
    End Function

    Private Shared Function Port(ByVal Server As TelviZa.Network.Server) As Integer
        ' Servers are created with port 0, so the system picks a free port. The real port is read
        ' from the private listener's local endpoint.
        Dim Listener As TcpListener = DirectCast(GetType(TelviZa.Network.Server).GetField("Serv", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Server), TcpListener)
        Return DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>
    ''' Ends whatever the main form is connected to and puts back the start's log and LCD.
    ''' </summary>
    Private Shared Sub Disconnect()
        ' Disconnecting comes first. Settle then lets queued UI work finish before the form's
        ' state is replaced.
        Ui.Call("DisconnectDevice")
        Ui.Settle()
        Ui.Run(Sub()
                   ' Replaced on the UI thread, which is where the form reads these values.
                   App.Data = New Core.DataStore : App.LastFrame = Nothing : App.LastUnit = Nothing
               End Sub)
        ' Restores the dummy LCD, named here by its type name.
        Ui.Call("CheckLCD", "TelviZa.UI.LCD.Dummy")
        Ui.Call("ResetListview")
        ' The form is left with no unsaved-data flag from this test.
        Ui.SetField("UnsavedData", False)
    End Sub

    ''' <summary>
    ''' Stops a server as the main form does; Dispose must not throw, or the form keeps the
    ''' stopped server as App.Server.
    ''' </summary>
    Private Shared Sub [Stop](ByVal Server As TelviZa.Network.Server)
        ' Several tests stop a server in their body and again in Finally, so a second Dispose is
        ' expected to pass quietly.
        Server.Dispose()
    End Sub

    ''' <summary>
    ''' The count of windows seen, once the start's argument error is among them.
    ''' </summary>
    Private Shared Function Mark() As Integer
        Dim Form As Form = Ui.MainForm
        ' The test run's first command-line argument is unknown to the program, so startup shows
        ' this error. The text is built the same way the form builds it.
        Dim Unknown As String = String.Format(App.ICul, App.L("MainForm.Error.UnknownArgument"), Environment.GetCommandLineArgs()(1))
        ' The result is not asserted. The mark is taken once the wait ends, whether or not the
        ' message was seen.
        Ui.WaitFor(Function() Ui.SeenSince(0).Any(Function(s) s.Contains(Unknown)))
        ' Later SeenSince(Mark) calls then exclude the startup error.
        Return Ui.Mark()
    End Function

    <Fact>
    Public Sub APacketWithFrameAndDataReadsBackAsWritten()
        Dim Sent As New Packet With {.Version = 1, .SequenceNr = 7, .ContainsFrame = True, .ContainsData = True, .Frame = Frame(-1.5), .Data = Store(3)}
        Using MS As New MemoryStream
            Sent.Write(New BinaryWriter(MS))
            MS.Position = 0
            Dim Got As New Packet
            Got.Read(New BinaryReader(MS))
            ' Read consumed exactly the bytes Write produced, no more and no fewer.
            Assert.Equal(MS.Length, MS.Position)
            Assert.Equal(7, Got.SequenceNr)
            ' The frame comes back as the same device type, not only with the same value.
            Assert.IsType(Of Devices.Virtual_Meter)(Got.Frame)
            Assert.Equal(-1.5, Got.Frame.Primary.Value)
            ' The stored items must be equal one by one and in the same order.
            Assert.Equal(Sent.Data.Items, Got.Data.Items)
        End Using
    End Sub

    ''' <summary>
    ''' The client gets the server's whole log (with progress), then each new
    ''' reading, on the owner's thread, and hears when the server stops.
    ''' </summary>
    <Fact>
    Public Sub TheClientFollowsTheServerOnTheOwnersThread()
        Dim Events As New List(Of String)
        Dim Stores As New List(Of Core.DataStore)
        Dim Progress As Integer
        Dim Note As Action(Of String) = Sub(Text)
                                            SyncLock Events
                                                ' Events raised off the UI thread get a prefix,
                                                ' which makes the exact sequence check near the end
                                                ' fail.
                                                Events.Add(If(Ui.MainForm.InvokeRequired, "off-thread ", "") & Text)
                                            End SyncLock
                                        End Sub
        Ui.Run(Sub()
                   ' The server sends what it finds in App.Data and App.LastFrame: a 300-entry log
                   ' and a frame of 75 V.
                   App.Data = Store(300) : App.LastFrame = Frame(75)
               End Sub)
        Dim Server As New TelviZa.Network.Server("127.0.0.1", 0)
        Dim Client As New TelviZa.Connection.Network(Ui.MainForm)
        Try
            AddHandler Client.Connected, Sub() Note("Connected")
            AddHandler Client.DataRecieved, Sub(s, e) Note("Data " & e.Data.Primary.Value.ToString(App.ICul))
            AddHandler Client.ProgressChanged, Sub(s, e)
                                                   Progress += 1
                                                   ' Progress events are only counted. A total other
                                                   ' than 300 is recorded and so breaks the exact
                                                   ' sequence check.
                                                   If e.Total <> 300 Then Note("Progress of " & e.Total)
                                               End Sub
            AddHandler Client.StoreRecieved, Sub(s, e)
                                                 Stores.Add(e.Data) : Note("Store")
                                             End Sub
            ' A lost packet is recorded too and would also break that sequence.
            AddHandler Client.PacketLost, Sub(s, e) Note("Lost")
            AddHandler Client.Disconnected, Sub() Note("Disconnected")
            Client.Connect("localhost:" & Port(Server).ToString(App.ICul))
            Assert.True(Ui.WaitFor(Function() Events.Contains("Store"), 30), String.Join(", ", Events))
            ' The first store received must equal the server's 300 entries.
            Assert.Equal(App.Data.Items, Stores(0).Items)
            ' Progress must have been reported at least twice and at most 101 times while the log
            ' arrived.
            Assert.InRange(Progress, 2, 101)
            Assert.Equal("Virtual Meter", Client.DeviceName)

            Ui.Run(Sub()
                       ' Set and sent on the UI thread, where the server takes its data from.
                       App.LastFrame = Frame(76) : Server.SendUpdate()
                   End Sub)
            ' The value is formatted with the invariant culture, so 76 reads "Data 76".
            Assert.True(Ui.WaitFor(Function() Events.Contains("Data 76")), String.Join(", ", Events))
            [Stop](Server)
            Assert.True(Ui.WaitFor(Function() Events.Contains("Disconnected")), String.Join(", ", Events))
            ' The exact order shows one store, one update and the disconnect, all on the UI thread
            ' and with no losses.
            Assert.Equal({"Connected", "Store", "Data 76", "Disconnected"}, Events)
            Assert.False(Client.IsConnected)
        Finally
            ' Runs even after failures. The server is stopped a second time here on the normal
            ' path.
            Client.Dispose() : [Stop](Server) : Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Connection > Connect to server: the list fills with the server found by discovery, OK
    ''' connects, the log arrives; stopping the server shows the disconnect.
    ''' </summary>
    <Fact>
    Public Sub TheDialogListsTheServerFoundByDiscoveryAndOkFollowsIt()
        Dim Dialog As TelviZa.UI.ConnectServerDialog = Nothing
        Ui.Run(Sub()
                   App.Data = Store(5) : App.LastFrame = Frame(1.25)
                   ' The form starts with a connection in place, so the test can tell it was
                   ' replaced by a network one.
                   App.Connection = New Connection.Simulator(Nothing)
               End Sub)
        ' The reference is kept to prove later that the data was replaced, not just left
        ' unchanged.
        Dim Served As Core.DataStore = App.Data
        Dim Server As New TelviZa.Network.Server("127.0.0.1", 0)
        Ui.OnWindow = Function(F)
                          ' Only the connect dialog is taken. Other windows get False, as in the
                          ' other tests.
                          If Not TypeOf F Is TelviZa.UI.ConnectServerDialog Then Return False
                          Dialog = DirectCast(F, TelviZa.UI.ConnectServerDialog)
                          Return True
                      End Function
        Try
            Dim Click As Reflection.MethodInfo = Ui.MainForm.GetType.GetMethod("MenuConnectionConnectServer_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            ' Posted with BeginInvoke, so Ui.Run returns once the call is queued rather than when
            ' the handler finishes, and the test can drive the dialog meanwhile.
            Ui.Run(Sub() Ui.MainForm.BeginInvoke(New Action(Sub() Click.Invoke(Ui.MainForm, {Nothing, EventArgs.Empty}))))
            Assert.True(Ui.WaitFor(Function() Dialog IsNot Nothing, 20))
            Dim List As ListView = DirectCast(GetType(TelviZa.UI.ConnectServerDialog).GetProperty("lvAD", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Dialog), ListView)
            ' The list entry reads machine name, then loopback address and port in parentheses,
            ' then the device model after a dash.
            Dim Entry As String = String.Format(App.ICul, "{0} (127.0.0.1:{1}) - {2}", Environment.MachineName, Port(Server), App.Device.Model)
            ' The list is read on the dialog's own thread and polled until discovery has added the
            ' entry.
            Assert.True(Ui.WaitFor(Function() Dialog.Invoke(Function() List.Items.Cast(Of ListViewItem).Any(Function(i) i.Text = Entry))), Entry)

            Dialog.Invoke(Sub()
                              List.Items.Cast(Of ListViewItem).First(Function(i) i.Text = Entry).Selected = True
                              ' Selecting the entry and pressing OK happen together on the
                              ' dialog's thread.
                              Dialog.AcceptButton.PerformClick()
                          End Sub)
            ' Waits for a new store object of 5 entries, which can only have come over the
            ' network, and for the title to end with the device name. The failure message shows
            ' title, count, identity and the windows seen.
            Assert.True(Ui.WaitFor(Function() Ui.Run(Function() App.Data IsNot Served AndAlso App.Data.Count = 5 AndAlso Ui.MainForm.Text.EndsWith(" Virtual Meter")), 30), Ui.Run(Function() Ui.MainForm.Text & App.Data.Count & (App.Data Is Served)) & String.Join(vbLf, Ui.SeenSince(0)))
            Assert.IsType(Of Connection.Network)(App.Connection)

            [Stop](Server)
            ' After the server stops, the form drops the connection and its title ends with the
            ' not-connected text.
            Assert.True(Ui.WaitFor(Function() Ui.Run(Function() App.Connection Is Nothing AndAlso Ui.MainForm.Text.EndsWith(App.L("MainForm.NotConnected")))))
        Finally
            Ui.OnWindow = Nothing
            ' The server is stopped again even if it was already stopped in the body.
            [Stop](Server) : Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Replies as discovery hands them to the dialog: picking one fills host and port, for a name
    ''' with parentheses and for an IPv6 sender; a reply with port 0 is not listed.
    ''' </summary>
    <Fact>
    Public Sub TheDialogTakesHostAndPortFromTheReplyPicked()
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ' Builds a reply as discovery delivers it: the port as Int32, then the name and model as
        ' length-prefixed ASCII strings, with the sender's endpoint attached.
        Dim Reply = Function(ReplyPort As Integer, Name As String, Source As IPAddress)
                        Using MS As New MemoryStream
                            Using Writer As New BinaryWriter(MS, Text.Encoding.ASCII)
                                Writer.Write(ReplyPort) : Writer.Write(Name) : Writer.Write("Virtual Meter")
                            End Using
                            ' The writer's Using has closed the stream, but MemoryStream.ToArray
                            ' still returns its bytes.
                            Return New TelviZa.Network.ResponseEventArgs(MS.ToArray(), New IPEndPoint(Source, 3775))
                        End Using
                    End Function
        Dim Dialog As TelviZa.UI.ConnectServerDialog = Ui.Run(Function() New TelviZa.UI.ConnectServerDialog)
        Ui.OnWindow = Function(F) F Is Dialog
        Try
            ' Mono raises the list's selection event only once it is shown.
            Ui.Run(Sub() Dialog.Show())
            ' The private response handler is called directly with a Nothing sender, so no network
            ' is involved.
            Dim Answer As Reflection.MethodInfo = Dialog.GetType.GetMethod("AD_ResponseReceived", Flags)
            Dim List As ListView = DirectCast(Dialog.GetType.GetProperty("lvAD", Flags).GetValue(Dialog), ListView)
            Dim Picked As New List(Of String)
            Ui.Run(Sub()
                       ' The replies cover a name with parentheses, an IPv6 sender, and a reply
                       ' with port 0.
                       For Each R In {Reply(3791, "Lab (2)", IPAddress.Loopback), Reply(3792, "Lab", IPAddress.IPv6Loopback), Reply(0, "Lab 0", IPAddress.Loopback)}
                           Answer.Invoke(Dialog, {Nothing, R})
                       Next
                       ' ToList takes a snapshot before selection changes anything. Each selection
                       ' fills IFaceIP and Port, which are read right away.
                       For Each Item As ListViewItem In List.Items.Cast(Of ListViewItem).Where(Function(i) i.Text.StartsWith("Lab")).ToList()
                           Item.Selected = True
                           Picked.Add(Dialog.IFaceIP & " " & Dialog.Port.ToString(App.ICul))
                       Next
                   End Sub)
            ' Only two entries are picked, so the port-0 reply was never listed. The "(2)" in the
            ' name does not disturb the host taken.
            Assert.Equal({"127.0.0.1 3791", "::1 3792"}, Picked)
        Finally
            Ui.OnWindow = Nothing
            Ui.Run(Sub() Dialog.Dispose())
        End Try
    End Sub

    ''' <summary>
    ''' A server whose log is empty and that has no reading yet: the client connects without a
    ''' store and follows the first reading.
    ''' </summary>
    <Fact>
    Public Sub AServerWithAnEmptyLogDoesNotBreakTheClient()
        ' Taken before anything else, so the startup error is excluded from the final check.
        Dim Mark As Integer = NetworkTests.Mark()
        Ui.Run(Sub()
                   ' The server starts with an empty log, no frame yet, and a unit set.
                   App.Data = New Core.DataStore : App.LastFrame = Nothing : App.LastUnit = "V"
               End Sub)
        Dim Server As New TelviZa.Network.Server("127.0.0.1", 0)
        Try
            Ui.Call("ConnectNetwork", "127.0.0.1:" & Port(Server).ToString(App.ICul))
            Dim Sent As Devices.Device = Frame(9.5)
            ' The update must not go out before the server has registered the client and the form
            ' has finished connecting.
            Ui.WaitFor(Function() Server.ClientCount = 1)
            Ui.Settle()
            Ui.Run(Sub()
                       App.LastFrame = Sent : Server.SendUpdate()
                   End Sub)
            ' A different object with value 9.5 can only be the copy received over the network.
            Assert.True(Ui.WaitFor(Function() Ui.Run(Function() App.LastFrame IsNot Sent AndAlso App.LastFrame.Primary.Value = 9.5)))
            Assert.True(Ui.Run(Function() App.Connection IsNot Nothing AndAlso App.Connection.IsConnected))
            ' The empty log caused no window of any kind, errors included.
            Assert.Empty(Ui.SeenSince(Mark))
        Finally
            [Stop](Server) : Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' A client that leaves while its first packet (the whole log) is still being written does
    ''' not stop the server: the next client gets its log.
    ''' </summary>
    <Fact>
    Public Sub AClientLeavingMidPacketLeavesTheServerAccepting()
        Ui.Run(Sub()
                   ' A log of 200000 entries makes the first packet large, so the client can leave
                   ' while it is still being written.
                   App.Data = Store(200000) : App.LastFrame = Frame(1)
               End Sub)
        Dim Server As New TelviZa.Network.Server("127.0.0.1", 0)
        Try
            Using Leaving As New TcpClient("127.0.0.1", Port(Server))
                ' The test waits until the server has taken the client, so it is sending when the
                ' client leaves.
                Ui.WaitFor(Function() Server.ClientCount = 1)
                ' Linger on with a zero timeout makes the close abortive: the socket is reset
                ' instead of shutting down gracefully.
                Leaving.LingerState = New LingerOption(True, 0)
            End Using
            Using Staying As New TcpClient("127.0.0.1", Port(Server))
                ' A stalled server makes the read time out after 30000 ms instead of hanging the
                ' test.
                Staying.ReceiveTimeout = 30000
                Dim Got As New Packet
                Got.Read(New BinaryReader(Staying.GetStream()))
                ' The new client gets the complete log in its first packet.
                Assert.Equal(200000, Got.Data.Count)
            End Using
        Finally
            [Stop](Server) : Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' The web server stops cleanly, with its accept still pending.
    ''' </summary>
    <Fact>
    Public Sub TheHttpServerStopsWhileWaitingForARequest()
        Dim Server As New TelviZa.Network.HttpServer("127.0.0.1", 0)
        ' Disposed right after construction, while the accept is pending. The test passes if no
        ' exception escapes.
        Server.Dispose()
    End Sub

    ''' <summary>
    ''' A skipped sequence number shows the packet-loss message with the number missing.
    ''' </summary>
    <Fact>
    Public Sub ASkippedSequenceNumberShowsThePacketLoss()
        ' A plain listener plays the server, so the test controls exactly which packets are sent.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Mark As Integer = NetworkTests.Mark()
        Try
            Ui.Call("ConnectNetwork", "127.0.0.1:" & DirectCast(Listener.LocalEndpoint, IPEndPoint).Port.ToString(App.ICul))
            Using Peer As TcpClient = Listener.AcceptTcpClient()
                Dim Writer As New BinaryWriter(Peer.GetStream())
                ' Numbers 0, 1, 4 skip 2 and 3, so two packets are missing: 4 - 1 - 1 = 2, the
                ' argument of the expected message.
                For Each Nr As Integer In {0, 1, 4}
                    Dim P As New Packet With {.Version = 1, .SequenceNr = Nr, .ContainsFrame = True, .Frame = Frame(Nr)}
                    P.Write(Writer)
                Next
                ' Flushed so every packet reaches the socket before the wait begins.
                Writer.Flush()
                Dim Expected As String = String.Format(App.ICul, App.L("MainForm.PacketLoss"), 2)
                Assert.True(Ui.WaitFor(Function() Ui.SeenSince(Mark).Any(Function(s) s.Contains(Expected))), String.Join(vbLf, Ui.SeenSince(Mark)))
                ' The packet-loss message must be the only window since the mark.
                Assert.Single(Ui.SeenSince(Mark))
            End Using
        Finally
            ' Stops the listener and resets the form, whatever the outcome.
            Listener.Stop() : Disconnect()
        End Try
    End Sub

End Class
