Namespace Connection
''' <summary>
''' App.Device on USB: the HID device whose product name holds the device's chipset. Each input
''' report carries one frame.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class UsbHid : Inherits ConnectionBase

    Private WithEvents Device As USB.HidDevice
    Private FrameType As Type

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    Friend Overrides Sub Connect(ByVal Settings As String)
        FrameType = App.Device.GetType
        Device = New USB.HidDevice(App.Device.Chipset)
        StartWatchdog()
        Device.Start()
    End Sub

    ''' <summary>
    ''' Closes the device; no Disconnected event follows.
    ''' </summary>
    Friend Overrides Sub Disconnect()
        StopWatchdog()
        Dim D As USB.HidDevice = Device
        Device = Nothing
        If D IsNot Nothing Then D.Dispose()
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return Device IsNot Nothing
        End Get
    End Property

    Private Sub Device_InputReceived(ByVal sender As Object, ByVal e As USB.DataEventArgs) Handles Device.InputReceived
        Dim Data As Devices.Device = CreateFrame(FrameType, e.Data.Take(Devices.TelviZa_4960.FrameLength).ToArray())
        If Data IsNot Nothing Then OnDataRecieved(Data)
    End Sub

    Private Sub Device_Removed(ByVal sender As Object, ByVal e As EventArgs) Handles Device.Removed
        Disconnect()
        OnDisconnected()
    End Sub

End Class
End Namespace
