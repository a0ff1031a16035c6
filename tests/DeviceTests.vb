Imports System.Reflection
Imports TelviZa
Imports TelviZa.Devices

''' <summary>
''' The TelviZa 4960 frame (parse, RawData, refusals), the device list of Connection > Device…
''' and the LCD drawing a reading.
''' </summary>
Public Class DeviceTests

    ''' <summary>
    ''' A 4960 frame as its file header describes it, checksum included.
    ''' </summary>
    Private Shared Function Frame(ByVal Flags As Byte, ByVal Counts As Integer, ByVal Range As Byte, ByVal Unit As Byte,
                                  Optional ByVal SCounts As Integer = 0, Optional ByVal SRange As Byte = 0, Optional ByVal SUnit As Byte = 0) As Byte()
        ' The frame is 16 bytes: start marker, flags, primary counts in BitConverter's byte order,
        ' range, unit, the same for the secondary, then checksum and end marker.
        Dim F(15) As Byte
        F(0) = &HAA : F(1) = Flags
        BitConverter.GetBytes(Counts).CopyTo(F, 2) : F(6) = Range : F(7) = Unit
        BitConverter.GetBytes(SCounts).CopyTo(F, 8) : F(12) = SRange : F(13) = SUnit
        SetChecksum(F) : F(15) = &H55
        Return F
    End Function

    ''' <summary>
    ''' The checksum is the low byte of the sum of bytes 0 to 13. The end marker is outside it, so
    ''' changing byte 15 needs no new checksum.
    ''' </summary>
    Private Shared Sub SetChecksum(ByVal F As Byte())
        Dim Sum As Integer = 0
        For i As Integer = 0 To 13 : Sum += F(i) : Next
        F(14) = CByte(Sum And &HFF)
    End Sub

    <Theory>
    <InlineData(0, 12345, &H13, 0, 12.345, "m", "V", 0.012345, Nothing, 0.0)>
    <InlineData(3, -500, &H1, 5, -50.0, "", "°C", -50.0, "%RH", 45.6)>
    <InlineData(0, Integer.MaxValue, &H40, 2, Double.PositiveInfinity, "k", "Ω", Double.PositiveInfinity, Nothing, 0.0)>
    Public Sub AFrameParsesAndItsRawDataRebuildsTheSameReading(ByVal Flags As Byte, ByVal Counts As Integer, ByVal Range As Byte, ByVal Unit As Byte,
            ByVal Value As Double, ByVal RangeText As String, ByVal UnitText As String, ByVal UnitValue As Double, ByVal SUnit As String, ByVal SValue As Double)
        ' Every case gets the same secondary bytes, and only Flags 3 expects them to be read (%RH,
        ' 45.6). The other rows show the parser ignoring them.
        Dim Data As Byte() = Frame(Flags, Counts, Range, Unit, 456, &H1, 6)
        Dim D As New TelviZa_4960(Data)
        ' Each reading is checked twice: once parsed from the built bytes and once rebuilt from
        ' its own RawData. Both must give back the identical bytes and values.
        For Each R As TelviZa_4960 In {D, New TelviZa_4960(D.RawData)}
            Assert.Equal(Data, R.RawData)
            ' Flag bit 0 is the low-battery indicator.
            Assert.Equal((Flags And 1) <> 0, R.Batt)
            Assert.Equal(Value, R.Primary.Value, 9)
            Assert.Equal(UnitValue, R.Primary.UnitValue, 9)
            Assert.Equal(RangeText, R.Primary.Range)
            Assert.Equal(UnitText, R.Primary.Unit)
            ' Without flag bit 1 the secondary bytes are not read.
            Assert.Equal(SUnit, R.Secondary.Unit)
            Assert.Equal(SValue, R.Secondary.Value, 9)
        Next
    End Sub

    <Theory>
    <InlineData("start")>
    <InlineData("end")>
    <InlineData("length")>
    <InlineData("checksum")>
    <InlineData("unit")>
    <InlineData("prefix")>
    <InlineData("decimals")>
    <InlineData("secondary unit")>
    Public Sub ABadFrameIsRefused(ByVal Fault As String)
        ' Flags 2 makes the parser read the secondary, so the secondary-unit fault is reached.
        ' Each fault recomputes the checksum where it touches covered bytes, so only the named
        ' fault can cause the refusal.
        Dim F As Byte() = Frame(2, 1000, &H12, 0, 10, &H1, 1)
        Select Case Fault
            Case "start" : F(0) = &HAB : SetChecksum(F)
            Case "end" : F(15) = &H0
            ' ReDim Preserve to index 14 leaves 15 bytes, one short.
            Case "length" : ReDim Preserve F(14)
            Case "checksum" : F(14) = CByte((F(14) + 1) And &HFF)
            ' Units.Length is one past the last valid unit index.
            Case "unit" : F(7) = CByte(TelviZa_4960.Units.Length) : SetChecksum(F)
            ' The upper four bits of the range byte index Prefixes, so shifting Length by 4 puts
            ' one past the last prefix there.
            Case "prefix" : F(6) = CByte(TelviZa_4960.Prefixes.Length << 4) : SetChecksum(F)
            Case "decimals" : F(6) = &H7 : SetChecksum(F)
            ' 0xFF indexes far outside the unit table for the secondary reading.
            Case "secondary unit" : F(13) = &HFF : SetChecksum(F)
        End Select
        Assert.Throws(Of IO.InvalidDataException)(Function() New TelviZa_4960(F))
    End Sub

    ''' <summary>
    ''' Connection > Device… through MainForm's own handler: the list holds every device in its
    ''' group with chipset and connections as tooltip, the current device is selected with a
    ''' picture, the driver and manual buttons stay off without their files, and choosing the
    ''' Virtual Meter makes it App.Device, in the menu text and on the fallback LCD.
    ''' </summary>
    <Fact>
    Public Sub TheDeviceDialogListsEveryDeviceAndItsChoiceBecomesTheDevice()
        ' The OnWindow hook catches the modal dialog when it shows. It reads its private controls,
        ' picks the Virtual Meter and clicks the base class's private OK button, so the menu
        ' handler returns as after a real choice.
        Dim Form As Form = Ui.MainForm
        Dim Rows As List(Of String) = Nothing
        Dim State As String = Nothing
        Ui.OnWindow = Function(W As Form)
                          If W.GetType.Name <> "DeviceDialog" Then Return False
                          Dim Field As Func(Of String, Object) = Function(N) W.GetType.GetField(N, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(W)
                          Dim Lv As ListView = DirectCast(Field("_lvSelector"), ListView)
                          ' Rows are sorted, so the assertion does not depend on the dialog's own
                          ' order. Each row is text, group name and tooltip.
                          Rows = Lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & If(i.Group Is Nothing, "", i.Group.Name) & "|" & i.ToolTipText).OrderBy(Function(r) r).ToList()
                          State = Lv.SelectedItems(0).Text & "|" & (DirectCast(Field("_pbImage"), PictureBox).Image IsNot Nothing) & "|" &
                                  DirectCast(Field("_btnInstallDriver"), Button).Enabled & "|" & DirectCast(Field("_btnManual"), Button).Enabled
                          Lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "Virtual Meter").Selected = True
                          DirectCast(GetType(TelviZa.UI.DialogBase).GetField("_btnOk", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(W), Button).PerformClick()
                          Return True
                      End Function
        Try
            ' The 4960 is made current first, so the dialog's preselection and picture can be
            ' checked against it.
            Ui.Run(Sub() App.Device = New TelviZa_4960(New Byte() {}))
            Ui.Call("MenuConnectionDevice_Click", Form, EventArgs.Empty)
            Ui.OnWindow = Nothing
            Assert.IsType(Of Virtual_Meter)(App.Device)
            ' The Popup handler rebuilds the menu text while the Virtual Meter is still current,
            ' before the finally block restores the 4960.
            Ui.Call("MenuConnection_Popup", Form, EventArgs.Empty)
        Finally
            Ui.OnWindow = Nothing
            Ui.Run(Sub() App.Device = New TelviZa_4960(New Byte() {}))
        End Try
        ' The LCD type is read before CheckLCD puts the Dummy LCD back.
        Dim LcdType As String = Ui.GetField("Lcd").GetType.FullName
        ' Back to the start's LCD for the other tests.
        Ui.Call("CheckLCD", "TelviZa.UI.LCD.Dummy")

        ' The connection names are joined in this order, as the dialog's tooltip is expected to
        ' list them.
        Dim UsbSerialLan As String = String.Join(", ", {"UsbHid", "Serial", "UdpNetwork"}.Select(Function(k) App.L("ConnectionType." & k)))
        Assert.Equal({"TelviZa 4960|Environment|" & String.Format(App.ICul, App.L("DeviceDialog.DeviceInfo"), "TZ4960", UsbSerialLan),
                      "Virtual Meter|HandDMM|" & String.Format(App.ICul, App.L("DeviceDialog.DeviceInfo"), "-", "Simulator")}, Rows)
        ' The state reads: the 4960 selected, a picture shown, and both the driver and manual
        ' buttons disabled.
        Assert.Equal("TelviZa 4960|True|False|False", State)
        Dim Menu As MenuItem = DirectCast(Ui.GetField("_MenuConnectionDevice"), MenuItem)
        Assert.Equal(String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), "Virtual Meter"), Ui.Run(Function() Menu.Text))
        Assert.Equal("TelviZa.UI.LCD.TelviZa_4960", LcdType)
    End Sub

    ''' <summary>
    ''' Reopened with the Virtual Meter current, the dialog selects only it, and OK untouched
    ''' keeps it.
    ''' </summary>
    <Fact>
    Public Sub TheDeviceDialogReopenedSelectsTheCurrentDeviceAndOkKeepsIt()
        Dim Selected As List(Of String) = Nothing
        Ui.OnWindow = Function(W As Form)
                          If W.GetType.Name <> "DeviceDialog" Then Return False
                          Dim Lv As ListView = DirectCast(W.GetType.GetField("_lvSelector", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(W), ListView)
                          ' Every selected item is collected, so the assertion also proves that
                          ' only the Virtual Meter is selected.
                          Selected = Lv.Items.Cast(Of ListViewItem).Where(Function(i) i.Selected).Select(Function(i) i.Text).ToList()
                          DirectCast(GetType(TelviZa.UI.DialogBase).GetField("_btnOk", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(W), Button).PerformClick()
                          Return True
                      End Function
        Try
            Ui.Run(Sub() App.Device = New Virtual_Meter(New Byte() {}))
            Ui.Call("MenuConnectionDevice_Click", Ui.MainForm, EventArgs.Empty)
            Assert.IsType(Of Virtual_Meter)(App.Device)
            Assert.Equal({"Virtual Meter"}, Selected)
        Finally
            Ui.OnWindow = Nothing
            Ui.Run(Sub() App.Device = New TelviZa_4960(New Byte() {}))
            Ui.Call("CheckLCD", "TelviZa.UI.LCD.Dummy")
        End Try
    End Sub

    ''' <summary>
    ''' The LCD draws a reading, an overload and no data (grayed) each differently.
    ''' </summary>
    <Fact>
    Public Sub TheLcdDrawsAReadingAnOverloadAndNoDataDifferently()
        ' The LCD is drawn on the UI thread for three cases: no device, a battery frame with a
        ' secondary reading, and Integer.MaxValue counts as the overload. Each bitmap is encoded
        ' as PNG and Base64, so the images can be compared as strings.
        Dim Images As List(Of String) = Ui.Run(Function()
                Dim Out As New List(Of String)
                Using Lcd As New TelviZa.UI.LCD.TelviZa_4960
                    For Each D As Device In {Nothing, New TelviZa_4960(Frame(3, 12345, &H13, 0, 456, &H1, 6)), New TelviZa_4960(Frame(0, Integer.MaxValue, &H0, 2))}
                        Lcd.Data = D
                        Using B As New Bitmap(Lcd.Width, Lcd.Height)
                            Lcd.DrawToBitmap(B, New Rectangle(0, 0, B.Width, B.Height))
                            Using Ms As New IO.MemoryStream
                                B.Save(Ms, Imaging.ImageFormat.Png)
                                Out.Add(Convert.ToBase64String(Ms.ToArray()))
                            End Using
                        End Using
                    Next
                End Using
                Return Out
            End Function)
        ' Three distinct strings mean each case draws differently.
        Assert.Equal(3, Images.Distinct().Count())
    End Sub

End Class
