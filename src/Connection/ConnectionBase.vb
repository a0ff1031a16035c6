Namespace Connection

''' <summary>
''' A link to a device or to another copy of the program. It is built with the main form and raises
''' every event on that form's thread. Connected is raised with the first frame after Connect,
''' NoDataReceived once when frames stop for NoDataTimeout, Disconnected when the link ends.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend MustInherit Class ConnectionBase
    Implements IDisposable

    Friend Event Connected As EventHandler
    Friend Event DataRecieved As EventHandler(Of DataRecievedEventArgs)
    Friend Event Disconnected As EventHandler
    Friend Event NoDataReceived As EventHandler
    Friend Event PacketLost As EventHandler(Of PacketLostEventArgs)
    Friend Event StoreRecieved As EventHandler(Of StoreRecievedEventArgs)
    Friend Event ProgressChanged As EventHandler(Of Global.TelviZa.Network.ProgressEventArgs)

    ''' <summary>
    ''' Milliseconds without a frame after which NoDataReceived is raised.
    ''' </summary>
    Friend Const NoDataTimeout As Integer = 3000

    Protected ReadOnly Owner As Control
    Private Watchdog As Threading.Timer
    Private HadData, NoDataRaised As Boolean

    Protected Sub New(ByVal Owner As Control)
        Me.Owner = Owner
    End Sub

    Friend MustOverride Sub Connect(ByVal Settings As String)
    Friend MustOverride Sub Disconnect()
    Friend MustOverride ReadOnly Property IsConnected() As Boolean

    ''' <summary>
    ''' The name of what this connection talks to.
    ''' </summary>
    Friend Overridable ReadOnly Property DeviceName() As String
        Get
            Return App.Device.Model
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        StopWatchdog()
        If IsConnected Then Disconnect()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs Action on the owner's thread, queued behind what that thread is doing.
    ''' </summary>
    Private Sub Post(ByVal Action As Action)
        If Owner Is Nothing OrElse Owner.IsDisposed Then Return
        If Owner.InvokeRequired OrElse Owner.IsHandleCreated Then
            Try
                Owner.BeginInvoke(Action)
            Catch ex As InvalidOperationException
                ' The form is closing.
            End Try
        Else
            Action()
        End If
    End Sub

    ''' <summary>
    ''' Starts watching for frames: NoDataReceived follows when none arrives in time.
    ''' </summary>
    Protected Sub StartWatchdog()
        HadData = False : NoDataRaised = False
        Watchdog = New Threading.Timer(AddressOf Watchdog_Elapsed, Nothing, NoDataTimeout, Threading.Timeout.Infinite)
    End Sub

    Protected Sub StopWatchdog()
        Dim W As Threading.Timer = Watchdog
        Watchdog = Nothing
        If W IsNot Nothing Then W.Dispose()
    End Sub

    Private Sub Watchdog_Elapsed(ByVal State As Object)
        If Watchdog Is Nothing OrElse NoDataRaised Then Return
        NoDataRaised = True
        OnNoDataReceived()
    End Sub

    ''' <summary>
    ''' Hands a frame on: Connected first if it is the first, then DataRecieved.
    ''' </summary>
    Protected Sub OnDataRecieved(ByVal Frame As Devices.Device)
        Dim W As Threading.Timer = Watchdog
        If W IsNot Nothing Then W.Change(NoDataTimeout, Threading.Timeout.Infinite)
        NoDataRaised = False
        Dim First As Boolean = Not HadData
        HadData = True
        Post(Sub()
                 If First Then RaiseEvent Connected(Me, EventArgs.Empty)
                 RaiseEvent DataRecieved(Me, New DataRecievedEventArgs(Frame))
             End Sub)
    End Sub

    ''' <summary>
    ''' Builds a frame of App.Device's type from bytes. Bytes that are no frame open the unknown-data
    ''' dialog, without waiting for it, and give Nothing.
    ''' </summary>
    Protected Function CreateFrame(ByVal FrameType As Type, ByVal Data As Byte()) As Devices.Device
        Try
            Dim ctor As Reflection.ConstructorInfo = FrameType.GetConstructor(New Type() {GetType(Byte())})
            Return DirectCast(ctor.Invoke(New Object() {Data}), Devices.Device)
        Catch ex As Reflection.TargetInvocationException
            ' Mono's Windows Forms takes one UI thread: there the dialog opens on the owner's.
            If OS.Runtime = OS.Runtimes.DotNet Then
                UI.UnknownDataDialog.ShowAsync(ex, FrameType.Name, BitConverter.ToString(Data))
            Else
                Post(Sub() UI.UnknownDataDialog.ShowAsyncWorker(New Object() {ex, FrameType.Name, BitConverter.ToString(Data)}))
            End If
            Return Nothing
        End Try
    End Function

    Protected Sub OnConnected()
        HadData = True
        Post(Sub() RaiseEvent Connected(Me, EventArgs.Empty))
    End Sub

    Protected Sub OnDisconnected()
        StopWatchdog()
        Post(Sub() RaiseEvent Disconnected(Me, EventArgs.Empty))
    End Sub

    Protected Sub OnNoDataReceived()
        Post(Sub() RaiseEvent NoDataReceived(Me, EventArgs.Empty))
    End Sub

    Protected Sub OnPacketLost(ByVal Missing As Integer)
        Post(Sub() RaiseEvent PacketLost(Me, New PacketLostEventArgs(Missing)))
    End Sub

    Protected Sub OnStoreRecieved(ByVal Data As Core.DataStore)
        Post(Sub() RaiseEvent StoreRecieved(Me, New StoreRecievedEventArgs(Data)))
    End Sub

    Protected Sub OnProgressChanged(ByVal e As Global.TelviZa.Network.ProgressEventArgs)
        Post(Sub() RaiseEvent ProgressChanged(Me, e))
    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class DataRecievedEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Devices.Device
    Friend Sub New(ByVal Data As Devices.Device)
        Me.Data = Data
    End Sub
End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class StoreRecievedEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Core.DataStore
    Friend Sub New(ByVal Data As Core.DataStore)
        Me.Data = Data
    End Sub
End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class PacketLostEventArgs : Inherits EventArgs
    ''' <summary>
    ''' How many packets were skipped.
    ''' </summary>
    Friend ReadOnly Missing As Integer
    Friend Sub New(ByVal Missing As Integer)
        Me.Missing = Missing
    End Sub
End Class

''' <summary>
''' No device answered; FoundAny tells that one was there but could not be opened.
''' </summary>
<Serializable>
Friend NotInheritable Class DeviceNotFoundException : Inherits Exception
    Friend ReadOnly FoundAny As Boolean
    Friend Sub New(ByVal FoundAny As Boolean)
        MyBase.New(If(FoundAny, "The device was found but could not be opened.", "No device was found."))
        Me.FoundAny = FoundAny
    End Sub
End Class

''' <summary>
''' What answered is not the device that was chosen.
''' </summary>
<Serializable>
Friend NotInheritable Class InvalidDeviceException : Inherits Exception
    Friend Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

End Namespace
