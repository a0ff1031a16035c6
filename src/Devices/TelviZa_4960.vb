Namespace Devices

''' <summary>
''' The TelviZa 4960 environment meter, over USB HID, serial or UDP.
''' </summary>
''' <remarks>
''' Its frame is the same on every connection, 16 bytes:
'''  0      &amp;HAA     start
'''  1      flags     bit 0: battery low, bit 1: a secondary reading follows
'''  2..5   primary   counts, Int32 little endian; Int32.MaxValue is overload (OL)
'''  6      primary   low nibble: decimals (0..6), high nibble: SI prefix (index into Prefixes)
'''  7      primary   unit (index into Units)
'''  8..11  secondary counts, as the primary
'''  12     secondary decimals and prefix
'''  13     secondary unit
'''  14     checksum  the sum of bytes 0..13, modulo 256
'''  15     &amp;H55     end
''' The shown value is counts / 10 ^ decimals; the value in the base unit is that times the
''' prefix's factor. Serial: 9600 baud, no parity, 8 data bits, 1 stop bit; UDP: the meter
''' listens on port 4960 and sends one frame a datagram to whoever last sent it a datagram; USB HID:
''' the frame after the report ID of each input report.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class TelviZa_4960 : Inherits Device

    Friend Const FrameLength As Integer = 16
    Friend Const StartByte As Byte = &HAA
    Friend Const EndByte As Byte = &H55
    Friend Const Overload As Integer = Integer.MaxValue
    Friend Shared ReadOnly Prefixes As String() = {"", "m", "µ", "n", "k", "M"}
    Private Shared ReadOnly Factors As Double() = {1.0R, 0.001R, 0.000001R, 0.000000001R, 1000.0R, 1000000.0R}
    Friend Shared ReadOnly Units As String() = {"V", "A", "Ω", "Hz", "F", "°C", "%RH", "lx", "dB"}

    Public Sub New(ByVal Data As Byte())
        MyBase.New(Data)
        If Data Is Nothing OrElse Data.Length = 0 Then Return
        If Data.Length <> FrameLength OrElse Data(0) <> StartByte OrElse Data(15) <> EndByte Then
            Throw New IO.InvalidDataException("Not a TelviZa 4960 frame: wrong length or frame bytes.")
        End If
        Dim Sum As Integer = 0
        For i As Integer = 0 To 13
            Sum += Data(i)
        Next
        If (Sum And &HFF) <> Data(14) Then Throw New IO.InvalidDataException("TelviZa 4960 frame: wrong checksum.")

        Batt = (Data(1) And 1) <> 0
        Primary = ReadReading(Data, 2)
        If (Data(1) And 2) <> 0 Then Secondary = ReadReading(Data, 8)
    End Sub

    Private Shared Function ReadReading(ByVal Data As Byte(), ByVal Offset As Integer) As Core.DataStore.DataEntry
        Dim Counts As Integer = BitConverter.ToInt32(Data, Offset)
        Dim Decimals As Integer = Data(Offset + 4) And &HF
        Dim Prefix As Integer = Data(Offset + 4) >> 4
        Dim Unit As Integer = Data(Offset + 5)
        If Decimals > 6 OrElse Prefix >= Prefixes.Length OrElse Unit >= Units.Length Then
            Throw New IO.InvalidDataException("TelviZa 4960 frame: unknown range or unit.")
        End If

        Dim Reading As New Core.DataStore.DataEntry
        Reading.DateTime = Date.Now
        Reading.Range = Prefixes(Prefix)
        Reading.Unit = Units(Unit)
        If Counts = Overload Then
            Reading.Value = Double.PositiveInfinity
            Reading.UnitValue = Double.PositiveInfinity
        Else
            Reading.Value = Counts / 10.0R ^ Decimals
            Reading.UnitValue = Reading.Value * Factors(Prefix)
        End If
        Return Reading
    End Function

    Friend Overrides ReadOnly Property Type() As DeviceType
        Get
            Return DeviceType.Environment
        End Get
    End Property

    Friend Overrides ReadOnly Property Chipset() As String
        Get
            Return "TZ4960"
        End Get
    End Property

    Friend Overrides ReadOnly Property Connection() As ConnectionType
        Get
            Return ConnectionType.UsbHid Or ConnectionType.Serial Or ConnectionType.UdpNetwork
        End Get
    End Property

    Friend Overrides ReadOnly Property ComSettings() As String
        Get
            Return "9600,N,8,1"
        End Get
    End Property

    Friend Overrides ReadOnly Property LanSettings() As String
        Get
            Return "UDP://127.0.0.1:4960"
        End Get
    End Property

    Friend Overrides Sub ApplyInfo()
        Driver = IO.Path.Combine("Driver", "TelviZa_4960")
    End Sub

End Class
End Namespace
