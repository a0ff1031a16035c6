Namespace Connection
''' <summary>
''' Plays Devices.Virtual_Meter without an instrument: every Interval milliseconds a frame with a
''' reading of a slow sine wave, 5 V at its peak and one period a minute, with a little noise.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class Simulator : Inherits ConnectionBase

    Friend Const Interval As Integer = 500
    Private Ticker As Threading.Timer
    Private ReadOnly Noise As New Random()

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    Friend Overrides Sub Connect(ByVal Settings As String)
        StartWatchdog()
        Ticker = New Threading.Timer(AddressOf Tick, Nothing, 0, Interval)
    End Sub

    Friend Overrides Sub Disconnect()
        StopWatchdog()
        Dim T As Threading.Timer = Threading.Interlocked.Exchange(Ticker, Nothing)
        If T IsNot Nothing Then T.Dispose()
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return Ticker IsNot Nothing
        End Get
    End Property

    Private Sub Tick(ByVal State As Object)
        If Ticker Is Nothing Then Return
        Dim Seconds As Double = Date.Now.TimeOfDay.TotalSeconds
        Dim Volts As Double = Math.Round(5 * Math.Sin(Seconds * Math.PI / 30) + (Noise.NextDouble() - 0.5) / 10, 3)
        Dim Frame As Devices.Device = CreateFrame(GetType(Devices.Virtual_Meter), Devices.Virtual_Meter.CreateFrame(Volts))
        If Frame IsNot Nothing Then OnDataRecieved(Frame)
    End Sub

End Class
End Namespace
