Imports System.Globalization
Imports System.Threading

''' <summary>
''' STAND-IN for the TelviZa 4960 meter, which can't be had here: it builds the meter's 16-byte
''' frames (as the program's Devices/TelviZa_4960.vb describes them) from readings it is given and
''' sends one every Interval milliseconds, going round the readings. A reading is "VALUE UNIT",
''' e.g. "12.345 mV", "230 V", "OL Ω" (overload); the word "batt" among them sets the low-battery
''' flag. SerialMeter and UdpMeter hand the frames on.
''' </summary>
Public NotInheritable Class Meter
    Implements IDisposable

    Public Const Interval As Integer = 500
    Private Shared ReadOnly Prefixes As String() = {"", "m", "µ", "n", "k", "M"}
    Private Shared ReadOnly Units As String() = {"V", "A", "Ω", "Hz", "F", "°C", "%RH", "lx", "dB"}

    Private ReadOnly Send As Action(Of Byte())
    Private ReadOnly Link As IDisposable
    Private Frames As Byte()() = {}
    Private NextFrame As Integer
    Private BadNext As Boolean
    Private LastSent As Byte() = Frame("0", "V", False)
    Private Ticker As Timer

    ''' <summary>
    ''' Starts sending the frames of Readings through Send; Link is closed by Dispose.
    ''' </summary>
    Public Sub New(ByVal Readings As IEnumerable(Of String), ByVal Send As Action(Of Byte()), ByVal Link As IDisposable)
        Me.Send = Send
        Me.Link = Link
        SetReadings(Readings)
        Ticker = New Timer(AddressOf Tick, Nothing, 0, Interval)
    End Sub

    ''' <summary>
    ''' Sends Readings from now on, none at all when it is empty; the single word "bad" instead
    ''' sends the last frame once more, with a wrong checksum.
    ''' </summary>
    Public Sub SetReadings(ByVal Readings As IEnumerable(Of String))
        Dim Words As List(Of String) = Readings.ToList()
        If Words.Count = 1 AndAlso Words(0) = "bad" Then BadNext = True : Return
        Dim Batt As Boolean = Words.Remove("batt")
        Dim List As New List(Of Byte())
        For i As Integer = 0 To Words.Count - 2 Step 2
            List.Add(Frame(Words(i), Words(i + 1), Batt))
        Next
        SyncLock Me
            Frames = List.ToArray() : NextFrame = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' The frame of one reading: counts and decimals from the digits of Value, prefix and unit
    ''' from Unit.
    ''' </summary>
    Public Shared Function Frame(ByVal Value As String, ByVal Unit As String, ByVal Batt As Boolean) As Byte()
        Dim F(15) As Byte
        F(0) = &HAA : F(15) = &H55
        F(1) = CByte(If(Batt, 1, 0))
        Dim UnitIndex As Integer = Array.FindIndex(Units, Function(u) Unit.EndsWith(u, StringComparison.Ordinal) AndAlso Array.IndexOf(Prefixes, Unit.Substring(0, Unit.Length - u.Length)) >= 0)
        If UnitIndex < 0 Then Throw New ArgumentException("unknown unit: " & Unit)
        Dim Prefix As Integer = Array.IndexOf(Prefixes, Unit.Substring(0, Unit.Length - Units(UnitIndex).Length))
        Dim Counts As Integer = Integer.MaxValue, Decimals As Integer = 0
        If Value.ToUpperInvariant <> "OL" Then
            Dim Point As Integer = Value.IndexOf("."c)
            If Point >= 0 Then Decimals = Value.Length - Point - 1
            Counts = Integer.Parse(Value.Replace(".", ""), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)
        End If
        BitConverter.GetBytes(Counts).CopyTo(F, 2)
        F(6) = CByte(Prefix << 4 Or Decimals)
        F(7) = CByte(UnitIndex)
        For i As Integer = 0 To 13
            F(14) = CByte((CInt(F(14)) + F(i)) And &HFF)
        Next
        Return F
    End Function

    Private Sub Tick(ByVal State As Object)
        Dim F As Byte()
        SyncLock Me
            If BadNext Then
                F = DirectCast(LastSent.Clone(), Byte())
                F(14) = CByte(F(14) Xor &HFF) : BadNext = False
            Else
                If Frames.Length = 0 Then Return
                F = Frames(NextFrame) : LastSent = F
                NextFrame = (NextFrame + 1) Mod Frames.Length
            End If
        End SyncLock
        Try
            Send(F)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            Console.Error.WriteLine("meter: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes each line of stdin as new readings until stdin ends, then plays on until the process
    ''' is ended.
    ''' </summary>
    Public Sub Serve()
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Exit Do
            Try
                SetReadings(Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                Console.Error.WriteLine("meter: " & ex.Message)
            End Try
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Stops sending and closes the link: the meter is gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim T As Timer = Interlocked.Exchange(Ticker, Nothing)
        If T IsNot Nothing Then T.Dispose()
        Link.Dispose()
    End Sub

End Class
