Imports System.Net
Imports System.Net.Sockets
Imports TelviZa
Imports TelviZa.Devices
Imports TelviZa.Stubs

''' <summary>
''' Live readings through each connection kind, as the Connection menu starts them: the simulator,
''' serial and UDP against the meter stand-ins, USB without a device; then the no-data and
''' bad-frame paths.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Clicks an item of the Connection > Connect submenu, as its Popup builds it.
    ''' </summary>
    Private Shared Sub ConnectWith(ByVal Item As String)
        Ui.Call("MenuConnectionConnectItem_Click", New MenuItem(Item), EventArgs.Empty)
    End Sub

    Private Shared Sub UseDevice(ByVal Device As Device)
        Ui.Run(Sub()
                   App.Data = New Core.DataStore : App.LastFrame = Nothing : App.LastUnit = Nothing
                   App.Device = Device
               End Sub)
        Ui.SetField("UnsavedData", False)
    End Sub

    ''' <summary>
    ''' Disconnect through the menu, and back to the start's device, log and LCD.
    ''' </summary>
    Private Shared Sub Disconnect()
        If Ui.Run(Function() App.Connection IsNot Nothing) Then Ui.Call("MenuConnectionDisConnect_Click", Nothing, EventArgs.Empty)
        Ui.Settle()
        UseDevice(New TelviZa_4960(New Byte() {}))
        Ui.Call("CheckLCD", "TelviZa.UI.LCD.Dummy")
        Ui.Call("ResetListview")
        Ui.SetField("UnsavedData", False)
    End Sub

    ''' <summary>
    ''' Waits until the log holds Count readings, and gives the last.
    ''' </summary>
    Private Shared Function Logged(ByVal Count As Integer) As Core.DataStore.DataEntry
        Assert.True(Ui.WaitFor(Function() Ui.Run(Function() App.Data.Count >= Count)), "readings: " & Ui.Run(Function() App.Data.Count) & " " & String.Join(vbLf, Ui.SeenSince(0)))
        Return Ui.Run(Function() App.Data.Items(App.Data.Count - 1))
    End Function

    Private Shared Function FreeUdpPort() As Integer
        Using Probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return DirectCast(Probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    <Fact>
    Public Sub TheSimulatorFeedsTheLogLcdAndLabelsUntilDisconnect()
        UseDevice(New Virtual_Meter(New Byte() {}))
        Try
            Ui.Call("MenuConnectionDisConnect_Click", Nothing, EventArgs.Empty)
            Assert.IsType(Of Connection.Simulator)(App.Connection)
            Dim Last As Core.DataStore.DataEntry = Logged(3)
            Assert.Equal("V", Last.Unit)
            Assert.InRange(Last.Value, -5.1, 5.1)
            Assert.IsType(Of Virtual_Meter)(Ui.Run(Function() DirectCast(Ui.GetField("Lcd"), TelviZa.UI.LCD.TelviZa_4960).Data))

            Ui.Call("MenuConnectionDisConnect_Click", Nothing, EventArgs.Empty)
            Dim Count As Integer = Ui.Run(Function() App.Data.Count)
            Ui.Settle(2 * Connection.Simulator.Interval)
            Assert.Null(App.Connection)
            Assert.Equal(Count, Ui.Run(Function() App.Data.Count))
            Assert.EndsWith(App.L("MainForm.NotConnected"), Ui.Run(Function() Ui.MainForm.Text))
        Finally
            Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' A pty pair from socat, one end linked where Mono lists serial ports; the stand-in writes to
    ''' the other. The low battery is told once.
    ''' </summary>
    <Fact>
    Public Sub SerialReadingsArriveFromThePortSubmenuAndLowBatteryIsToldOnce()
        Dim PortName As String = "/dev/ttyUSB97"
        Dim MeterEnd As String = IO.Path.Combine(IO.Path.GetTempPath(), "telviza-meter-" & Guid.NewGuid.ToString("N"))
        Dim Socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & MeterEnd) With {.UseShellExecute = False})
        Dim Meter As Meter = Nothing
        UseDevice(New TelviZa_4960(New Byte() {}))
        Dim Mark As Integer = Ui.Mark()
        Try
            Assert.True(Ui.WaitFor(Function() IO.File.Exists(PortName) AndAlso IO.File.Exists(MeterEnd)), "socat made no pty pair")
            Meter = SerialMeter.Start(MeterEnd, {"12.345", "mV", "batt"})
            ConnectWith(PortName)
            Assert.IsType(Of Connection.Serial)(App.Connection)
            Dim Last As Core.DataStore.DataEntry = Logged(3)
            Assert.Equal(0.012345, Last.UnitValue, 9)
            Assert.Equal("m", Last.Range)
            Dim Battery As String = App.L("MainForm.Warning.BattEmpty").Substring(5)
            Assert.Equal(1, Ui.SeenSince(Mark).Where(Function(s) s.Contains(Battery)).Count())
        Finally
            If Meter IsNot Nothing Then Meter.Dispose()
            Disconnect()
            Socat.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Connect > LAN… opens NetworkDialog with the device's settings; OK with the stand-in's
    ''' address connects over UDP.
    ''' </summary>
    <Fact>
    Public Sub UdpReadingsArriveThroughTheLanDialog()
        Dim Port As Integer = FreeUdpPort()
        Dim Shown As String = Nothing
        Ui.OnWindow = Function(F)
                          Dim Dialog As TelviZa.UI.NetworkDialog = TryCast(F, TelviZa.UI.NetworkDialog)
                          If Dialog Is Nothing Then Return False
                          Shown = Dialog.Settings
                          Dialog.Settings = "UDP://127.0.0.1:" & Port.ToString(App.ICul)
                          Dialog.DialogResult = DialogResult.OK
                          Return True
                      End Function
        UseDevice(New TelviZa_4960(New Byte() {}))
        Using Meter As Meter = UdpMeter.Start(Port, {"21.5", "°C", "OL", "°C"})
            Try
                ConnectWith("LAN…")
                Assert.Equal(App.Device.LanSettings, Shown)
                Assert.IsType(Of Connection.UdpNet)(App.Connection)
                Logged(4)
                Dim Values As Double() = Ui.Run(Function() App.Data.Items.Select(Function(i) i.Value).ToArray())
                Assert.Contains(21.5, Values)
                Assert.Contains(Double.PositiveInfinity, Values)
            Finally
                Ui.OnWindow = Nothing
                Disconnect()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' No HID device is on this machine: the no-USB message, and nothing stays connected.
    ''' </summary>
    <Fact>
    Public Sub UsbWithoutADeviceShowsItsMessage()
        UseDevice(New TelviZa_4960(New Byte() {}))
        Dim Mark As Integer = Ui.Mark()
        Try
            ConnectWith("USB")
            Assert.Null(App.Connection)
            Assert.True(Ui.WaitFor(Function() Ui.SeenSince(Mark).Any(Function(s) s.Contains(App.L("MainForm.Error.NoUsbDevice")))))
            Assert.Equal(App.L("MainForm.Warning.NotConnected.Header"), Ui.Run(Function() DirectCast(Ui.GetField("lblWarning1"), Label).Text))
        Finally
            Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' A frame with a wrong checksum while readings flow: the unknown-data dialog with the frame's
    ''' bytes, readings go on into the log while it is open, OK closes it and recording goes on;
    ''' then the stand-in falls silent and the no-data warning follows.
    ''' </summary>
    <Fact>
    Public Sub ABadFrameOpensTheUnknownDataDialogWhileReadingsFlowAndSilenceShowsNoData()
        Dim Port As Integer = FreeUdpPort()
        UseDevice(New TelviZa_4960(New Byte() {}))
        Dim Meter As Meter = UdpMeter.Start(Port, {"1.5", "V"})
        Dim Details As String = Nothing
        Dim Dialog As Form = Nothing
        Ui.OnWindow = Function(F)
                          If Not TypeOf F Is TelviZa.UI.UnknownDataDialog Then Return False
                          Details = DirectCast(F.GetType.GetField("txtDetails", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(F), TextBox).Text
                          Dialog = F
                          Return True
                      End Function
        Try
            Ui.Call("ConnectDevice", "UDP://127.0.0.1:" & Port.ToString(App.ICul))
            Logged(1)
            Meter.SetReadings({"bad"})
            Assert.True(Ui.WaitFor(Function() Details IsNot Nothing))
            Assert.Contains(BitConverter.ToString(Stubs.Meter.Frame("1.5", "V", False)).Substring(0, 41), Details)
            Assert.Contains("Device: TelviZa 4960", Details)
            ' The log scrolls while the dialog is open; read off this thread, as a frozen main
            ' thread would not answer.
            Dim Target As Integer = App.Data.Count + 30
            Assert.True(Ui.WaitFor(Function() App.Data.Count >= Target, 20), "the log stood still at " & App.Data.Count)
            Assert.True(Dialog.Visible)
            Dialog.Invoke(Sub() DirectCast(GetType(TelviZa.UI.DialogBase).GetField("_btnOk", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Dialog), Button).PerformClick())
            Assert.True(Ui.WaitFor(Function() Dialog.IsDisposed))
            Logged(Ui.Run(Function() App.Data.Count) + 1)
            Meter.SetReadings({})
            Dim Warning As Label = DirectCast(Ui.GetField("lblWarning1"), Label)
            Assert.True(Ui.WaitFor(Function() Ui.Run(Function() Warning.Visible AndAlso Warning.Text = App.L("MainForm.Warning.NoData.Header"))))
            Assert.Equal("-.---", Ui.Run(Function() DirectCast(Ui.GetField("lblActual"), Label).Text))
            Assert.NotNull(App.Connection)
            Assert.DoesNotContain(Ui.Run(Function() App.Data.Items), Function(i) i.Value <> 1.5)
        Finally
            Ui.OnWindow = Nothing
            If Dialog IsNot Nothing AndAlso Not Dialog.IsDisposed Then Dialog.BeginInvoke(Sub() Dialog.Close())
            Meter.Dispose()
            If Ui.MainForm.BeginInvoke(New Action(Sub() Return)).AsyncWaitHandle.WaitOne(5000) Then Disconnect()
        End Try
    End Sub

End Class
